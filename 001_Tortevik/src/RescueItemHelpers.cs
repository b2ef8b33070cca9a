/*
 * Sets up and tracks the endgame items: SetRescueVariables picks a rescue location and a random
 * future time, stores every detail under string keys in Globals, and calls DistributeRescueItems
 * to pin each item of the "rescue" group to its own location under "RescueLocationDictionary".
 * Each discovery path ends in DiscoverItemAndAddDiaryEntry, which marks the item found, writes
 * diary entries and plays a sound. These paths are TryDiscoverItemAtLocation for visits,
 * ReceiveRescueItem for trades and ReceiveNoteFromCorpses for corpses. Globals is the shared
 * state, so SetRescueVariables must run before the debugger dump or location checks cast those
 * entries.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.GameManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.DiaryManager;
using static Tortevik.RescueItemManager;
using static Tortevik.DebugManager;
using static Tortevik.LocationManager.Location;
using static Tortevik.GameState;
using static Tortevik.AudioManager;
using static Tortevik.AudioManager.VolumeLevels;
using static Tortevik.DiaryManager.DiaryEntry;
using static Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities;
using static Tortevik.RescueItemManager.RescueItemTypes;

public class RescueItemHelpers
{
	/// <summary>
	/// Clears every rescue key first, so a failed run leaves nulls rather than values from an
	/// earlier game.
	/// </summary>
	public static void SetRescueVariables() {
		Globals["RescueLocation"] = null;
		Globals["RescueDateTimeObject"] = null;
		Globals["RescueStreet"] = null;
		Globals["RescueTime"] = null;
		Globals["RescueDay"] = null;
		Globals["RescueFrequency"] = null;
		Globals["RescueDayOrNight"] = null;
		Globals["RescueLocationType"] = null;
		// Only residential, commercial and industrial zones can host the rescue, and Contains
		// ignores the repeated Residential entries.
		List<Location.ZoningTypes> rescue_location_types = new List<Location.ZoningTypes>();
		rescue_location_types.Add(Location.ZoningTypes.Residential);
		rescue_location_types.Add(Location.ZoningTypes.Commercial);
		rescue_location_types.Add(Location.ZoningTypes.Industrial);
		rescue_location_types.Add(Location.ZoningTypes.Residential);
		rescue_location_types.Add(Location.ZoningTypes.Residential);
		
		Location rescue_location = RescueVariables.RescueLocation;
			
		// Early exit if we've already chosen a location (will be null at the start of the game)
		if (RescueVariables.RescueLocation == null) {
			List<Location> all_locations = GameState.Locations.AllLocations.ToList();
			// Groups candidates by name and road, then keeps only groups of one, so the chosen
			// place can be named without ambiguity; shuffling by a random key and taking the first
			// gives a random pick.
			rescue_location = all_locations
							 .Where(loc => rescue_location_types.Contains(loc.ZoningType))	 
		                     .GroupBy(loc => new {loc.Name, loc.RoadName})
		                     .SelectMany(locs_by_street => locs_by_street, (locs_by_street, grouped_loc) => new { locs_by_street, grouped_loc })            
		                     .Where(c => c.locs_by_street.Count() == 1)
		                     .OrderBy(c => GameManager.Random.NextDouble())
		                     .Select(c => c.grouped_loc).FirstOrDefault();
		}
		
		// We can't go any further if we can't find a rescue location
		if (rescue_location == null) {
			// Reached when no zoned location has a unique name and road pair.
			throw new System.Exception("Could not find unique location for chopper");
		}
		
		// Set the rescue location
		Globals["RescueLocation"]     = rescue_location;
		Globals["RescueLocationType"] = rescue_location.LocationType.ToString();
		// Matches from the first character that is neither a digit nor a space to the end, so "12
		// Elm Street" gives "Elm Street" and an address with no such character leaves RescueStreet
		// null.
		Regex r = new Regex("[^0-9 ].*");
		if (r.IsMatch(rescue_location.Address)) {
			Globals["RescueStreet"]   = r.Match(rescue_location.Address).Groups[0].Value;
		}
		
		// Set the rescue time
		DateTime rescue_dt  = Time.Now;
		// The day and hour offsets come from the bounds in RescueVariables and are added to the
		// current game time.
		int random_day_mod  = GameManager.Random.Next(RescueVariables.MinimumDay, RescueVariables.MaximumDay);
		int random_hour_mod = GameManager.Random.Next(RescueVariables.MinimumHour, RescueVariables.MaximumHour);
		rescue_dt           = rescue_dt.AddDays(random_day_mod);
		rescue_dt           = rescue_dt.AddHours(random_hour_mod);
		Globals["RescueDateTimeObject"] = rescue_dt;
		
		// Pads to four digits, so hour 7 becomes "0700" and hour 14 becomes "1400".
		int hour_value = rescue_dt.Hour;
		if (hour_value >= 0 && hour_value <= 9) {
			Globals["RescueTime"] = "0" + hour_value.ToString() + "00";
		} else {
			Globals["RescueTime"] = hour_value.ToString() + "00";
		}
		
		// Hours 0 to 6 and 18 to 23 count as night, and 7 to 17 as day.
		if (rescue_dt.Hour >= 0 && rescue_dt.Hour <= 6 || rescue_dt.Hour >= 18) {
			Globals["RescueDayOrNight"] = "Night";
		} else {
			Globals["RescueDayOrNight"] = "Day";
		}
				
		Globals["RescueDay"]       = RescueDateToString(rescue_dt);
		
		Globals["RescueFrequency"] = HelperFunctions.GetRandomRadioFrequency();
		// Notes are left out of the distribution, so they are not tied to any location.
		Globals[
		    "RescueLocationDictionary"] = DistributeRescueItems("rescue", 
													      new List<string>(new string[] {"Note"}));
		
	}
	
	/// <summary>
	/// Routes arrival handling by game mode, and modes other than Rescue and Repair do nothing.
	/// </summary>
	public static void FireGameStateEventsOnArrival(Location loc, 
	                                                SurvivorCollection s_s, 
	                                                ItemCollection itemPool) {
		switch (GameState.GameMode) {
			case GameModes.Rescue:
				RescueArrival(loc, s_s, itemPool);
				break;
			case GameModes.Repair:
				VehicleVictoryHelpers.RepairArrival(loc, s_s, itemPool);
				break;
			default:
				return;
		}
	}
	
	private static void RescueArrival(Location loc, 
	                                  SurvivorCollection s_s, 
	                                  ItemCollection item_pool) {
		
	}
	
	/// <summary>
	/// Index 0 is blank so Month, which runs from 1 to 12, can index the array directly, and a date
	/// gives a string such as "Tuesday, March 4".
	/// </summary>
	internal static string RescueDateToString(DateTime dt) {
		string rescue_date = "";
		string[] month_strings = { "", "January", "February", "March", "April", "May", 
								     "June", "July", "August", "September", "October", 
								     "November", "December"};
		rescue_date = dt.DayOfWeek.ToString() + ", " + month_strings[dt.Month] + " " + dt.Day.ToString();
		return rescue_date;
	}
	
	// Must be run after locations are initialised
	public static Dictionary<Location, RescueItem> DistributeRescueItems(string group_name, 
																	     List<string> exclusions) {
		// Maps each location to at most one item.
		Dictionary<Location, RescueItem> return_dict = new  Dictionary<Location, RescueItem>();
		Dictionary<string, RescueItem> rescue_item_dict = RescueItemManager.RescueItemDatabase;
		List<Location> all_locations = new List<Location>(GameState.Locations.AllLocations);
		// Remove null items from all_locations
		all_locations.RemoveAll(loc => loc == null);
		
		// Gives each item whose group matches and whose key is not excluded a random remaining
		// location, then removes that location so no two items share one.
		foreach (KeyValuePair<string, RescueItem> item in rescue_item_dict) {
			if (!exclusions.Contains(item.Key) && item.Value.RescueItemGroup == group_name) {
				Location random_loc = all_locations[GameManager.Random.Next(0, all_locations.Count-1)];
				return_dict[random_loc] = item.Value;
				all_locations.Remove(random_loc);
			}
		}
		
		return return_dict;
	}
	
	/// <summary>
	/// Builds a multi-line summary of the rescue globals for the debug log, so it is only
	/// meaningful after SetRescueVariables.
	/// </summary>
	public static void SendRescueItemInitialisationToDebugger() {
		string log = "\n--- RESCUE DETAILS ---";
		log += "\nLocation: " + Globals["RescueLocationType"];
		log += "\nStreet: " + Globals["RescueStreet"];
		log += "\nTime: " + Globals["RescueTime"];
		log += "\nDay:" + Globals["RescueDay"];
		log += "\nDay/night: " + Globals["RescueDayOrNight"];
		log += "\nFrequency: " + Globals["RescueFrequency"];
		log += "\n---";
		DateTime rescue_dt = new DateTime();
		if (Globals.ContainsKey("RescueDateTimeObject")) {
			rescue_dt = (DateTime)Globals["RescueDateTimeObject"];
		}
		// Countdown is the rescue time minus the current game time, shown as whole days plus
		// remaining hours.
		TimeSpan countdown = rescue_dt - Time.Now;
		log += "\nCountdown: " + countdown.Days.ToString() + " days, " + countdown.Hours.ToString() + " hours to go";
		log += "\n---";
		log += "\nItem start locations: ";
		Dictionary<Location, RescueItem> rescue_dict  = (Dictionary<Location, RescueItem>)Globals["RescueLocationDictionary"];
		// Lists each item's starting location and flags any already found.
		foreach (KeyValuePair<Location, RescueItem> kvp in rescue_dict) {
			log += "\n -" + kvp.Key.Name + "(" + kvp.Key.Address + "): " + kvp.Value.Name;
			if (GameState.RescueItems.Discovered.Contains(kvp.Value)) {
				log += " (discovered)";
			}
		}
		DebugManager.Log.Write(log, false);
	}
	
	/// <summary>
	/// Shuffles every item in the database, then discovers the first max_items of them at the
	/// selected location. A value of zero or less means all, so max_items 3 with 10 items discovers
	/// 3.
	/// </summary>
	public static void DiscoverAllItems(int max_items = 0) {
		// Used to test the final diary
		Dictionary<string, RescueItem> rescue_item_dict = RescueItemManager.RescueItemDatabase;
		List<RescueItem> rescue_items = new List<RescueItem>();
		foreach (KeyValuePair<string, RescueItem> kvp in rescue_item_dict) {
			rescue_items.Add(kvp.Value);
		}
		GameManager.Functions.ShuffleList<RescueItem>(ref rescue_items);
		if (max_items > 0) {
			max_items = Math.Min(max_items, rescue_items.Count);
		} else {
			max_items = rescue_items.Count;
		}
		for (int i = 0; i < max_items; i++) {
			DiscoverItemAndAddDiaryEntry(null, rescue_items[i], GameState.Locations.SelectedLocation);
		}
	}
	
	/// <summary>
	/// Central discovery step used by every other discovery path here.
	/// </summary>
	public static void DiscoverItemAndAddDiaryEntry(string introduction, 
	                                                RescueItem ri, 
	                                                Location loc) {
		// Discover item (ignores if already discovered)
		ri.Discover();
		// Note items other than Radio and Map get a note diary entry and a random tearing sound,
		// and Radio and Map each play their own sound.
		if (ri.Name != "Radio" && ri.Name != "Map" && ri.RescueItemType == RescueItemTypes.Note) {
			// Add rescue note diary entry
			DiaryManager.AddRescueItemNoteEntry(loc, ri);
			
			// Play tearing paper sound effect
			string[] sfx = new string[] { "tearnote1", "tearnote2", "tearnote3"};
			AudioManager.Play(sfx[GameManager.Random.Next(0, sfx.Length-1)], VolumeLevels.Full);
		} else if (ri.Name == "Radio") {
			AudioManager.Play("radiofound", VolumeLevels.Full);
		} else if (ri.Name == "Map") {
			AudioManager.Play("mapfound", VolumeLevels.Full);
		}
		// Finding the frequency copies the stored rescue frequency into the Radio item's text.
		if (ri.Name == "Frequency") {
			RescueItem radio_ri = RescueItemDatabase["Radio"];
			radio_ri.Text = (string)Globals["RescueFrequency"];
		}
		if (ri.RescueItemType == RescueItemTypes.Photo) {
			// Add rescue photo diary entry
			DiaryManager.AddRescueItemPhotoEntry(loc, ri);
		}
		
		// Add introduction for rescue item if there is one
		if (introduction != null) {
			// The introduction is added after the item's own entries, as a separate entry.
			DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(introduction, loc, DiaryEntryPriorities.None));
		}
	}
	
	// Just returns the item discovered
	public static RescueItem DiscoverRandomItemAndAddDiaryEntry(string introduction, Location loc) {
		// Takes the first undiscovered eligible item in the database's enumeration order, so the
		// choice is not random. Repair mode draws from the "repair" group and every other mode
		// from "rescue", and fixed items such as Radio, Map, Note and the repair entries are
		// always skipped.
		RescueItem ri_to_discover = null;
		foreach (KeyValuePair<string, RescueItem> kvp in RescueItemManager.RescueItemDatabase) {
			string rescue_type = "rescue";
			if (GameState.GameMode == GameModes.Repair) {
				rescue_type = "repair";
			}
			if (!RescueItemManager.DiscoveredRescueItems.Contains(kvp.Value) 
			    && kvp.Value.Name != "Radio" 
				&& kvp.Value.Name != "Map" 
				&& kvp.Value.Name != "RepairProgress" 
				&& kvp.Value.Name != "RepairVehiclePhoto" 
				&& kvp.Value.Name != "Note" 
				&& kvp.Value.RescueItemGroup == rescue_type) {
				ri_to_discover = kvp.Value;
				break;
			}
		}
		// Returns null when every eligible item is already discovered.
		if (ri_to_discover != null) {
			InternalExtensions.StringToConsole("DISCOVERING: " + ri_to_discover.Name);
			DiscoverItemAndAddDiaryEntry(introduction, ri_to_discover, loc);
			return ri_to_discover;
		}
		return null;
	}
	
	/// <summary>
	/// Writes a diary entry when the party visits a location holding an undiscovered item.
	/// </summary>
	public static void TryDiscoverItemAtLocation(Location loc, SurvivorCollection s_s) {
		string diary_entry = null;
		string radio_entry = null;
		string note_entry  = null;
		// The first survivor in the collection is named as the finder. In Repair mode the radio
		// text describes a map, and in other modes both texts stay null.
		switch (GameState.GameMode) {
			case GameModes.Rescue:
				radio_entry = s_s[0].Name + " found a radio in the " + loc.Rooms[GameManager.Random.Next(0, loc.Rooms.Count-1)].Name.ToLower() + ". If we have the right frequency, we can use this to contact the rescue team when we get to the evac point. ";
				note_entry  = s_s[0].Name + " found a note pinned to the door. It contains information about a rescue operation. " + s_s[0].HeShe() + " tore out the relevant details. ";
				break;
			case GameModes.Repair:
				radio_entry = s_s[0].Name + " found a map in the " + loc.Rooms[GameManager.Random.Next(0, loc.Rooms.Count-1)].Name.ToLower() + ". We can use this to leave the town once we have a vehicle. ";
				note_entry  = s_s[0].Name + " found a note. It contains details about a recent scavenging operation. ";
				break;
		}
		Dictionary<Location, RescueItem> dict = (Dictionary<Location, RescueItem>)Globals["RescueLocationDictionary"];
		if (dict == null) {
			return;
		}
		// Already discovered items do nothing, so a place can be revisited without repeating the
		// entry.
		if (dict.ContainsKey(loc) && !Tortevik.RescueItemManager.DiscoveredRescueItems.Contains(dict[loc])) {
			if (dict[loc].Name != "Radio" && dict[loc].Name != "Map") {
				diary_entry = note_entry;
			} else {
				diary_entry = radio_entry;
			}
			// A group of two or more gets a positive experience, and a sentence about it is
			// appended to the entry.
			if (loc.Survivors.Count > 1) {
				loc.Survivors.ApplyPositiveExperience();
				diary_entry += loc.Survivors.ToString() + " " + loc.Survivors.IsAre().ToLower() + " getting along better after the discovery. ";
			}
			DiscoverItemAndAddDiaryEntry(null, dict[loc], loc);
		}
		EntryBuilder eb = new EntryBuilder(loc);
		eb.AddString(diary_entry);
		eb.WriteToDiary();
	}
	
	/// <summary>
	/// Only a roll of zero continues, and otherwise nothing is received.
	/// </summary>
	public static string ReceiveRescueItem(Location loc) {
		if (GameManager.Random.Next(0, 4) > 0) {
			return null;
		}
		string radio_entry = null;
		string rescue_note_discovery_entry = null;
		string note_entry  = null;
		// The returned fragments begin with a space and end mid-paragraph, ready to follow the
		// caller's own text.
		switch (GameState.GameMode) {
			case GameModes.Rescue:
				radio_entry = " a walkie talkie. We can use this to contact the rescue chopper when it arrives. ";
				rescue_note_discovery_entry = "Radio";
				note_entry  = " a note. It contains details about the rescue operation. ";
				break;
			case GameModes.Repair:
				radio_entry = " a map. We can use this to safely leave the town once we find a vehicle. ";
				rescue_note_discovery_entry = "RepairMap";
				note_entry  = " a note. It contains details about a recent scavenging operation. ";
				break;
		}
		// The mode's key item (Radio or RepairMap) is handed over first, and later calls fall back
		// to a random note.
		RescueItem ri = RescueItemDatabase[rescue_note_discovery_entry];
		if (!RescueItemManager.DiscoveredRescueItems.Contains(ri)) {
			DiscoverItemAndAddDiaryEntry(null, ri, loc);
			return radio_entry;
		} else {
			RescueItem discovered_ri = DiscoverRandomItemAndAddDiaryEntry(null, loc);
			// Returns null when there is nothing left to discover.
			if (discovered_ri != null) {
				return note_entry;
			}
		}
		
		
		return null;
	}
	
	/// <summary>
	/// Survive mode has no items to find, so it returns at once.
	/// </summary>
	public static void ReceiveNoteFromCorpses(Location loc) {
		if (GameState.GameMode == GameModes.Survive) {
			return;
		}
		string mission_mode = "rescue";
		if (GameState.GameMode == GameModes.Repair) {
			mission_mode = "scavenging operation";
		}
		// The entry names the first survivor at the location and is passed as the introduction, so
		// it is written after the item's own entries.
		string diary_entry = loc.Survivors[0].Name + " discovered some notes stuffed into one of the corpse's pockets. One note mentioned something about a " + mission_mode + " operation. " + loc.Survivors[0].HeShe() + " cut out the relevant details. ";
		DiscoverRandomItemAndAddDiaryEntry(diary_entry, loc);
	}
}
