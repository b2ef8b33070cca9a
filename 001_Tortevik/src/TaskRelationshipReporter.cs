/*
 * Turns the relationship changes a task caused into diary sentences and difficulty modifiers.
 * GetRelationshipChangesInPairs sums each survivor pair's changes that came from the task and
 * files the pair under "Happy" (sum above 1) or "Unhappy" (sum below -1) in a dictionary that the
 * describing methods read. GetRelationshipChangesSinceLastTurn tries a fixed sequence of
 * descriptions and returns the first that applies: single pairs, a survivor common to every pair,
 * everyone, then a frustrated group. ModifyTaskDifficulty uses the same lists to randomly store a
 * modifier and timeout in the location's CustomValues.
 */
using System;
using System.Collections.Generic;

public class TaskRelationshipReporter
{
	// methods
	// ---
	public static string GetRelationshipChangesSinceLastTurn(Tortevik.TaskManager.Task _t)
	{
		// GetRelationshipChangesInPairs always fills both "Happy" and "Unhappy", so the two
		// lookups below find their keys even when both lists are empty.
		Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> change_pairs = GetRelationshipChangesInPairs(_t);

		if (change_pairs == null || change_pairs.Count == 0)
		{
			return null;
		}

		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = change_pairs["Happy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = change_pairs["Unhappy"];

		// 1. is every change caused by a single pair?

		if ((happy_pairs.Count == 1 && unhappy_pairs.Count == 1) || (happy_pairs.Count + unhappy_pairs.Count == 1))
		{
			// Reached with exactly one happy and one unhappy pair, or a single changed pair of
			// either kind; 2 happy and 0 unhappy falls through to the later steps, and with no
			// changes at all every step yields null.
			return GetRelationshipChangesForHappyAndUnhappyPairsAsString(_t, change_pairs);
		}

		// 2. does one survivor have significantly more positive/negative changes than the others?

		string loved_or_hated_cause = GetLovedOrHatedSurvivorInRelationshipChanges(_t, change_pairs);

		// Non-null means some survivor appears in every happy pair or every unhappy pair.
		if (loved_or_hated_cause != null)
		{
			return loved_or_hated_cause;
		}

		// 3. is everyone positively/negatively affected?

		string everyone_happy_or_sad = EveryoneHappyOrSadString(_t, change_pairs);

		if (everyone_happy_or_sad != null)
		{
			return everyone_happy_or_sad;
		}

		// 4. is a group of survivors at odds with the rest?

		if (unhappy_pairs.Count > 1)
		{
			string frustrated_survivors = null;

			// Gathers each distinct survivor named in any unhappy pair; pairs {A,B} and {B,C} give
			// A, B, C.
			Tortevik.SurvivorManager.SurvivorCollection all_survivors = new Tortevik.SurvivorManager.SurvivorCollection();

			foreach (Tortevik.SurvivorManager.SurvivorCollection pair in unhappy_pairs)
			{
				foreach (Tortevik.SurvivorManager.Survivor survivor in pair)
				{
					if (!all_survivors.Contains(survivor))
					{
						all_survivors.Add(survivor);
					}
				}
			}

			// If those survivors match the location's headcount, for example 3 of 3, the sentence
			// says everyone; otherwise they are listed through the collection's ToString.
			if (all_survivors.Count == _t.Location.Survivors.Count)
			{
				frustrated_survivors = "Everyone " + _t.Gerund.ToLower() + " became frustrated. ";
			}
			else
			{
				frustrated_survivors = all_survivors.ToString() + " became frustrated while " + _t.Gerund.ToLower() + ". ";
			}

			return frustrated_survivors;
		}
		// 5. unknown/blank return

		return null;
	}

	/// <summary>
	/// For each pair from HelperFunctions.GetAllPairs, sums the Change of its relationship events
	/// per originating task, ignoring events with non-task origins; only the total belonging to _t
	/// decides how the pair is classified.
	/// </summary>
	private static Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> GetRelationshipChangesInPairs(Tortevik.TaskManager.Task _t)
	{
		Tortevik.LocationManager.Location location = _t.Location;
		List<Tortevik.SurvivorManager.SurvivorCollection> all_pairs = HelperFunctions.GetAllPairs(location);

		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = new List<Tortevik.SurvivorManager.SurvivorCollection>();
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = new List<Tortevik.SurvivorManager.SurvivorCollection>();

		// populate happy_pairs/unhappy_pairs

		foreach (Tortevik.SurvivorManager.SurvivorCollection pair in all_pairs)
		{
			Tortevik.SurvivorManager.Survivor survivor1 = pair[0];
			Tortevik.SurvivorManager.Survivor survivor2 = pair[1];

			// Pairs naming the same survivor twice are skipped before the relationship lookup.
			if (survivor1 == survivor2)
			{
				continue;
			}

			List<Tortevik.SurvivorManager.Relationship.RelationshipEvent> all_events = Tortevik.SurvivorManager.Relationships[survivor1, survivor2].RelationshipChanges;

			Dictionary<Tortevik.TaskManager.Task, float> task_changes = new Dictionary<Tortevik.TaskManager.Task, float>();

			foreach (Tortevik.SurvivorManager.Relationship.RelationshipEvent relationship_event in all_events)
			{
				Tortevik.SurvivorManager.Relationship.RelationshipEvent.RelationshipChangeOrigins origin_type = relationship_event.GetTypeOfOrigin();

				if (origin_type == Tortevik.SurvivorManager.Relationship.RelationshipEvent.RelationshipChangeOrigins.Task)
				{
					Tortevik.TaskManager.Task task_origin = relationship_event.GetOrigin<Tortevik.TaskManager.Task>();

					if (task_changes.ContainsKey(task_origin))
					{
						task_changes[task_origin] += relationship_event.Change;
					}
					else
					{
						task_changes[task_origin] = relationship_event.Change;
					}
				}
			}

			// The result lists receive a new two-member collection rather than the pair object
			// from all_pairs.
			Tortevik.SurvivorManager.SurvivorCollection pair_copy = new Tortevik.SurvivorManager.SurvivorCollection();
			pair_copy.Add(survivor1);
			pair_copy.Add(survivor2);

			foreach(KeyValuePair<Tortevik.TaskManager.Task, float> entry in task_changes)
			{
				if(entry.Key == _t)
				{
					// Thresholds are strict: events of 0.6 and 0.7 total 1.3 and make the pair
					// happy, -1.5 makes it unhappy, and anything from -1 to 1 inclusive leaves it
					// unlisted.
					if(entry.Value > 1.0f)
					{
						if (!happy_pairs.Contains(pair_copy))
						{
							happy_pairs.Add(pair_copy);
						}
					}
					else if(entry.Value < -1.0f)
					{
						if (!unhappy_pairs.Contains(pair_copy))
						{
							unhappy_pairs.Add(pair_copy);
						}
					}
				}
			}
		}

		Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> return_dict = new Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>>();

		// Both keys are always added, which the public methods rely on when indexing change_pairs
		// directly.
		return_dict.Add("Happy", happy_pairs);
		return_dict.Add("Unhappy", unhappy_pairs);

		return return_dict;
	}

	/// <summary>
	/// Finds survivors present in every happy pair (loved) or every unhappy pair (hated); each side
	/// needs at least two pairs. With happy pairs {A,B} and {A,C}, A appears 2 times, matching the
	/// count of 2, so A is loved. Returns null when neither side finds anyone.
	/// </summary>
	public static string GetLovedOrHatedSurvivorInRelationshipChanges(Tortevik.TaskManager.Task _t, Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> change_pairs)
	{
		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = change_pairs["Happy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = change_pairs["Unhappy"];

		string ret = null;

		// 1. <survivor> is doing XYZ to everyone's benefit/annoyance

		int happy_pairs_count = happy_pairs.Count;
		int unhappy_pairs_count = unhappy_pairs.Count;

		Tortevik.SurvivorManager.SurvivorCollection loved = new Tortevik.SurvivorManager.SurvivorCollection();

		if (happy_pairs_count > 1)
		{
			Dictionary<Tortevik.SurvivorManager.Survivor, int> appearances = HelperFunctions.GetSurvivorAppearancesInPairs(happy_pairs);

			foreach (KeyValuePair<Tortevik.SurvivorManager.Survivor, int> pair in appearances)
			{
				if (pair.Value == happy_pairs_count)
				{
					loved.Add(pair.Key);
				}
			}
		}

		Tortevik.SurvivorManager.SurvivorCollection hated = new Tortevik.SurvivorManager.SurvivorCollection();

		if (unhappy_pairs_count > 1)
		{
			Dictionary<Tortevik.SurvivorManager.Survivor, int> appearances = HelperFunctions.GetSurvivorAppearancesInPairs(unhappy_pairs);

			foreach (KeyValuePair<Tortevik.SurvivorManager.Survivor, int> pair in appearances)
			{
				if (pair.Value == unhappy_pairs_count)
				{
					hated.Add(pair.Key);
				}
			}
		}

		// Appending to a null ret works because C# string concatenation treats null as empty. When
		// both sides are present, the loved clause ends in ", but " so the hated clause completes
		// the same sentence.
		if (loved.Count > 0)
		{
			ret += loved.ToString() + " " + loved.IsAre().ToLower() + " getting along better with everyone";

			if (hated.Count > 0)
			{
				ret += ", but ";
			}
			else
			{
				ret += " after " + _t.Gerund.ToLower() + ". ";
			}
		}

		if (hated.Count > 0)
		{
			ret += hated.ToString() + " raised the ire of others while " + _t.Gerund.ToLower() + ". ";
		}

		return ret;
	}

	/// <summary>
	/// Names each changed pair: happy pairs as "X and Y" from their names, unhappy ones through the
	/// collection's ToString, each list joined by GetStringSeq. A happy clause followed by unhappy
	/// pairs ends in ", but " so both read as one sentence; with both lists empty the result stays
	/// null.
	/// </summary>
	public static string GetRelationshipChangesForHappyAndUnhappyPairsAsString(Tortevik.TaskManager.Task _t, Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> change_pairs)
	{
		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = change_pairs["Happy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = change_pairs["Unhappy"];

		string ret = null;

		if (happy_pairs.Count > 0)
		{
			List<string> happy_strings = new List<string>();

			foreach (Tortevik.SurvivorManager.SurvivorCollection pair in happy_pairs)
			{
				happy_strings.Add(pair[0].Name + " and " + pair[1].Name);
			}

			ret += HelperFunctions.GetStringSeq(happy_strings) + " are getting along better";

			if (unhappy_pairs.Count > 0)
			{
				ret += ", but ";
			}
			else
			{
				ret += " after " + _t.Gerund.ToLower() + ". ";
			}
		}

		if (unhappy_pairs.Count > 0)
		{
			List<string> unhappy_strings = new List<string>();

			foreach (Tortevik.SurvivorManager.SurvivorCollection pair in unhappy_pairs)
			{
				unhappy_strings.Add(pair.ToString());
			}

			ret += HelperFunctions.GetStringSeq(unhappy_strings) + " became frustrated with each other while " + _t.Gerund.ToLower() + ". ";
		}

		return ret;
	}

	/// <summary>
	/// Covers only unanimous outcomes: the happy list, or the unhappy list, must be as long as the
	/// list GetAllPairs returns. For example, if GetAllPairs returns 3 pairs and all 3 are happy,
	/// the happy sentence is chosen and each pair is also logged; mixed results or no pairs give
	/// null.
	/// </summary>
	public static string EveryoneHappyOrSadString(Tortevik.TaskManager.Task _t, Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> change_pairs)
	{

		Tortevik.LocationManager.Location location = _t.Location;

		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = change_pairs["Happy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = change_pairs["Unhappy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> all_pairs = HelperFunctions.GetAllPairs(location);

		string ret = null;

		if (all_pairs.Count > 0)
		{
			if (happy_pairs.Count == all_pairs.Count)
			{
				Tortevik.DebugManager.Log.Write("EVERYONE HAPPY STRING", false);

				foreach (Tortevik.SurvivorManager.SurvivorCollection pair in happy_pairs)
				{
					Tortevik.DebugManager.Log.Write("PAIR: " + pair.ToString(), false);
				}

				ret += "Everyone is getting along better after " + _t.Gerund.ToLower() + " together. ";
			}
			else if (unhappy_pairs.Count == all_pairs.Count)
			{
				ret += "Everyone became frustrated with each other while " + _t.Gerund.ToLower() + " together. ";
			}
		}

		return ret;
	}

	/// <summary>
	/// Recomputes the pair lists and, by chance, records a difficulty modifier under modifier_name.
	/// More unhappy than happy pairs selects the harder branch, while ties, including no changes at
	/// all, go to the easier branch. Returns the explanatory sentence, or null when nothing was
	/// set.
	/// </summary>
	public static string ModifyTaskDifficulty(Tortevik.TaskManager.Task _t, string modifier_name)
	{
		string difficulty_change = null;

		Dictionary<string, List<Tortevik.SurvivorManager.SurvivorCollection>> change_pairs = GetRelationshipChangesInPairs(_t);
		Tortevik.LocationManager.Location location = _t.Location;

		List<Tortevik.SurvivorManager.SurvivorCollection> happy_pairs = change_pairs["Happy"];
		List<Tortevik.SurvivorManager.SurvivorCollection> unhappy_pairs = change_pairs["Unhappy"];

		List<Tortevik.SurvivorManager.SurvivorCollection> all_pairs = HelperFunctions.GetAllPairs(location);

		if (all_pairs.Count > 0)
		{
			if (unhappy_pairs.Count > happy_pairs.Count)
			{
				Tortevik.SurvivorManager.SurvivorCollection complainers = new Tortevik.SurvivorManager.SurvivorCollection();

				foreach (Tortevik.SurvivorManager.SurvivorCollection pair in unhappy_pairs)
				{
					foreach (Tortevik.SurvivorManager.Survivor survivor in pair)
					{
						if (!complainers.Contains(survivor))
						{
							complainers.Add(survivor);
						}
					}
				}

				int unhappy_count = unhappy_pairs.Count;

				// The pair count must exceed a roll from GameManager.Random.Next(0,10), so more
				// unhappy pairs make the penalty likelier. Its size grows with pairs per assigned
				// survivor: 3 unhappy pairs among 4 assigned survivors give 1 + 3/4 = 1.75.
				if (unhappy_count > Tortevik.GameManager.Random.Next(0,10))
				{
					difficulty_change += "They could not agree on the best way to do the job. This will make things difficult. ";

					SetTaskDifficultyModifier(_t, modifier_name, 1.0f + ((float)unhappy_count / (float)_t.AssignedSurvivors.Count));
				}
			}
			else
			{
				Tortevik.SurvivorManager.SurvivorCollection efficient = new Tortevik.SurvivorManager.SurvivorCollection();

				foreach (Tortevik.SurvivorManager.SurvivorCollection pair in happy_pairs)
				{
					foreach (Tortevik.SurvivorManager.Survivor survivor in pair)
					{
						if (!efficient.Contains(survivor))
						{
							efficient.Add(survivor);
						}
					}
				}

				int happy_count = happy_pairs.Count;

				// Same roll for the bonus; 2 happy pairs among 4 assigned survivors give 1 - 2/4 =
				// 0.5.
				if (happy_count > Tortevik.GameManager.Random.Next(0,10))
				{
					difficulty_change += efficient.ToString() + " found a more efficient way to do the job. This will make things easier. ";

					SetTaskDifficultyModifier(_t, modifier_name, 1.0f - ((float)happy_count / (float)_t.AssignedSurvivors.Count));
				}
			}
		}

		return difficulty_change;
	}

	/// <summary>
	/// Keeps a float[2] per modifier name in the location's CustomValues: slot 0 accumulates the
	/// modifier and slot 1 holds the value computed as timeout_ticks. The array starts zeroed on
	/// first use, and later calls add to slot 0 rather than replacing it, so two calls of 1.75
	/// leave 3.5.
	/// </summary>
	private static void SetTaskDifficultyModifier(Tortevik.TaskManager.Task _t, string modifier_name, float modification)
	{
		if (!_t.Location.CustomValues.ContainsKey(modifier_name))
		{
			_t.Location.CustomValues.Add(modifier_name, new float[2]);
		}

		float previous_modifier_value = (_t.Location.CustomValues[modifier_name] as float[])[0];

		float new_value_as_float = (previous_modifier_value + modification);

		// Two times 60 divided by the task's TickInterval; an interval of 15 gives 2 * 4 = 8. Each
		// call overwrites the previous timeout.
		float timeout_ticks = 2 * (60 / _t.TickInterval);

		(_t.Location.CustomValues[modifier_name] as float[])[1] = timeout_ticks;

		(_t.Location.CustomValues[modifier_name] as float[])[0] = new_value_as_float;
	}
}
