/*
 * Runs a periodic relationship simulation for every location: each trigger may pick one pair of
 * awake survivors and turn their average relationship score into a diary-worthy event, then nudges
 * scores between present and absent survivors toward the middle. Initialise must run before
 * OnTrigger, because it fetches the shared event tracker and seeds the counters. The event methods
 * return a sentence for the diary, or null when they can't apply, and also change relationship
 * scores, stats, items or injuries as a side effect. A global counter of positive events in a row
 * is shared through GameState.Globals and is read by the helpers near the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.GameManager;
using ItemManager = Tortevik.ItemManager;
using LocationManager = Tortevik.LocationManager;
using SurvivorManager = Tortevik.SurvivorManager;
using TaskManager = Tortevik.TaskManager;

public class ZafehouseScript_RelationshipEvents
{
	/// <summary>
	/// Event tracker shared by every method here; as a static reference it stays null until
	/// Initialise assigns it.
	/// </summary>
	private static EventTracker et;
	/// <summary>
	/// The tracker's name, plus the four variable keys that count how often each kind of event has
	/// fired.
	/// </summary>
	private static string event_key_name = "Event_RelationshipEvents";
	private static string event_key_snide = "Snide remarks";
	private static string event_key_conspiracies = "Conspiracies";
	private static string event_key_friendly = "Friendly moments";
	private static string event_key_fights = "Arguments and fights";

	/// <summary>
	/// Keys that Initialise touches so that each counter exists before the first event.
	/// </summary>
	private static string[] initial_event_variables =
	{
		event_key_snide, event_key_conspiracies, event_key_friendly, event_key_fights
	};

	/// <summary>
	/// Called once to set up the periodic event; the first trigger is scheduled 30 minutes after
	/// the date passed in.
	/// </summary>
	public static void PeriodicEvent_RelationshipEvents_Initialise(ref DateTime first_trigger_date)
	{
		et = Trackers.GetEventTracker(event_key_name);
		for (var i = 0; i < initial_event_variables.Length; i++)
		{
			// An increment of zero touches each variable without changing its count.
			et.IncrementEventVariable(initial_event_variables[i], 0);
		}
		
		GameState.Globals["PositiveRelationshipEvents"] = 0; // Used to keep track of how much can happen serially. 

		first_trigger_date = first_trigger_date.AddMinutes(30);
	}
	/// <summary>
	/// Runs every hour. For each location it derives a chance and two score thresholds, may fire at
	/// most one pair event, and always applies the drift toward the middle.
	/// </summary>
	public static void PeriodicEvent_RelationshipEvents_OnTrigger(ref DateTime next_trigger_date)
	{
		foreach (var location in GameState.Locations.AllLocations)
		{
			// Base values: pairs scoring at or above 7 count as friendly and those at or below 3
			// as hostile, before the adjustments below.
			var event_start_chance = 5;
			var pos_rel_threshold = 7f;
			var neg_rel_threshold = 3f;

			var eDebug = new DebugHelper("Relationship event calcs");
			eDebug.Add("Start chance", event_start_chance);
			eDebug.Add("Start pos threshold", pos_rel_threshold);
			eDebug.Add("Start neg threshold", neg_rel_threshold);
			
			// At night the chance shrinks and both thresholds rise. For example 5 becomes
			// floor(3.75) = 3, and the thresholds become 9 and 5, so friendliness is rarer and
			// hostility more common.
			if (!GameState.Time.IsDay)
			{
				event_start_chance = (int) Math.Floor(event_start_chance * 0.75f);
				pos_rel_threshold += 2;
				neg_rel_threshold += 2;
			}
			eDebug.Add("Is day", GameState.Time.IsDay);
			
			// A bar triples the chance and lowers both thresholds by 2, so a night at a bar ends
			// with chance 9 and thresholds 7 and 3.
			if (location.LocationType == LocationManager.LocationTypes.Bar)
			{
				event_start_chance = event_start_chance * 3;
				pos_rel_threshold -= 2;
				neg_rel_threshold -= 2;
			}
			
			// Each Musician or Priest present lowers both thresholds by one, and these stack: two
			// of them in daylight give 5 and 1.
			foreach (var s in location.Survivors)
			{
				if (s.Occupation.Name == "Musician" || s.Occupation.Name == "Priest")
				{
					pos_rel_threshold -= 1;
					neg_rel_threshold -= 1;
				}
			}
			
			// Fortified lowers both thresholds, Secured only the positive one, and other levels
			// change nothing.
			var f_level = location.GetFortificationLevel();
			if (f_level == LocationManager.Location.FortificationLevels.Fortified)
			{
				pos_rel_threshold -= 1;
				neg_rel_threshold -= 1;
			}
			else if (f_level == LocationManager.Location.FortificationLevels.Secured)
			{
				pos_rel_threshold -= 1;
			}
			eDebug.Add("Final chance", event_start_chance);
			eDebug.Add("Final pos threshold", pos_rel_threshold);
			eDebug.Add("Final neg threshold", neg_rel_threshold);
			
			// Clamps both thresholds into the 0 to 10 score range after all the adjustments have
			// stacked up.
			neg_rel_threshold = Math.Max(0, neg_rel_threshold);
			neg_rel_threshold = Math.Min(10, neg_rel_threshold);
			
			pos_rel_threshold = Math.Max(0, pos_rel_threshold);
			pos_rel_threshold = Math.Min(10, pos_rel_threshold);

			var roll = GameManager.Random.Next(1, event_start_chance);

			// An event needs the roll to hit, no zombies present and no breach in progress.
			if (roll == event_start_chance &&
			    location.GetZombieCount() == 0 &&
			    !location.BeingBreached())
			{
				eDebug.Add("Rel event fired", true);
				if (location.Survivors.Count >= 2)
				{
					// Pairs are shuffled so that, when several qualify, the one that fires isn't
					// set by survivor order.
					var pairs = GetAllPairs(location);
					Functions.ShuffleList(ref pairs);

					string event_string = null;
					
					// The first pair meeting either threshold decides the event, and the loop then
					// breaks; pairs between the thresholds are skipped. The positive test comes
					// first, so it wins whenever clamping makes the two thresholds meet.
					foreach (var pair in pairs)
					{
						var avg_rel = pair.GetAverageRelationshipScore();
						
						if (avg_rel >= pos_rel_threshold)
						{
							eDebug.Add("Pos rel found",pair);
							
							// The longer the streak of positive events, the likelier a friendly
							// pair instead trades snide remarks; that resets the streak.
							if (GetPositiveRelationshipCounter() > GameManager.Random.Next(0,10))
							{
								ResetPositiveRelationshipCounter();
								
								et.IncrementEventVariable(event_key_snide);
								event_string = DoPrejudiceRelationshipEvent(pair, location);
								eDebug.Add("Event","Prej event");
								break;
							}
							
							// Only pairs scoring 9 or more can find a shared enemy; a third
							// survivor is also required.
							var conspiring_survivor = ConspiracyExists(pair, avg_rel, location);
							if (conspiring_survivor != null && location.Survivors.Count >= 3)
							{
								event_string = DoConspiracyEvent(pair, location, conspiring_survivor);
								
								et.IncrementEventVariable(event_key_conspiracies);
								eDebug.Add("Event","Conspiracy event");
								break;
							}
							
							// This can return null for scores below 8, but the friendly count and
							// the streak still go up.
							event_string = DoPositiveRelationshipEvent(pair, avg_rel, location);
							
							et.IncrementEventVariable(event_key_friendly);
							AdjustPositiveRelationshipCounter(1);
							eDebug.Add("Event","Positive event");
							break;
						}
						// Hostile pairs lower the streak by one, which never drops below zero.
						if (avg_rel <= neg_rel_threshold)
						{
							eDebug.Add("Neg rel found", pair);
							event_string = DoNegativeRelationshipEvent(pair, avg_rel, location);
							
							et.IncrementEventVariable(event_key_fights);
							AdjustPositiveRelationshipCounter(-1);
							eDebug.Add("Event","Neg event");
							break;
						}
					}

					// A null string means no event applied, so nothing is written to the diary.
					if (event_string != null)
					{
						DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(
							event_string,
							location,
							DiaryManager.DiaryEntry.DiaryEntryPriorities.Low));
					}
				}
			}
			// Runs for every location on every trigger, whether or not an event fired.
			DoRelationshipMoveToMiddle(location);
			eDebug.Add("Roll", roll);
			eDebug.Add("Zombies at location", location.GetZombieCount());
		}

		// Schedules the next trigger an hour after the current one.
		next_trigger_date = next_trigger_date.AddMinutes(60);
	}

	/// <summary>
	/// Pairs each survivor at this location with every living survivor elsewhere and moves their
	/// score 0.1 toward 5, so bonds fade while people are apart.
	/// </summary>
	private static void DoRelationshipMoveToMiddle(LocationManager.Location loc)
	{
		var absentSurvivors = new SurvivorManager.SurvivorCollection();
		foreach (var absentSurvivor in GameState.Survivors.LivingSurvivors)
		{
			if (!loc.Survivors.Contains(absentSurvivor))
			{
				absentSurvivors.Add(absentSurvivor);
			}
		}
		foreach (var s in loc.Survivors)
		{
			foreach (var absSurv in absentSurvivors)
			{
				var pair = new SurvivorManager.SurvivorCollection {s, absSurv};
				var bef_rel = pair.GetAverageRelationshipScore();
				// A score of exactly 5 is left unchanged; 6.0 moves down and 4.0 moves up.
				if (bef_rel > 5)
				{
					pair.ApplyNegativeExperience(0.1f);
				} else if (bef_rel < 5)
				{
					pair.ApplyPositiveExperience(0.1f);
				}

				var aft = pair.GetAverageRelationshipScore();
			}
		}
	}
	
	/// <summary>
	/// Dispatches to one of the two snide-remark events according to a random value.
	/// </summary>
	private static string DoPrejudiceRelationshipEvent(SurvivorManager.SurvivorCollection pair, 
		LocationManager.Location loc)
	{
		string event_string = null;
			
		var event_type = GameManager.Random.Next(0, 1);
		switch (event_type)
		{
			case 0:
				event_string = CriticiseWork(pair, loc);
				break;
			case 1:
				event_string = BackHandedComment(pair, loc);
				break;
			default:
				break;
		}

		return event_string;
	}
	/// <summary>
	/// The pair is shuffled, then the first survivor is the target and the second the critic; the
	/// wording depends on the target's task.
	/// </summary>
	private static string CriticiseWork(SurvivorManager.SurvivorCollection pair, 
		LocationManager.Location loc)
	{
		Functions.ShuffleList(ref pair);
		var s1 = pair[0];
		var s2 = pair[1];

		string event_string = null;
				
		var s1_task = s1.AssignedToTask;

		if (s1_task == null)
		{
			event_string += s2.Name + " complained about " + s1.Name + "'s idleness. ";
		} else if (!(s1_task.IsRestTask || s1_task.IsIdleTask))
		{
			event_string += "While " + s1.Name + " was " + s1_task.Gerund.ToLower() + ", " + 
			                s2.Name + " made snide remarks about " + s1.HisHer().ToLower() + " work. ";
		}
		else if (!(s1_task.IsRestTask)) // Idle, not working
		{
			event_string += s2.Name + " says " + s1.Name + " should pull " + s1.HisHer().ToLower() + " weight. ";
		}
		else // Something else happens instead
		{
			// A resting target gets a backhanded comment instead, which applies its own penalty of
			// 3 before the one below, so that pair loses 6 in total.
			event_string += BackHandedComment(pair, loc);
		}
		
		// All other branches cost the pair 3.
		pair.ApplyNegativeExperience(3);
		return event_string;
	}
	/// <summary>
	/// The second survivor insults the first and the pair's relationship takes a penalty of 3.
	/// </summary>
	private static string BackHandedComment(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		var s1 = pair[0];
		var s2 = pair[1];
		
		pair.ApplyNegativeExperience(3);

		return s2.Name + " made a backhanded comment to " + s1.Name + ". ";
	}
	/// <summary>
	/// Picks the event from the integer part of the score: 0.x upsets everyone present, 1.x is a
	/// fight, 2.x an argument. Higher scores, which a raised night threshold allows, return null.
	/// </summary>
	private static string DoNegativeRelationshipEvent(SurvivorManager.SurvivorCollection pair, 
		float rel_float, 
		LocationManager.Location loc)
	{
		string event_string = null;
		switch ((int)rel_float)
		{
			case 0:
				event_string = AllSurvivorsDisrupted(pair, loc); 
				break;
			case 1:
				event_string = SurvivorFight(pair, loc);
				break;
			case 2:
				event_string = SurvivorArgument(pair, loc);
				break;
			default:
				break;
		}

		return event_string;
	}
	/// <summary>
	/// Uses the integer part of the score: 8.x shares knowledge, 9.x trains together, 10 lifts
	/// everyone's mood; any other value returns null.
	/// </summary>
	private static string DoPositiveRelationshipEvent(SurvivorManager.SurvivorCollection pair, 
		float rel_float, 
		LocationManager.Location loc)
	{
		string event_string = null;

		switch ((int)rel_float)
		{
			case 8:
				event_string = SurvivorsShareKnowledge(pair, loc);
				break;
			case 9:
				event_string = SurvivorsTrainOrFightTogether(pair, loc);
				break;
			case 10:
				event_string = SurvivorsLiftMood(pair, loc);
				break;
		}

		return event_string;
	}

	/// <summary>
	/// The pair conspires against hated_s, and the plan's severity depends on how much they dislike
	/// that survivor.
	/// </summary>
	private static string DoConspiracyEvent(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc,
		SurvivorManager.Survivor hated_s)
	{
		// select type
		var p1_hated = new SurvivorManager.SurvivorCollection {pair[0], hated_s};
		var p2_hated = new SurvivorManager.SurvivorCollection {pair[1], hated_s};
		
		// Takes the floor of the mean of the two scores, each at most 2. For example 1.5 and 0.4
		// give 0.95, which floors to 0 and leads to drugging.
		var strength = (int)Math.Floor((p1_hated.GetAverageRelationshipScore() + p2_hated.GetAverageRelationshipScore()) / 2);

		string event_string = null;
		switch (strength)
		{
			// When the plan for a case can't happen, the method falls back to turning others
			// against the target, with a stronger effect the deeper the hatred.
			case 0:
				event_string = DrugSurvivor(pair, loc, hated_s);
				if (event_string == null)
				{
					event_string = TurnAgainstSurvivor(pair, hated_s, loc, 3);
				}
				break;
						
			case 1:
				event_string = SabotageEquipment(pair, hated_s, loc);
				if (event_string == null)
				{
					event_string = TurnAgainstSurvivor(pair, hated_s, loc, 2);
				}
				break;
						
			case 2:
				event_string = TurnAgainstSurvivor(pair, hated_s, loc, 1);
				break;
					
		}
						
		// Plotting together brings the pair closer by 1, even when no case matched.
		pair.ApplyPositiveExperience(1);
		return event_string;
	}

	private static string RomanticEpisode(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		string event_string = null;
		var s1 = pair[0];
		var s2 = pair[1];

		return event_string;
	}
	
	/// <summary>
	/// Sets stamina to 1 for a target who isn't resting and names the pair in the text; a resting
	/// target gets null, which the caller handles.
	/// </summary>
	private static string DrugSurvivor(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc, 
		SurvivorManager.Survivor hated_s)
	{
		string event_string = null;
					
		if (hated_s.IsResting == false)
		{
			hated_s.Stamina = 1;
			event_string = hated_s.Name + " suddenly felt tired and faint. ";
			event_string += hated_s.HeShe() + " doesn't know why, but said " + hated_s.HeShe().ToLower() + " saw " + 
								pair + " whispering to each other in the " + 
								loc.Rooms[GameManager.Random.Next(0, loc.Rooms.Count - 1)].Name.ToLower() + ". ";
			event_string += hated_s.HeShe() + " will need to sleep it off. ";
		}
		
		return event_string;
	}
	/// <summary>
	/// Looks through the rooms in shuffled order for the first one holding obvious food with an
	/// integer weight below 4; if none has any, the room is picked at random and nothing is thrown.
	/// </summary>
	private static string SurvivorArgument(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		LocationManager.Location.Room room = null;
		ItemManager.Item thrown_item = null;

		var rooms = loc.Rooms;
		Functions.ShuffleList(ref rooms);
		foreach (var r in rooms)
		{
			var candidate_items = new ItemManager.ItemCollection();
			foreach (var i in r.Items.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious))
			{
				if (i.PrimaryItemType == ItemManager.Item.GameItemTypes.Food && (int)i.Weight < 4)
				{
						candidate_items.Add(i);
				}
			}

			if (candidate_items.Count > 0)
			{
					thrown_item = candidate_items[GameManager.Random.Next(0, candidate_items.Count - 1)];
					room = r;
					break;
			}
		}
		// No throwable item was found, so a room is chosen just to name the place of the argument.
		if (room == null)
		{
			room = rooms[GameManager.Random.Next(0, rooms.Count - 1)];
		}

		var aggressor = pair[0];
		var victim = pair[1];

		// On this draw the roles swap, so that the second survivor becomes the aggressor.
		if (GameManager.Random.Next(0, 1) == 0)
		{
			aggressor = pair[1];
			victim = pair[0];
		}

		var event_string = pair + " had an argument in the " + room.Name.ToLower() + ". ";

		// A thrown item either injures the victim, if the game options allow survivors to hurt
		// each other, or is destroyed; it is never both.
		if (thrown_item != null)
		{
			event_string += aggressor.Name + " threw a " + thrown_item.Name.ToLower() + " at " + victim.Name;
			if (GameManager.Random.Next(0, 3) == 0 && SurvivorsCanHurtEachOther())
			{
				var injury = CauseInjury(victim);
				event_string += ", giving " + victim.HimHer().ToLower() + " "+ injury.ToLower() + ". ";
			}
			else
			{
				event_string += " but " + aggressor.HeShe().ToLower() + 
												" missed and it smashed to pieces. It won't even be useful for scraps. ";
				thrown_item.Destroy();
			}
		}		
		// Every argument costs the pair 1, with or without an injury.
		pair.ApplyNegativeExperience(1);
		return event_string;
	}
	/// <summary>
	/// Breaks a trap, or failing that a small food item, in the first shuffled room that has one,
	/// and injures the target if the options allow. Returns null when no room qualifies, so the
	/// caller falls back to turning others against the target.
	/// </summary>
	private static string SabotageEquipment(SurvivorManager.SurvivorCollection conspiring_pair, 
		SurvivorManager.Survivor hated_s, 
		LocationManager.Location loc)
	{
		LocationManager.Location.Room target_room_nd = null;
		ItemManager.Item broken_item = null;
		LocationManager.Location.Room.Trap broken_trap = null;

		var rooms = loc.Rooms;
		Functions.ShuffleList(ref rooms);
		foreach (var r in rooms)
		{
			var candidate_traps = new List<LocationManager.Location.Room.Trap>();
			// In each room an active trap takes priority over food, and a trap that malfunctions
			// is only reported, not removed.
			if (r.ActiveTraps.Count > 0)
			{
				candidate_traps.Add(r.ActiveTraps[GameManager.Random.Next(0, r.ActiveTraps.Count - 1)]);
				broken_trap = candidate_traps[0];
				target_room_nd = r;
				break;
			}
			else
			{
				var candidate_items = new ItemManager.ItemCollection();
				foreach (var i in r.Items.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious))
				{
					if (i.PrimaryItemType == ItemManager.Item.GameItemTypes.Food && (int)i.Weight < 4)
					{
						candidate_items.Add(i);
					}
				}
				if (candidate_items.Count > 0)
				{
					broken_item = candidate_items[GameManager.Random.Next(0, candidate_items.Count - 1)];
					target_room_nd = r;
					break;
				}
			}
		}

		string event_string = null;
		if (target_room_nd != null)
		{
			event_string = hated_s.Name + " was injured in the " + target_room_nd.Name.ToLower() + " when a ";
			if (broken_trap != null)
			{
				AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.Medium);
				event_string += broken_trap.Name.ToLower() + " trap suspiciously malfunctioned. ";	
			} else if (broken_item != null)
			{
				event_string += broken_item.Name.ToLower() + " suspiciously broke. ";
				// Only the broken food item is destroyed.
				broken_item.Destroy();
			}

			if (SurvivorsCanHurtEachOther())
			{
				event_string += hated_s.HeShe() + " has " + CauseInjury(hated_s).ToLower() + ". ";
			}
			else
			{
				event_string += "Fortunately, no-one was injured. ";
			}
		}

		return event_string;
	}
	/// <summary>
	/// Every survivor at the location except the target, the conspirators included, takes a penalty
	/// of the given magnitude against the target.
	/// </summary>
	private static string TurnAgainstSurvivor(SurvivorManager.SurvivorCollection conspiring_pair, 
		SurvivorManager.Survivor hated_s,
		LocationManager.Location loc, 
		float magnitude)
	{
		// Works on the location's Survivors collection directly, and the Remove calls operate on
		// that same reference.
		var victim = loc.Survivors;
		victim.Remove(hated_s);
		
		foreach (var s in victim)
		{
			var pair = new SurvivorManager.SurvivorCollection {s, hated_s};
			pair.ApplyNegativeExperience(magnitude);
		}
		
		// With the conspirators removed, any survivors left are named as having been swayed;
		// otherwise the text says only the pair is plotting.
		victim.Remove(conspiring_pair[0]);
		victim.Remove(conspiring_pair[1]);
		string event_string = null;
		if (victim.Count > 0)
		{
			event_string = conspiring_pair + "'s dislike for " + hated_s + " has rubbed off on " +
			               victim + ". ";
		}
		else
		{
			event_string = conspiring_pair + " are plotting against " + hated_s + ". This could be trouble. ";
		}

		return event_string;
	}
	
	/// <summary>
	/// One survivor of the pair, chosen at random, is injured if the options allow, and the pair
	/// loses 1 either way.
	/// </summary>
	private static string SurvivorFight(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		var s = pair[GameManager.Random.Next(0, 1)];
		var event_string = pair + " arguing has escalated into a fight. ";
		if (SurvivorsCanHurtEachOther())
		{
			var injury = CauseInjury(s);
			event_string += s.Name + " ended up with " + 
							injury.ToLower() + ". ";
		}
		else
		{
			event_string += "Fortunately, no-one was injured. ";
		}
			
		pair.ApplyNegativeExperience(1);
		return event_string;
	}
	/// <summary>
	/// Everyone at the location, the pair included, takes a penalty of 2.
	/// </summary>
	private static string AllSurvivorsDisrupted(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		loc.Survivors.ApplyNegativeExperience(2);
		var event_string = pair + "'s constant bickering is getting everyone down. ";
		return event_string;
	}
	/// <summary>
	/// Each survivor of the pair gets a timed Wits modifier of 20% of their base, rounded up: a
	/// base of 7 gives ceil(1.4) = 2.
	/// </summary>
	private static string SurvivorsShareKnowledge(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		var event_string = pair + " have been discussing tactics. They're both feeling smarter. ";
		foreach (var s in pair)
		{
			s.Statistics.Wits.AddModifier("Discussing strategies", 60*3, (int)Math.Ceiling(s.Statistics.Wits.BaseValue*0.2));
		}

		return event_string;
	}
	/// <summary>
	/// Grit rises by 10% and Vigour and Acumen by 20% of base, each rounded up; so any positive
	/// base gives at least 1, and a Grit of 4 gives ceil(0.4) = 1.
	/// </summary>
	private static string SurvivorsTrainOrFightTogether(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		var event_string = pair +
							" took some time out to trade fighting techniques. They're both feeling more capable and confident. ";
		foreach (var s in pair)
		{
			s.Statistics.Grit.AddModifier("Training", 60*3, (int)Math.Ceiling(s.Statistics.Grit.BaseValue*0.1));
			s.Statistics.Vigour.AddModifier("Training", 60*3, (int)Math.Ceiling(s.Statistics.Vigour.BaseValue*0.2));
			s.Statistics.Acumen.AddModifier("Training", 60*3, (int)Math.Ceiling(s.Statistics.Acumen.BaseValue*0.2));
		}

		return event_string;
	}
	/// <summary>
	/// Needs a third survivor to be present; with only the pair it returns null, so a score of 10
	/// between two lone survivors produces no diary entry.
	/// </summary>
	private static string SurvivorsLiftMood(SurvivorManager.SurvivorCollection pair,
		LocationManager.Location loc)
	{
		string event_string = null;
		if (loc.Survivors.Count > 2)
		{
			event_string = pair + " have been getting along so well that everyone at the " + 
			loc.Name.ToLower() + " is feeling closer. ";
			loc.Survivors.ApplyPositiveExperience(1); 
		}
		return event_string;
	}

	/// <summary>
	/// Builds every unordered pair of distinct, non-resting survivors: A, B and C awake give AB, AC
	/// and BC. Resting survivors never appear in any pair.
	/// </summary>
	private static List<SurvivorManager.SurvivorCollection> GetAllPairs(LocationManager.Location loc)
	{
		var pairs = new List<SurvivorManager.SurvivorCollection>();
		foreach (var s1 in loc.Survivors)
		{
			foreach (var s2 in loc.Survivors)
			{
				if (s1 != s2 && !s1.IsResting && !s2.IsResting)
				{
					var marked_for_removal = false;
						
					// Prevent double-ups.
					foreach (var p in pairs)
					{
						if (p.Contains(s1) && p.Contains(s2))
						{
							marked_for_removal = true;
						}
					}
						
					if (!marked_for_removal)
					{
						var new_pair = new SurvivorManager.SurvivorCollection {s1, s2};
						pairs.Add(new_pair);
					}
				}
			}
		}

		return pairs;
	}
	
	/// <summary>
	/// Returns a survivor who scores 2 or less with both members of a pair scoring 9 or more. If
	/// several qualify, the last one in location order wins; otherwise it returns null.
	/// </summary>
	private static SurvivorManager.Survivor ConspiracyExists(SurvivorManager.SurvivorCollection pair, 
		float rel_float, 
		LocationManager.Location loc)
	{
		if (rel_float < 9)
		{
			return null;
		}
		
		var s1 = pair[0];
		var s2 = pair[1];
		
		SurvivorManager.Survivor conspiring_survivor = null;

		foreach (var t in loc.Survivors)
		{
			if (t != s1 && t != s2)
			{
				var p1_hated = new SurvivorManager.SurvivorCollection {t, s1};
				var p2_hated = new SurvivorManager.SurvivorCollection {t, s2};
				var p1_rel = p1_hated.GetAverageRelationshipScore();
				var p2_rel = p2_hated.GetAverageRelationshipScore();

				if (p1_rel <= 2 && p2_rel <= 2)
				{
					conspiring_survivor = t;
				}
			}
		}
		
		return conspiring_survivor;
	}
	
	/// <summary>
	/// Inflicts a random injury taken by name from the injury database and returns its description
	/// with any trailing periods removed, for use mid-sentence.
	/// </summary>
	private static string CauseInjury(SurvivorManager.Survivor s)
	{
		var injuries = new[] {"Broken left arm", "Broken right leg", "Lacerations", "Contusions", "Broken left leg", "Concussion"};
		var injury_key = GameManager.Random.Next(0, injuries.Length - 1);
		s.Inflict(SurvivorManager.InjuryDatabase[injuries[injury_key]], false, "Event | Survivor killed survivor during argument");
		var injury = SurvivorManager.InjuryDatabase[injuries[injury_key]].Description;
		return injury.TrimEnd('.');
	}

	/// <summary>
	/// Adds the change to the positive-streak counter, creating it at 0 if absent and keeping it at
	/// 0 or above: 0 plus -1 stays 0.
	/// </summary>
	private static void AdjustPositiveRelationshipCounter(int change)
	{
		if (!GameState.Globals.ContainsKey("PositiveRelationshipEvents"))
		{
			GameState.Globals["PositiveRelationshipEvents"] = 0;
		}

		var current = (int) GameState.Globals["PositiveRelationshipEvents"];
		var new_val = current + change;
		if (new_val < 0)
		{
			new_val = 0;
		}
		GameState.Globals["PositiveRelationshipEvents"] = new_val;
	}

	/// <summary>
	/// Reads the streak, creating the global at 0 first so the cast never meets a missing key.
	/// </summary>
	private static int GetPositiveRelationshipCounter()
	{
		if (!GameState.Globals.ContainsKey("PositiveRelationshipEvents"))
		{
			GameState.Globals["PositiveRelationshipEvents"] = 0;
		}

		return (int) GameState.Globals["PositiveRelationshipEvents"];
	}

	/// <summary>
	/// Called after a snide-remark event so the streak starts over.
	/// </summary>
	private static void ResetPositiveRelationshipCounter()
	{
		GameState.Globals["PositiveRelationshipEvents"] = 0;
	}
	
	/// <summary>
	/// Joins the strings with commas and a final " and ": A, B, C becomes "A, B and C". It appends
	/// the separators to the list's own elements, so the caller's list is changed; one item comes
	/// back unchanged and an empty list gives "".
	/// </summary>
	public static string GetStringSeq(List<string> str_list)
	{
		for (var i = 0; i < str_list.Count; i++)
		{
			if (i == str_list.Count - 2)
			{
				str_list[i] += " and ";
			} else if (i < str_list.Count - 2)
			{
				str_list[i] += ", ";
			}
				
		}

		var str = "";
		foreach (var s in str_list)
		{
			str += s;
		}
			
		return str;
	}
	
	/// <summary>
	/// The game option decides: "on" and "off" force the result, "default" defers to the current
	/// game mode, and any other value counts as off.
	/// </summary>
	public static bool SurvivorsCanHurtEachOther()
	{
		if (GameOptions.SurvivorsFight == "default")
		{
			return defaultHurtOptions[CurrentGameMode];
		}
	
		if (GameOptions.SurvivorsFight == "on")
		{
			return true;
		}
	
		if (GameOptions.SurvivorsFight == "off")
		{
			return false;
		}

		return false;
	}

	/// <summary>
	/// Defaults per game mode when the option is "default": no injuries in Rescue, injuries in
	/// Repair and Survive; a mode without an entry here has no default.
	/// </summary>
	private static Dictionary<GameManager.GameModes, bool> defaultHurtOptions =
		new Dictionary<GameModes, bool>()
		{
			{GameManager.GameModes.Rescue, false},
			{GameManager.GameModes.Repair, true},
			{GameManager.GameModes.Survive, true},
		}
	;
}
