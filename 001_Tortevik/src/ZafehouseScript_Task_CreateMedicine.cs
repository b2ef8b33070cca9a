/*
 * Runs a Survive-mode task in which survivors produce painkillers or antibiotics at a medicine
 * factory location. Conditions binds the shared static tracker and checks FactoryManager for the
 * selected location. The med_type choice comes through the dynamic variable populator and handler.
 * Each simulation tick rolls once per survivor for a share of the factory's daily limit, creates
 * the successful total with createMedicine, writes a diary line and adds the count to the tracker,
 * which Conditions must have bound first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using ItemCollection = Tortevik.ItemManager.ItemCollection;
using Item = Tortevik.ItemManager.Item;
using Location = Tortevik.LocationManager.Location;
using Survivor = Tortevik.SurvivorManager.Survivor;
using SurvivorCollection = Tortevik.SurvivorManager.SurvivorCollection;
using Loudness = Tortevik.MapManager.Loudness;
using DiaryManager = Tortevik.DiaryManager;
using DebugManager = Tortevik.DebugManager;
using GameState = Tortevik.GameState;

internal class ZafehouseScript_Task_CreateMedicine
{
    static TaskTracker tracker;
    
    static string tracker_key_items_found = "Medicine produced";
    
    static string[] initial_tracker_variables = new string[] { tracker_key_items_found };

    /// <summary>
    /// Maps strategy keys to item database names; createMedicine indexes it, so a strategy other
    /// than these keys or "medicine" throws KeyNotFoundException.
    /// </summary>
    static Dictionary<string, string> strategyTypeDict = new Dictionary<string, string>
    {
        {"painkillers", "Packet of painkillers"},
        {"antibiotics", "Dose of antibiotics"}
    };

	/// <summary>
	/// Extra parameters use Dictionary.Add, so the dictionary passed in must not already hold these
	/// keys.
	/// </summary>
	public static void Task_CreateMedicine_Initialise(ref int tickInterval, ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref System.Collections.Generic.Dictionary<string, object> extraParameters)
	{
		tickInterval = 60;
		
		personalityRequirements = new Tortevik.SurvivorManager.SurvivorPersonality(Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low);
		
		statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, 4, 4, -1);
		
		isIdleTask = false;

        extraParameters.Add("ExertionLevel", Tortevik.SurvivorManager.Survivor.ExertionLevels.Moderate);
		extraParameters.Add("ConditionsText", "Requires a location capable of producing medicine. ");
		extraParameters.Add("Gerund", "Creating medicine");
		extraParameters.Add("AlwaysCheckConditions", true);
		extraParameters.Add("ValidGameModes", new List<Tortevik.GameManager.GameModes> { Tortevik.GameManager.GameModes.Survive } );
	}

    public static bool Task_CreateMedicine_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t);
        foreach (string s in initial_tracker_variables) tracker.IncrementTaskVariable(s, 0);
        
        // All three checks concern GameState's selected location, not _t.Location: the factory
        // manager must be initialised, must list that location as a medicine producer and must
        // report it as discovered.
        if (FactoryManager.isInitialised() && FactoryManager.getFactoryLocationsOfResource(FactoryManager.ResourceTypes.MEDICINE).Contains(GameState.Locations.SelectedLocation) && FactoryManager.isDiscovered(GameState.Locations.SelectedLocation))
        {
            return true;
        }
        return false;
    }
    
    public static string Task_CreateMedicine_Status(ref Tortevik.TaskManager.Task _t) 
	{ 
		return "Create %med_type%.";
    }
	
    public static void Task_CreateMedicine_DynamicVariable_Custom(ref string tag, ref Tortevik.TaskManager.Task.DynamicOption handler, ref Tortevik.TaskManager.Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
        tag = "med_type";
        defaultValue = "medicine";
        defaultObject = "medicine";
        populator = DynamicVariablePopulator;
        handler = DynamicVariableHandler;
    }

    /// <summary>
    /// Option values are what the task stores as its med_type object; the "any" entry stores
    /// "medicine", which createMedicine turns into a random type.
    /// </summary>
    public static void DynamicVariablePopulator(ref Tortevik.TaskManager.Task _t, 
        ref System.Collections.Generic.Dictionary<string, object> options)
    {
        options.Add("any", "medicine");
        options.Add("painkillers", "painkillers");
        options.Add("antibiotics", "antibiotics");
    }
    /// <summary>
    /// Every branch assigns the string it compared against, so newValue is the data string itself
    /// for any input.
    /// </summary>
    public static void DynamicVariableHandler(ref Tortevik.TaskManager.Task _t, ref object data, ref string newValue)
    {
        string str = (string)data;
        
        if (str == "painkillers") str = "painkillers";
        else if (str == "antibiotics") str = "antibiotics";
        else if (str == "medicine") str = "medicine";
  
        newValue = str;
    }
	
    public static void Task_CreateMedicine_OnTurnTick(ref Tortevik.TaskManager.Task _t) 
	{ 
        EntryBuilder eb = new EntryBuilder(_t.Location);
        eb.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        eb.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
    }
	
	public static bool Task_CreateMedicine_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
	{
		RescueItemHelpers.TryDiscoverItemAtLocation(_t.Location, _t.AssignedSurvivors);
		
        float defBonus = 100f;
        int produced = 0;
        int wasted = 0;
        string strategy = _t.GetDynamicVariableObject<string>("med_type");
        // Divides the daily limit by 60f / TickInterval * 24. With the interval of 60 set in
        // Initialise that divisor is 24, so a limit of 50 gives Ceiling(50 / 24) = 3.
        int target = (int)Math.Ceiling(FactoryManager.getDailyLimit(FactoryManager.ResourceTypes.MEDICINE) / (60f / _t.TickInterval * 24));

		foreach (Survivor s in _t.AssignedSurvivors.ToList())
		{
			_t.Location.MakeNoise(Loudness.Low);
			
            TaskCalculator infill = new TaskCalculator(_t, defBonus, 95, 1f);
            infill.AddSurvivorEffectivenessBonus(s);
            infill.AddCorpseToRoomRatioModifier(3);
            infill.AddRelationshipPenalty(0.5f);
            // Each survivor's batch scales target by the calculator's final bonuses over 100,
            // rounded down and raised to at least 1: bonuses of 150 with target 3 give Floor(4.5)
            // = 4, and bonuses of 20 give 0, raised to 1.
            int newFuelRun = (int)Math.Floor((infill.GetFinalBonuses() / 100f) * target);
            if (newFuelRun < 1) newFuelRun = 1;
            // A failed roll counts the batch as wasted; wasted units produce no items and only
            // decide which experience is applied.
            if (infill.Roll()) { DebugManager.Log.Write("Success! " + newFuelRun.ToString(), false);  produced += newFuelRun; } else { wasted += newFuelRun; }
            
            DebugHelper dh = new DebugHelper("MED OUTPUT", 30);
            dh.Add(infill.GetChallengeResultSummary());
            dh.OutputToDebugger();
		}

        // 60 / TickInterval is integer division; with the interval of 60 the ratio is 1f / 1 = 1.
        float dayRatio = 1f / (60 / _t.TickInterval);
        // Equal produced and wasted counts, including both zero, apply no experience.
        if (produced > wasted) { _t.AssignedSurvivors.ApplyPositiveExperience(dayRatio, _t); }
        else if (wasted > produced) { _t.AssignedSurvivors.ApplyNegativeExperience(dayRatio, _t); }
        
        if (produced > 0)
        {
            ItemCollection output = createMedicine(produced, 
                strategy, _t.Location);
            string post = null;
            // Survivors are sorted by motivation. Groups of two or fewer are named, and
            // GetRange(0, Count) copies all of them; larger groups are reported as "We".
            SurvivorCollection suggestedSurvivors = _t.AssignedSurvivors.SortBy(SurvivorCollection.SortMethods.Motivation, _t, SurvivorCollection.SortOrders.Descending);
            
            if (suggestedSurvivors.Count <= 2)
            {
                SurvivorCollection sc = new SurvivorCollection();
                sc.AddRange(suggestedSurvivors.ToList().GetRange(0, suggestedSurvivors.Count));
                post += sc.ToString() + " created " + output.ToGroupedString().ToLower() + ". ";
            }
            else
            {
                post += "We created " + output.ToGroupedString().ToLower() + ". ";
            }
            
            DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(post, _t.Location, Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
        }

        // Runs every tick and adds zero when nothing was produced.
        tracker.IncrementTaskVariable(tracker_key_items_found, produced);
       
		
        return false; 
    }
	
	public static void Task_CreateMedicine_OnFirstRun(ref Tortevik.TaskManager.Task _t) 
	{ 
        
    }

    /// <summary>
    /// Clones the chosen medicine medCount times, adding each clone to the location and to the
    /// returned collection; zero returns an empty collection early, and a negative count creates no
    /// items. For "medicine", one random type is picked for the whole batch. First throws
    /// InvalidOperationException if the database has no item with that name.
    /// </summary>
    public static ItemCollection createMedicine(int medCount, string strategy, Location loc)
    {
        ItemCollection result = new ItemCollection();
        if (medCount == 0) return result;

        if (strategy == "medicine") strategy = strategyTypeDict.Keys.ToList().Random<string>();
        string medType = strategyTypeDict[strategy];
        Item i = Tortevik.ItemManager.ItemDatabase.Where(item => item.Name.Equals(medType)).First();
        for (int n = 0; n < medCount; ++n) { 
            Item j = i.Clone(true); 
            loc.AddItem(j); result.Add(j); }
        return result;
    }
}
