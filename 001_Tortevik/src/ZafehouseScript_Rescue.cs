/*
 * Drives the ending of Rescue mode. Every ten minutes it reads the rescue location and date from
 * GameState.Globals and refreshes static flags for discovered rescue items and for where the
 * survivors are. It then picks at most one diary message from the time left before the chopper: a
 * rare coming-soon notice one to two days out, one-time two-hour and one-hour warnings, or Rescue,
 * which ends the game as won or lost. The helpers take no flag parameters and read the shared
 * static fields instead, so OnTrigger refreshes them before calling any helper.
 */
using System;
using System.Collections.Generic;
using Tortevik;

public class ZafehouseScript_Rescue {
    

	/// <summary>
	/// Set from the RescueLocation global on each trigger; the helpers dereference it without
	/// checking.
	/// </summary>
	private static Tortevik.LocationManager.Location rescue_location = null;
	//Flags
	private static bool some_at_rescue_location = false;
	private static List<Tortevik.LocationManager.Location> survivor_locations = new List<Tortevik.LocationManager.Location>();
	/// <summary>
	/// two_hour_reached, one_hour_reached and chopper_arrived are each set when their stage runs,
	/// so each stage fires once; nothing shown clears them.
	/// </summary>
	private static bool two_hour_reached = false;
	private static bool one_hour_reached = false;
	//Rescue Item Flags
	private static bool day_known = false;
	/// <summary>
	/// These item flags are only ever set to true, from the names of the discovered rescue items in
	/// OnTrigger.
	/// </summary>
	private static bool time_known = false;
	private static bool freq_known = false;
	private static bool street_known = false;
	private static bool radio_owned = false;
	private static bool location_known = false;
	private static bool all_at_location = false;
	private static bool chopper_arrived = false;

	public static void PeriodicEvent_Rescue_Initialise(ref DateTime first_trigger_date)
	//Called when the object is created. Allows you to override the default initial trigger date
	{
		//We initialise the date two minutes in so the player's global flags are populated
		first_trigger_date = first_trigger_date.AddMinutes(2);
	}

	public static bool PeriodicEvent_Rescue_CriticalCheck()
	//This function is called every minute. If it returns true, the object will be checked for triggers.
	//You don't need to add a call to the critical checker - it happens automatically.
	{
		// Returning true unconditionally leaves the trigger dates alone to decide when OnTrigger
		// runs.
		return true;
	}

	public static void PeriodicEvent_Rescue_OnTrigger(ref DateTime next_trigger_date)
	//Called when the object triggers
	{
		if (Tortevik.GameState.GameMode != Tortevik.GameManager.GameModes.Rescue) {
			// In other modes it reschedules a year ahead and does nothing else.
			next_trigger_date = next_trigger_date.AddYears(1);
			return;
		}
		//ERROR CHECKING
		var _ = new Tortevik.DebugManager.ErrorReporter("PeriodicEvent_Rescue_OnTrigger");
		// Both globals are submitted for null checks, and GenerateReportAndThrowError runs ahead
		// of the code that casts and dereferences them.
		_.SubmitForNullCheck("ResueLocation", Tortevik.GameState.Globals["RescueLocation", null]);
		_.SubmitForNullCheck("RescueDateTimeObject", Tortevik.GameState.Globals["RescueDateTimeObject", null]);
		_.GenerateReportAndThrowError();

		//Update the next_trigger_date
		next_trigger_date = next_trigger_date.AddMinutes(10);

		//Get relevant locations
		if (Tortevik.GameState.Globals.ContainsKey("RescueLocation")) {
			rescue_location = (Tortevik.LocationManager.Location)Tortevik.GameState.Globals["RescueLocation", null];
		}

		List<Tortevik.LocationManager.Location> survivor_locs = new List<Tortevik.LocationManager.Location>();
		foreach (Tortevik.LocationManager.Location loc in Tortevik.GameState.Locations.AllLocations) {
			if (loc.Survivors.Count > 0) {
				survivor_locs.Add(loc);
			}
		}
		if (survivor_locs.Count == 0) {
			// With no populated location there is nowhere to write an entry, so the trigger ends
			// after scheduling the next one and before any flag is refreshed.
			return;
		}

		//Check hardware
		foreach (Tortevik.RescueItemManager.RescueItem r in Tortevik.RescueItemManager.DiscoveredRescueItems) {
			// Radio and Frequency together allow contact, Location and Street together reveal the
			// rescue point, and Day and Time only change the wording.
			if (r.Name == "Radio") {
				radio_owned = true;
			}
			else if (r.Name == "Time") {
				time_known = true;
			}
			else if (r.Name == "Frequency") {
				freq_known = true;
			}
			else if (r.Name == "Location") {
				location_known = true;
			}
			else if (r.Name == "Day") {
				day_known = true;
			}
			else if (r.Name == "Street") {
				street_known = true;
			}
		}

		//Check survivors
		some_at_rescue_location = false;
		if (rescue_location.Survivors.Count > 0 && Tortevik.GameState.Survivors.LivingSurvivors.Count > 0) {
			some_at_rescue_location = true;
		}

		all_at_location = false;
		// True when the rescue location holds as many survivors as are living.
		if (rescue_location.Survivors.Count == Tortevik.GameState.Survivors.LivingSurvivors.Count) {
			all_at_location = true;
		}

		//Calculate time until rescue
		DateTime rescue_date = new DateTime();
		if (Tortevik.GameState.Globals.ContainsKey("RescueDateTimeObject")) {
			rescue_date = (DateTime)Tortevik.GameState.Globals["RescueDateTimeObject", null];
		}
		// ts turns negative once the rescue date has passed.
		TimeSpan ts = rescue_date - Tortevik.GameState.Time.Now;

		//Possible output for diary entry
		string output = null;

		//Pick a location to display the triggers
		Tortevik.LocationManager.Location selected_location = null;
		// The rescue location reports only when both Location and Street are known and someone is
		// there; otherwise a random populated location does.
		if (location_known == true && street_known == true && rescue_location.Survivors.Count > 0) {
			//Show triggers at the rescue location
			selected_location = rescue_location;
		}
		else {
			//Show triggers at random locations
			selected_location = survivor_locs[Tortevik.GameManager.Random.Next(0,survivor_locs.Count - 1)];
		}

		//CHOPPER COMING SOON
		if (ts.Days >= 1 && ts.Days <= 2 && Tortevik.GameManager.Random.Next(0,300) == 0) {
			Tortevik.SurvivorManager.Survivor reporter = selected_location.Survivors[Tortevik.GameManager.Random.Next(0, selected_location.Survivors.Count - 1)];
			output = TriggerComingSoon(ts.Days, reporter, selected_location);
		}
		//TWO HOUR
		else if (ts.Hours == 2 && two_hour_reached == false && ts.Days == 0) {
			output = TriggerTwoHours();
		}
		//ONE HOUR
		else if (ts.Hours == 1 && one_hour_reached == false && ts.Days == 0) {
			output = TriggerOneHour();
		}
		//Rescue
		else if (ts.Hours == 0 && chopper_arrived == false && ts.Days == 0) {
			output = Rescue();
		}

		// Output stays null when no stage matched. The entry goes to selected_location, which can
		// differ from the rescue location.
		if (output != null) {
			Tortevik.DiaryManager.AddEntry(
                new Tortevik.DiaryManager.StaticDiaryEntry(
                    output,
                    selected_location,
                    Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow
                )
            );
		}

	}

	private static string TriggerComingSoon(int days_remaining, Tortevik.SurvivorManager.Survivor reporter, Tortevik.LocationManager.Location reporting_location) {
		string output = null;
		// output starts null, and += treats null as empty, so the sentence builds as if from an
		// empty string.
		output += reporter.Name + " says " + reporter.HeShe().ToLower() + " heard a chopper in the distance. ";
		if (day_known == true) {
			// Only with the Day item is the number of days given, passed through Utility.ToWord
			// and lowercased.
			output += "It'll be here in " + Utility.ToWord(days_remaining).ToLower() + " days. ";
		}
		else {
			output += "We've no idea when it will arrive, but it must be soon. ";
		}
		return output;
	}

	private static string TriggerTwoHours() {
		two_hour_reached = true;
		Tortevik.SurvivorManager.SurvivorCollection ss = Tortevik.GameState.Survivors.LivingSurvivors;
		string output = null;
		if (ss.Count > 1) {
			output = "We can definitely hear the rescue chopper. ";
		}
		else {
			output = "The chopper is on the way. ";
		}
		bool location_and_street = false;
		if (location_known == true && street_known == true) {
			location_and_street = true;
		}
		// When the point is known but nobody is there, nothing is added after the opening
		// sentence.
		if (location_and_street == true) {
			//We know where the rescue point is
			if (all_at_location == true) {
				//If they're all in the rescue point
				if (Tortevik.GameState.Survivors.LivingSurvivors.Count > 1) {
					output += "We're all at the rescue point - we just need to wait it out. ";
				}
				else {
					output += ss[0].Name + " is at the rescue point. " + ss[0].HeShe() + " just has to wait it out. ";
				}
			}
			else if (some_at_rescue_location == true) {
				//Theu they're all definitely not in the rescue point
				//But at least one is!
				if (Tortevik.GameState.Survivors.LivingSurvivors.Count > 1) {
					output += "We're not all the rescue point yet. ";
				}
				else {
					output += ss[0].Name + " should make " + ss[0].HisHer().ToLower() + " way to the " + rescue_location.Name.ToLower() + " on " + rescue_location.Address + ". ";
				}
			}
		}
		else if (location_known == true && street_known == false) {
			//We know the location but not the street
			output += "We know it's coming to a " + rescue_location.Name.ToLower() + " but we don't know the street. ";
		}
		else if (location_known == false && street_known == true) {
			//We know the street not the location
			output += "We know the rescue point is somewhere on " + rescue_location.Address + ", we just don't know exactly where. ";
		}
		else {
			output += "The chopper is on its way but we've no idea where the rescue point is. We only have a few hours to find out. ";
		}
		Tortevik.AudioManager.Play("amb_13_chopper_distance");
		return output;
	}

	private static string TriggerOneHour() {
		one_hour_reached = true;
		Tortevik.SurvivorManager.SurvivorCollection ss = Tortevik.GameState.Survivors.LivingSurvivors;
		string output = null;
		output = "The rescue chopper is close now - ";
		// The Time item changes only this wording; the later branches depend on location, street,
		// radio and frequency.
		if (time_known == true) {
			output += "it will be here within the hour. ";
		}
		else {
			output += "it will probably be gone within the hour. ";
		}
		bool location_and_street = false;
		if (location_known == true && street_known == true) {
			location_and_street = true;
		}
		if (location_and_street == true) {
			//We know where the rescue point is
			if (all_at_location == true) {
				//If they're all in the rescue point
				if (Tortevik.GameState.Survivors.LivingSurvivors.Count > 1) {
					output += "We're all at the rescue point. ";
					// Both radio and frequency are needed for the contact wording, matching what
					// Rescue requires for a win.
					if (radio_owned == true && freq_known == true) {
						output += "We'll contact the chopper on the rescue frequency when it's overhead. ";
					}
					else {
						output += "It doesn't matter anyway - the chopper won't land unless someone makes contact on the rescue frequency. ";
					}
				}
				else {
					output += ss[0].Name + " is at the rescue point. ";
					if (radio_owned == true && freq_known == true) {
						output += ss[0].HeShe() + " just has to wait it out and contact the chopper on the rescue frequency when it's overhead. ";
					}
					else {
						output += "It doesn't matter anyway - the chopper won't land unless someone makes contact on the rescue frequency. ";
					}
				}
			}
			else if (some_at_rescue_location == true) {
				//They're all definitely not in the rescue point
				//But at least one is!
				if (Tortevik.GameState.Survivors.LivingSurvivors.Count > 1) {
					output += "We're not all the rescue point yet. ";
				}
				else {
					output += ss[0].Name + " should make " + ss[0].HisHer().ToLower() + " way to the " + rescue_location.Name.ToLower() + " on " + rescue_location.Address + ". ";
				}
			}
		}
		else {
			//We don't know the location of the rescue point
			if (Tortevik.GameState.Survivors.LivingSurvivors.Count > 1) {
				//Multiple people
				output += "We don't know for sure where the rescue point is. ";
				if (radio_owned == true && freq_known == true) {
					output += "We'll try and contact it on the rescue frequency. ";
				}
				else {
					output += "It doesn't matter anyway - we won't be able to contact them on the rescue frequency. ";
				}
			}
			else {
				//One person
				output += ss[0].Name + " doesn't know for sure where the rescue point is. ";
				if (radio_owned == true && freq_known == true) {
					output += "It won't hurt to try and contact the chopper anyway. ";
				}
				else {
					output += "It doesn't matter anyway - the chopper won't land unless someone makes contact on the rescue frequency. ";
				}
			}
		}
		Tortevik.AudioManager.Play("amb_15_chopper_flyby");
		return output;
	}

	private static string Rescue() {
		//Increase font size before game ends
		Tortevik.GameManager.SetEndGameFontSize(48);
		// Setting chopper_arrived first means no later trigger in the same window can run Rescue
		// again.
		chopper_arrived = true;

		string output = null;
		// survivors_at_location holds the living survivors who are not in the rescue location's
		// group; the endings name them as left behind.
		Tortevik.SurvivorManager.SurvivorCollection survivors_at_location = new Tortevik.SurvivorManager.SurvivorCollection();
		Tortevik.SurvivorManager.SurvivorCollection ss = Tortevik.GameState.Survivors.LivingSurvivors;
		foreach (Tortevik.SurvivorManager.Survivor s in Tortevik.GameState.Survivors.LivingSurvivors) {
			if (!rescue_location.Survivors.Contains(s)) {
				survivors_at_location.Add(s);
			}
		}

		// A win needs the radio, the frequency and at least one survivor at the rescue location;
		// anyone elsewhere is named as left behind.
		if (radio_owned == true && freq_known == true && rescue_location.Survivors.Count != 0) {
			//Radio in good working order - win
			Tortevik.AudioManager.Play("amb_14_chopper_overhead");
			output += rescue_location.Survivors.ToString() + " " + rescue_location.Survivors.HasHave().ToLower() + " been rescued from the " + rescue_location.Name.ToLower() + ". ";
			if (survivors_at_location.Count > 0) {
                output += survivors_at_location.ToString() + " " + survivors_at_location.WasWere().ToLower() + " left behind. ";
            }
			Tortevik.GameManager.SetEndGameText(output, Tortevik.GameManager.GameVictoryStates.Won);
			Tortevik.GameManager.WinGame();
		}
		else if (radio_owned == true && freq_known == true && rescue_location.Survivors.Count == 0) {
			//Radio in good working order - Survivors left at the rescue point have died
			string their_were = "weren't";
			// their_were switches to the singular only when exactly one survivor is elsewhere.
			if (survivors_at_location.Count == 1) {
				their_were = "wasn't";
			}
            output += survivors_at_location.ToString() + " " + survivors_at_location.WasWere().ToLower() + " able to contact the chopper, but " + their_were + " at the rescue location. ";
			output += "The chopper didn't stick around. ";
			Tortevik.AudioManager.Play("amb_13_chopper_distance");
            Tortevik.GameManager.SetEndGameText(output, Tortevik.GameManager.GameVictoryStates.Lost);
			Tortevik.GameManager.LoseGame();
		}
		else if ((radio_owned == true && freq_known == false) || (radio_owned == false && freq_known == true) || (radio_owned == false && freq_known == false)) {
			//Radio defective or doesn't exist (i.e. you haven't found the hardware) - Radio malfunctions - chopper doesn't stop.
			if (rescue_location.Survivors.Count > 0) {
				Tortevik.AudioManager.Play("amb_14_chopper_overhead");
                output += rescue_location.Survivors.ToString() + " " + rescue_location.Survivors.WasWere().ToLower() + " at the right place, but had no way of contacting the chopper. ";
				// A non-null RescueVariables.HardwareTestString replaces the generated end text.
				if (RescueVariables.HardwareTestString != null) {
					Tortevik.GameManager.SetEndGameText(RescueVariables.HardwareTestString, Tortevik.GameManager.GameVictoryStates.Lost);
					Tortevik.GameManager.LoseGame();
				}
				else {
					Tortevik.GameManager.SetEndGameText(output, Tortevik.GameManager.GameVictoryStates.Lost);
					Tortevik.GameManager.LoseGame();
				}
			}
			else if (survivors_at_location.Count > 0){
				Tortevik.AudioManager.Play("amb_13_chopper_distance");
                output += "Even if " + Tortevik.GameState.Survivors.LivingSurvivors.ToString() + " " + Tortevik.GameState.Survivors.LivingSurvivors.WasWere().ToLower() + " at the right location, " + Tortevik.GameState.Survivors.LivingSurvivors.HeSheThey().ToLower() + " had no way of contacting the chopper. ";
				Tortevik.GameManager.SetEndGameText(output, Tortevik.GameManager.GameVictoryStates.Lost);
				Tortevik.GameManager.LoseGame();
			}
		}
		// The same text that set the end-game message also becomes OnTrigger's diary entry.
		return output;
	}

}
