/*
 * Defines an idle solitaire task for an investigated, zombie-free location with more than one
 * survivor, an obvious deck of playing cards, and a per-location cooldown that has elapsed. Each
 * turn tick gives each assigned survivor without cards a deck from the location, dropping those it
 * cannot supply, and plays a shuffle sound. It then rolls for each survivor: a success restores
 * stamina and counts toward completion, and a failure counts toward frustration. Two completions
 * grant a Wits boost and two frustrations end the attempt. Either way the counters reset, the
 * survivor leaves the task, and the location's cooldown restarts.
 */
using System;
using Tortevik;
using System.Collections.Generic;
using System.Linq;
using Extensions;
using System.Windows.Forms;

internal class ZafehouseScript_Task_Solitaire
{
	public static void Task_Solitaire_Initialise(ref int tickInterval, ref SurvivorManager.SurvivorPersonality personalityRequirements, ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
	{
		tickInterval = 60;
		personalityRequirements = new SurvivorManager.SurvivorPersonality (SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.None, SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, SurvivorManager.SurvivorPersonality.RIASECPriority.Low);
		statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics (0, 2, 3, 1, null);
		isIdleTask = true;
		extraParameters.Add ("Gerund", "Playing solitaire");
	}
	
	public static bool Task_Solitaire_Conditions (ref TaskManager.Task _t)
	{
		// All four checks must pass before the item search; a deck that is present but not Obvious
		// does not count.
		if (_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated && _t.Location.Survivors.Count > 1 && _t.Location.GetZombieCount () == 0 && SolitaireCooldownPassed(_t))
		{
			foreach (var itm in _t.Location.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious))
			{
				if (itm.Name == "Deck of playing cards")
				{
					return true;
				}
			}
		}
		
		return false;
	}

	public static string Task_Solitaire_Status (ref TaskManager.Task _t)
	{
		return "Play solitaire.";
	}

	public static void Task_Solitaire_OnTurnTick (ref TaskManager.Task _t)
	{
		// Runs before the loop so survivors who could get no deck are already removed, and so the
		// counters the loop casts without checking exist.
		AssignCards (_t, _t.AssignedSurvivors);

		if(_t.AssignedSurvivors.Count > 0)
			AudioManager.Play ("amb_8_cardshuffle", AudioManager.VolumeLevels.Medium, true);
		
		// Iterating a ToList() copy lets survivors be removed from AssignedSurvivors inside the
		// loop.
		foreach (var s in _t.AssignedSurvivors.ToList())
		{
			// Each success restores a sixteenth of max stamina, e.g. 8 of 128, capped at
			// MaxStamina.
			float stam = s.MaxStamina / 16f;

			// The roll must exceed 10 plus the location's noise, so more noise makes failure, and
			// frustration, more likely.
			if (GameManager.Random.Next (0, 100) > 10 + _t.Location.Noise)
			{
				if (s.Stamina + stam < s.MaxStamina)
				{
					s.Stamina += stam;
					DebugManager.Log.Write(_t.AssignedSurvivors[0].Stamina.ToString());
				}
				else
				{
					s.Stamina = s.MaxStamina;
				}
				// Completion rises on every success, even when stamina was already capped.
				int compl = (int)s.CustomValues ["!game_completion"] + 1;
				s.CustomValues ["!game_completion"] = compl;			
			}
			else 
			{
				int frustration = (int)s.CustomValues ["!frustration"] + 1;
				s.CustomValues ["!frustration"] = frustration;
			}

			// Reaching exactly 2 ends the game; both exits reset the counters to 0.
			if((int)s.CustomValues["!game_completion"] == 2)
			{
				DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(s.Name + " finished playing a game of solitaire. " + s.HeShe() + " says " + s.HeShe().ToLower() + " feels mentally refreshed. ", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low));
				// Wits gains 20% of its base value rounded up for 60*4, e.g. base 7 gives
				// ceil(1.4) = 2.
				s.Statistics.Wits.AddModifier("Solitaire boost", 60 * 4, (int)Math.Ceiling(s.Statistics.Wits.BaseValue * 0.2));
				s.CustomValues ["!game_completion"] = 0;
				s.CustomValues ["!frustration"] = 0;
				_t.AssignedSurvivors.Remove(s);
				// The default delay of 3 is compared in hours by SolitaireCooldownPassed.
				SetDelay(_t);
			}
			else if((int)s.CustomValues["!frustration"] == 2)
			{
				DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(s.Name + " gave up playing solitaire.", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low));
				s.CustomValues ["!game_completion"] = 0;
				s.CustomValues ["!frustration"] = 0;
				_t.AssignedSurvivors.Remove(s);
				SetDelay(_t);
			}
		}
	}

	public static bool Task_Solitaire_OnSimulationTick(ref TaskManager.Task _t)
	{
		return false;
	}
	
	public static void Task_Solitaire_OnFirstRun (ref TaskManager.Task _t)
	{
	}

	static void AssignCards(TaskManager.Task _t, SurvivorManager.SurvivorCollection survivors)
	{
		foreach(var s in survivors.ToList())
		{
			SetupSurvivor(_t, s);

			// Only survivors without a deck take one, so a survivor keeps the same deck across
			// ticks.
			if(!HasCards(s))
			{
				var deck = GetNewDeckOfCards(_t);
				if(deck != null)
				{
					// Moves the deck from the location into the survivor's task items, so the next
					// survivor in the loop needs another deck.
					s.Items.AddTaskItem(deck, _t);
					_t.Location.RemoveItem(deck);
				}
				else
				{
					// With no obvious deck left, this survivor is dropped from the task.
					_t.AssignedSurvivors.Remove(s);
				}
			}
		}
	}

	static bool HasCards(SurvivorManager.Survivor s)
	{
		foreach(var item in s.Items)
			if (item.Name == "Deck of playing cards")
				return true;

		return false;
	}

	static void SetupSurvivor(TaskManager.Task _t, SurvivorManager.Survivor s)
	{
		// Counters are added only when absent, so progress carries over between ticks.
		if (!s.CustomValues.ContainsKey ("!game_completion")) 
			s.CustomValues.Add ("!game_completion", 0);

		if (!s.CustomValues.ContainsKey ("!frustration")) 
			s.CustomValues.Add ("!frustration", 0);
	}

	static ItemManager.Item GetNewDeckOfCards(TaskManager.Task _t)
	{
		// Returns the first obvious deck found, or null if there is none.
		foreach(var i in _t.Location.GetAllItems())
			if(i.Name == "Deck of playing cards" && i.CurrentVisibility == ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
				return i;

		return null;
	}

	static void SetDelay(TaskManager.Task _t, int delay = 3)
	{
		// Both keys are created if missing and then overwritten with the delay and the current
		// time of the finished game.
		if (!_t.Location.CustomValues.ContainsKey ("!solitaire_delay")) 
		{
			_t.Location.CustomValues.Add ("!solitaire_delay", 0);
		}

		_t.Location.CustomValues ["!solitaire_delay"] = (int)delay;

		if (!_t.Location.CustomValues.ContainsKey ("!last_solitaire")) 
		{
			_t.Location.CustomValues.Add ("!last_solitaire", default(DateTime) );
		}

		_t.Location.CustomValues ["!last_solitaire"] = GameState.Time.Now;
	}

	static bool SolitaireCooldownPassed(TaskManager.Task _t)
	{
		// A location with no finished game yet has neither key, so it passes.
		if (!_t.Location.CustomValues.ContainsKey ("!solitaire_delay")) 
		{
			return true;
		}

		if (!_t.Location.CustomValues.ContainsKey ("!last_solitaire")) 
		{
			return true;
		}

		int delay = (int)_t.Location.CustomValues ["!solitaire_delay"];
		// Requires strictly more than delay hours; with delay 3, a game ended at 12:00 blocks the
		// task until after 15:00.
		if ((GameState.Time.Now - (DateTime)_t.Location.CustomValues ["!last_solitaire"]).TotalHours > delay) 
		{
			return true;
		}

		return false;
	}
}
