/*
 * Implements a survivor task in which the assigned survivors make noise at their location to draw
 * zombies, in one of three sizes chosen through a dynamic variable. Conditions stores the task's
 * tracker in a static field that the turn tick later increments, so the turn tick depends on
 * Conditions having run. The populator offers only the sizes recorded as possible in the
 * location's CustomValues, and the handler turns the stored code into display text. The turn tick
 * rolls for success, makes noise, consumes bonfire items, plays a sound, writes a diary entry and
 * unassigns the survivors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.AudioManager;
using static Tortevik.DiaryManager;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;
using static Tortevik.MapManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Task: Create Distraction
 * -----------------------------------------------------------------------------
 */

internal class ZafehouseScript_Task_CreateDistraction 
{

	// -----------------------------------------------------------------------------
	#region "Task variables and initialization"
	
	private static TaskTracker tracker;

	private static string tracker_key_distractions = "Distractions";

	private static string[] initial_task_variables = new string[] {
		tracker_key_distractions
	};
	
	/// <summary>
	/// Sets the tick interval, requirements and idle flag, and adds named extras; Dictionary.Add
	/// throws if extraParameters already holds one of these keys.
	/// </summary>
	public static void Task_CreateDistraction_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
	{
		tickInterval = 10;
		personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.None,SurvivorPersonality.RIASECPriority.Low,SurvivorPersonality.RIASECPriority.Medium,SurvivorPersonality.RIASECPriority.High,SurvivorPersonality.RIASECPriority.Low,SurvivorPersonality.RIASECPriority.Low);
		statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, -1, 1, 1);
		isIdleTask = false;
		
		extraParameters.Add("Gerund", "Creating a distraction");
		// This text should agree with the checks in CheckDistractionRequirements and the turn
		// tick: a stereo for music, and gasoline plus ten furniture items for a bonfire.
		extraParameters.Add("ConditionsText", "Making noise is always possible; playing music requires a stereo; starting a bonfire requires gasoline and 10 items of furniture.");
		extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Moderate);
		extraParameters.Add("Knowledge", new Dictionary<string, float>() { { "Musician", 3.0f } });
	}

	#endregion
	
	// -----------------------------------------------------------------------------
	#region "Start conditions, status and variables"

	public static bool Task_CreateDistraction_Conditions(ref Task _t)
	{
		// The tracker is kept in a static field shared by every instance of this task, so the turn
		// tick increments whichever tracker was fetched here most recently.
		tracker = Trackers.GetTaskTracker(_t);
		
		for (int c = 0; c < initial_task_variables.Length; c++)
			tracker.IncrementTaskVariable(initial_task_variables[c], 0);
		
		// Returns true only when the location is Investigated and has at least one survivor
		// present.
		if (_t.Location.DiscoveryState == DiscoveryStates.Investigated && _t.Location.Survivors.Count > 0)
			return true;
		else
			return false;
	}

	public static string Task_CreateDistraction_Status(ref Task _t)
	{
		return "Create a distraction by %distraction_type%.";
	}
		
	public static void Task_CreateDistraction_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
	{
		tag = "distraction_type";
		defaultValue = "making noise";
		// The default display text "making noise" differs from "making a ruckus", which the
		// populator and the handler use for the same "small" code.
		defaultObject = "small";
		populator = new Task.DynamicOptionPopulator(DynamicVariablePopulator);
		handler = new Task.DynamicOption(DynamicVariableHandler);
	}

	public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options)
	{
		// This call must run before the casts below: it adds both CustomValues keys if they are
		// absent, so the lookups cannot miss.
		CheckDistractionRequirements(_t);

		bool musicPossible = (bool)_t.Location.CustomValues["enough_for_medium_distraction"];
		bool firePossible = (bool)_t.Location.CustomValues["enough_for_large_distraction"];

		// Each option maps display text to the code stored as the variable's object, and the small
		// option is always offered.
		options.Add("making a ruckus", "small");

		if (musicPossible == true)
			options.Add("playing music", "medium");

		if (firePossible == true)
			options.Add("starting a bonfire", "large");
	}

	public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue)
	{
		// Converts the stored code back to display text; any other string passes through
		// unchanged.
		string typeCode = (string)data;
		if (typeCode == "small") typeCode = "making a ruckus";
		else if (typeCode == "medium") typeCode = "playing music";
		else if (typeCode == "large") typeCode = "starting a bonfire";
		newValue = typeCode;
	}

	#endregion
	
	// -----------------------------------------------------------------------------
	#region "Turn tick"

	public static void Task_CreateDistraction_OnTurnTick(ref Task _t)
	{
		// Reads the stored code (small, medium or large), not the display text.
		string distractionType = _t.GetDynamicVariableObject<string>("distraction_type");

		CheckDistractionRequirements(_t);
		
		// complicated roll
		TaskCalculator calc = new TaskCalculator(_t, 25f, 95f);
		calc.AddRelationshipPenalty(0.5f); // half the penalty
		calc.AddAllAssignedSurvivorsEffectivenessBonus(1f);

		// Success decides the diary wording, and in the medium and small paths it also decides the
		// noise level.
		bool success = calc.RollAndAdjustRelationships(-1, -1);

		EntryBuilder eb = new EntryBuilder(_t.Location);
		// C# concatenation treats null as empty, so += works on this. If the code matches none of
		// the three branches, entry stays null and no noise or sound is made, but the tracker is
		// still incremented.
		string entry = null;
		
		if (distractionType == "medium")
		{
			// The stereo is found by exact name among Obvious items of any type, whereas
			// CheckDistractionRequirements also requires it to be a Tool.
			Item stereo = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).Where((item) => item.Name == "Stereo").FirstOrDefault();		
			if (stereo != null) 
			{
				entry += _t.AssignedSurvivors.ToString() + " turned up the stereo to a deafening level. It will probably attract zombies from a few blocks away";
				if (success == false) {
					entry += ", but the stereo could probably have been better positioned. ";
					_t.Location.MakeMassiveNoise(Loudness.Medium);
				}
				else {
					entry += ". ";
					_t.Location.MakeMassiveNoise(Loudness.High);
				}
				PlayDistractionSound(_t, "amb_17_guitar_distract");
			}
			else {
				entry += CreateMinorDistraction(_t, success, _t.AssignedSurvivors.ToString() + " wanted to use the stereo to create a distraction but it wasn't available. ");
					PlayDistractionSound(_t, "amb_18_clanging_distract");
			}
		}
		else if (distractionType == "large") 
		{
			// take items
			IEnumerable<Item> furniture = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Furniture).ToList().Take(10);
			Item gasoline = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).Where((item) => item.Name == "Can of gasoline").FirstOrDefault();

			// Because of Take(10), furniture holds at most 10 items, so this is true only with ten
			// pieces and an Obvious can of gasoline; furniture visibility is not checked. For
			// example, 12 pieces pass and ten are burned, while 9 pieces fail.
			if (furniture.Count() >= 10 && gasoline != null)
			{
				ItemCollection usedItems = new ItemCollection();
				usedItems.AddRange(furniture);

				entry += _t.AssignedSurvivors.ToString() + " started a bonfire by pouring gasoline over " + usedItems.ToGroupedString() + ". ";
				entry += "It will probably attract zombies from all over town";
				// Both outcomes make VeryHigh noise; success changes only the diary wording.
				if (success == false) {
					entry += ", but the bonfire didn't last as long as it should have. ";
					_t.Location.MakeMassiveNoise(Loudness.VeryHigh);
				}
				else {
					entry += ". ";
					_t.Location.MakeMassiveNoise(Loudness.VeryHigh);
				}
				PlayDistractionSound(_t, "amb_19_bonfire_distract");
				// Destroys exactly the pieces named in the entry, then the gasoline, so items are
				// consumed only on this path.
				foreach (Item piece in furniture)
					piece.Destroy();
				
				gasoline.Destroy();
			}
			else {
				List<string> missing = new List<string>();
				if (furniture.Count() < 10)
					missing.Add("did not have enough furniture");
				if (gasoline == null)
					missing.Add("could not find any gasoline");
				string intro = _t.AssignedSurvivors.ToString() + " wanted to start a bonfire, but " + _t.AssignedSurvivors.HeSheThey().ToLower() + " " + HelperFunctions.GetStringSeq(missing) + ". ";
				entry += CreateMinorDistraction(_t, success, intro);
				PlayDistractionSound(_t, "amb_18_clanging_distract");
			}
		}
		else if (distractionType == "small") 
		{
			entry += CreateMinorDistraction(_t, success);
			PlayDistractionSound(_t, "amb_18_clanging_distract");
		}

		// update tracker
		tracker.IncrementTaskVariable(tracker_key_distractions, 1);

		eb.AddString(entry);
		eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);

		// Every assigned survivor is removed once the distraction resolves, whatever the outcome.
		_t.AssignedSurvivors.Clear();
	}

	#endregion
	
	// -----------------------------------------------------------------------------
	#region "Simulation tick and first run"

	public static bool Task_CreateDistraction_OnSimulationTick(ref Task _t)
	{
		return false;
	}
		
	public static void Task_CreateDistraction_OnFirstRun(ref Task _t)
	{
		// does nothing
	}
	#endregion
		
	// -----------------------------------------------------------------------------
	#region "Private subroutines"

	private static string CreateMinorDistraction(Task _t, bool success, string intro = null)
	{
		string entry = null;
		// With an intro, the pronoun follows the intro's closing ". " and keeps its capital;
		// without one, the sentence names the survivors and the lower-cased location.
		if (intro != null)
			entry += intro + _t.AssignedSurvivors.HeSheThey() + " created a minor distraction instead";
		else
			entry += _t.AssignedSurvivors.ToString() + " created a minor distraction at the " + _t.Location.Name.ToLower() + ". It will probably attract some zombies from neighbouring locations";

		if (success == false) {
			entry += ", but it wasn't as effective as it could have been. ";
			_t.Location.MakeMassiveNoise(Loudness.Low);
		}
		else {
			entry += ". ";
			_t.Location.MakeMassiveNoise(Loudness.Medium);
		}
		return entry;
	}

	/// <summary>
	/// Keeps two flags in the location's CustomValues, and they persist between calls. The medium
	/// flag is set true here but never set back to false, and the large flag is cleared only by the
	/// furniture count. Tools must be Obvious and of Tool type, while furniture of any visibility
	/// counts.
	/// </summary>
	private static void CheckDistractionRequirements(Task _t)
	{
		if (_t.Location.CustomValues.ContainsKey("enough_for_medium_distraction") == false)
			_t.Location.CustomValues.Add("enough_for_medium_distraction", false);

		if (_t.Location.CustomValues.ContainsKey("enough_for_large_distraction") == false)
			_t.Location.CustomValues.Add("enough_for_large_distraction", false);

		ItemCollection tools = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Tool).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
		foreach (Item tool in tools)
		{
			if (tool.Name == "Stereo")
				_t.Location.CustomValues["enough_for_medium_distraction"] = true;
			else if (tool.Name == "Can of gasoline")
				_t.Location.CustomValues["enough_for_large_distraction"] = true;
		}

		ItemCollection furniture = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Furniture);
		// For example, gasoline with 9 furniture pieces leaves the large flag false, while 10 or
		// more pieces keep whatever value the flag already had.
		if (furniture.Count < 10)
			_t.Location.CustomValues["enough_for_large_distraction"] = false;
	}

	private static void PlayDistractionSound(Task _t, string sound_effect_name)
	{
		VolumeLevels volume = VolumeLevels.Medium;
		// Volume is Medium only when the task's location is the currently selected one; otherwise
		// it is Low.
		if (_t.Location != GameState.Locations.SelectedLocation)
			volume = VolumeLevels.Low;
		
		AudioManager.Play(sound_effect_name, volume);
	}

	#endregion

}
