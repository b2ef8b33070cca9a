/*
 * Once a day after a first hourly trigger, picks one rumour held by a living survivor that is
 * older than a randomly drawn fade delay. It deletes that rumour and logs a diary note at the
 * survivor's location. Outside Repair, Rescue and Survive modes it pushes the next trigger ten
 * years ahead instead. With exactly one living survivor it returns without rescheduling.
 */
using System;
using Tortevik;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using Extensions;

public class ZafehouseScript_RumourEvents
{
	static int daysBetweenEvents = 1;
	/// <summary>
	/// The fade bounds are read from RescueVariables once, when the class's static fields are
	/// initialised.
	/// </summary>
	static int minDaysBeforeFade = RescueVariables.rumourFadeDelayMin;
	static int maxDaysBeforeFade = RescueVariables.rumourFadeDelayMax;
	static List<GameManager.GameModes> allowedModes = new List<GameManager.GameModes>() { GameManager.GameModes.Repair, GameManager.GameModes.Rescue, GameManager.GameModes.Survive };

	public static void PeriodicEvent_RumourEvents_Initialise (ref DateTime first_trigger_date)
	{
		first_trigger_date = first_trigger_date.AddMinutes (60);
	}

	public static void PeriodicEvent_RumourEvents_OnTrigger (ref DateTime next_trigger_date)
	{
		// No rumour events happen outside of modes in allowedModes.
		if (!allowedModes.Contains(GameState.GameMode))
		{
			// Pushes the next trigger ten years out rather than cancelling the event.
			next_trigger_date = next_trigger_date.AddYears (10);
			return;
		}

		//No rumour events happen if there's only one survivor
		if(GameState.Survivors.LivingSurvivors.Count == 1)
			return;

		// Only reached when the living survivor count is not one; the early return above leaves
		// next_trigger_date unchanged.
		next_trigger_date = next_trigger_date.AddDays (daysBetweenEvents);

		// One delay is drawn per trigger and applied to every rumour; a rumour qualifies only when
		// it is strictly older than that many days.
		int fadeDelay = GameManager.Random.Next (minDaysBeforeFade, maxDaysBeforeFade);

		var rumours = from s in GameState.Survivors.LivingSurvivors
						from r in s.Rumours.ToList().Shuffled()
						where (GameManager.CurrentDate - r.Value.RumourDate).TotalDays > fadeDelay
					 select new { survivor = s, rumour = r.Value };

		// If no rumour is old enough, nothing fades this trigger.
		if (rumours.Count () < 1)
			return;
		var itm = rumours.Random ();
		
		// A survivor without a location keeps the picked rumour, and no other rumour is tried this
		// trigger.
		if (itm.survivor.Location != null)
		{
			SurvivorManager.DeleteRumourFromSurvivor (itm.survivor, itm.rumour);
			DiaryManager.AddEntry (itm.survivor.Location, "Rumours about " + itm.survivor.Name + "'s past have faded. ");
		}
		
	}
}
