/*
 * Runs a barricading task for one location. Assigned survivors are spread over the location's
 * unbarricaded entrances and apply barricade items lying in plain view; when there are none, they
 * break furniture down into new barricades. The game calls Initialise for settings, Conditions to
 * decide whether the task is offered, OnFirstRun once, OnSimulationTick every tickInterval in-game
 * hours and OnTurnTick once per turn. The two tick methods share state only through the location's
 * CustomValues dictionary under fixed keys. Simulation ticks store reports, entrance assignments
 * and dropped survivor names there, and the turn tick writes them into one diary entry and then
 * clears them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Tortevik;
using Task = Tortevik.TaskManager.Task;
using Item = Tortevik.ItemManager.Item;
using Gender = Tortevik.SurvivorManager.Gender;

// Do not remove!
public class ZafehouseScript_Task_BarricadeEntrances
{
    /// <summary>
    /// Location CustomValues key under which AssignEntranceToSurvivor stores the scored entrance
    /// collection the first time it runs.
    /// </summary>
    private static string barricadeKey = "entrances_to_barricade";
    /// <summary>
    /// Key for the one entrance that all survivors share under the "slow" strategy; OnTurnTick
    /// removes it every turn so a fresh shared entrance is chosen.
    /// </summary>
    private static string groupEntranceKey = "entrances_worked_on";
    /// <summary>
    /// Counter that rises by one for each barricade successfully applied in OnSimulationTick.
    /// </summary>
    private static string tracker_key_barricades = "Barricades applied";
    /// <summary>
    /// Counter that rises by one for each piece of furniture successfully demolished into
    /// barricades.
    /// </summary>
    private static string tracker_key_furniture = "Furniture destroyed";
    /// <summary>
    /// Lists both counters so Conditions can touch each of them with a zero increment.
    /// </summary>
    private static string[] initial_tracker_variables = new string[] { tracker_key_barricades, tracker_key_furniture };
    /// <summary>
    /// Assigned from Trackers whenever Conditions runs; OnSimulationTick declares a local with the
    /// same name, so its increments go through that local instead.
    /// </summary>
    private static TaskTracker tracker;

    /// <summary>
    /// Passes task settings back through ref parameters that the game reads after the call; only
    /// the values assigned here differ from their defaults.
    /// </summary>
    public static void Task_BarricadeEntrances_Initialise(ref int tickInterval, ref SurvivorManager.SurvivorPersonality personalityRequirements, ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, Object> extraParameters)
    {    
        /* Here's a bunch of things you can specify:
        * --
        * TICK INTERVAL REQUIREMENT
        * tickInterval: number, in hours. After this many in-game hours have elapsed, the On_SimulationTick script will be run so 
        *   you can simulate the passage of time, e.g. reducing amount of resources at a location.
        * -- 
        * PERSONALITY REQUIREMENTS
        * (overides apply; i.e. Investigative overrides Social, Social overrides Thinking, Thinking overrides Practical, Practical overrides None)
        * personalityRequirements: default is new SurvivorManager.SurvivorPersonality(SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored,
                      SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored, SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored,
                      SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored, SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored,
                      SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored);
        *  Example: personalityRequirements = new SurvivorManager.SurvivorPersonality(
        *   SurvivorManager.SurvivorPersonality.RIASECPriority.Primary, SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored, 
        *   SurvivorManager.SurvivorPersonality.RIASECPriority.Practical // Equal to Secondary
        *   SurvivorManager.SurvivorPersonality.RIASECPriority.Tertiary, SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored, 
        *   SurvivorManager.SurvivorPersonality.RIASECPriority.Ignored);
        * --
        * SKILL REQUIREMENTS
        * statisticsRequirements: default is new SurvivorManager.Survivor.SurvivorStatistics(-1,-1,-1,-1,null);
        * Example: statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(50,50,30,10, new SurvivorManager.Survivor() { Age = 35 });
        * --
        * ISIDLETASK
        * isIdleTask: false by default. Set this to true if a survivor should carry this out if they're ordered to idle.
        * -- 
        * EXTRA PARAMETERS
        * extraParameters: a dictionary of key/value pairs that are passed to the Conditions, OnTurnTick, OnSimulationTick and DynamicOption methods.
        */
        
        /*
         * tickInterval: represents the amount of time that passes between each tick (an OnSimulationTick call).
         * it's represented in in-game hours. If this task is run and you set the time to be skipped to less
         * than the tickInterval, once the time is finished being skipped the OnSimulationTick method will be called.
        */
        tickInterval = 5;
        
        /*
         * personalityRequirements specifies the different personality requirements needed to carry out this
         * task. Personalities are identified as primary, secondary, tertiary, ignored. See http://en.wikipedia.org/wiki/Holland_Codes
         * for a summary. A survivor gets a separate score for each of the various categories and a task
         * can be set to value two personalities higher than others, or just one. To do this in a task script:
        */
        personalityRequirements = new SurvivorManager.SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.None);            
            
        /*
         * statisticsRequirements specify the SURVIVOR stat requirements needed to carry out this task.
         * The default value is a new SurvivorManager.Survivor.SurvivorStatistics(-1, -1, -1, -1); this will not result
         * in any change.
         * 
         * IntelligenceLevel refers to how creative, resourceful and realistic a survivor is.
         * WeaponSkillLevel refers to how experiences a survivor is with weapons.
         * PhysicalFitnessLevel refers to a mixture of a survivor's strength and health.
         * AttractivenessLevel refers to how good looking a survivor is.
         * There's an extra parameter in SurvivorStatistics: if you don't enter a number between
         * 0 and 100 these criteria will simply be ignored. Survivor, only change this value
         * if the other may have changed (e.g. if a survivor gained experience levels) otherwise
         * leave it as null; otherwise it'll overwrite any stats specified - it gets given priority. You can also completely
         * ignore the value of a survivor's stats by setting their level to -1. An example would be:
        
            statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(50, 50, 30, 10, new SurvivorManager.Survivor() { Age = 35});
        * 
        * This means the survivor must have intelligence and weapon skill levels of both 50, physical fitness level >= 30 and Age = 35.
        * Remember you only need to change the values that must be met, e.g:
        *   statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(PhysicalFitnessLevel : 25);
        * 
        * All of the listed properties for a SurvivorStatistics class, and all sub-properties (such as AttractivenessLevel), will be set to -1 by default.
        */
        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(3, 2, 1, -1);

        // The task is not picked for survivors who are told to idle.
        isIdleTask = false;
        extraParameters.Add("Gerund", "Barricading entrances"); // Describes what's happening to impartial observers. The task name is "Scavenging" by default.        
        // Player-facing wording of what Conditions checks: barricade items, or furniture that
        // ItemManager accepts for demolition.
        extraParameters.Add("ConditionsText", "Requires barricades or enough furniture to be converted into barricades.");
        extraParameters.Add("ExertionLevel", SurvivorManager.Survivor.ExertionLevels.Large);
    }

    /// <summary>
    /// Returns true only when the location selected in GameState (not _t.Location) is Investigated,
    /// has at least one survivor, and holds either a barricade item or valid barricade furniture.
    /// It also refreshes the static tracker.
    /// </summary>
    public static bool Task_BarricadeEntrances_Conditions(ref Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t);

        // Adding zero leaves each counter's value unchanged while touching its key before any real
        // increment.
        foreach (string key in initial_tracker_variables)
        {
            tracker.IncrementTaskVariable(key, 0);
        }

        tracker.IncrementTaskVariable(tracker_key_barricades, 0);

        if (GameState.Locations.SelectedLocation.DiscoveryState == LocationManager.DiscoveryStates.Investigated && GameState.Locations.SelectedLocation.Survivors.Count > 0)
        {
            if (GameState.Locations.SelectedLocation.GetAllItems().GetItemsOfType(Item.GameItemTypes.Barricade).Count > 0 || ItemManager.GetValidBarricadeFurnitureFromLocation(GameState.Locations.SelectedLocation).Count > 0)
                return true;
        }
        
        return false;
    }

    /// <summary>
    /// The placeholder uses the same tag that DynamicVariable_Custom registers for the player's
    /// speed choice.
    /// </summary>
    public static String Task_BarricadeEntrances_Status(ref Task _t)
    {           
        return "Barricade entrances %barricade_strategy%.";
    }

    /// <summary>
    /// Registers the task's one player-chosen option: its tag, the default phrase and default
    /// stored object "fast", and the two methods that list the choices and turn a chosen object
    /// back into text. OnSimulationTick reads the stored object through GetDynamicVariableObject
    /// with this same tag.
    /// </summary>
    public static void Task_BarricadeEntrances_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref Object defaultObject)
    {
        tag = "barricade_strategy";
        defaultValue = "quickly and loudly";
        defaultObject = "fast";
        populator = new Task.DynamicOptionPopulator(DynamicVariablePopulator);
        handler = new Task.DynamicOption(DynamicVariableHandler);
    }

    /// <summary>
    /// Maps each phrase shown to the player onto the short object, "slow" or "fast", that
    /// OnSimulationTick and AssignEntranceToSurvivor compare against.
    /// </summary>
    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, Object> options)
    {
        options.Add("slowly and quietly", "slow"); 
        options.Add("quickly and loudly", "fast");
    }

    /// <summary>
    /// Turns the stored object back into its phrase. Any value other than "slow", "fast" included,
    /// gives "quickly and loudly", and the cast expects data to be a string.
    /// </summary>
    public static void DynamicVariableHandler(ref Task _t, ref Object data, ref String newValue)
    {
        string dataStr = (string)data;
        
        if(dataStr == "slow")
        {
            dataStr = "slowly and quietly";
        }
        else
        {
            dataStr = "quickly and loudly";
        }

        newValue = dataStr;
    }

    /// <summary>
    /// Runs once per turn and turns what the simulation ticks stored in CustomValues into one
    /// low-priority diary entry. Afterwards it resets the tick counter and empties the report
    /// containers so the next turn starts fresh.
    /// </summary>
    public static void Task_BarricadeEntrances_OnTurnTick(ref Task _t)
    {
        Tortevik.LocationManager.Location loc = _t.Location;

        // Collects sentences for this location and writes them as a single diary entry near the
        // end.
        EntryBuilder msg_builder = new EntryBuilder(loc);        

        // With the shared entrance removed, the first survivor to work under "slow" next turn
        // takes a new one from the current entrance list.
        if (loc.CustomValues.ContainsKey(groupEntranceKey))
            loc.CustomValues.Remove(groupEntranceKey);

        string dropped_survivors = null;

        // Names gathered by OnSimulationTick for survivors taken off the task; they are read once
        // and the key is removed, so each drop is reported only once.
        if (loc.CustomValues.ContainsKey("!dropped_survivors"))
        {
            dropped_survivors = "" + HelperFunctions.GetStringSeq(((List<string>)loc.CustomValues["!dropped_survivors"]), 0) + " stopped barricading because all entrances are fortified. ";
            loc.CustomValues.Remove("!dropped_survivors");
        }


        // All three reports are read up front. GetDemolitionReport also sets its stored value back
        // to null, so a demolition report is lost in any turn where barricade or entrance reports
        // take priority below.
        string barricadings = GetBarricadeString(_t);
        string blockedEntrancesDesc = GetBlockedEntrancesString(_t);
        string demolitionReport = GetDemolitionReport(_t);

        // Barricade and entrance reports form one passage: the survivor list's text plus "broke a
        // table into 2 wood barricades. ", then "They " (or a single survivor's pronoun) plus the
        // entrance text.
        if (barricadings != null || blockedEntrancesDesc != null)
        {
            string finalOutput = _t.AssignedSurvivors.ToString() + " ";

            // With nobody assigned, the passage starts with "We" instead of the survivor list's
            // text.
            if (_t.AssignedSurvivors.Count == 0)
            {
                finalOutput = "We ";
            }

            if (barricadings != null && blockedEntrancesDesc != null)
            {
                finalOutput += "broke " + barricadings;

                string pronoun = "They ";

                if (_t.AssignedSurvivors.Count == 1)
                    pronoun = _t.AssignedSurvivors[0].HeShe() + " ";

                finalOutput += pronoun + blockedEntrancesDesc;
            }
            else if (barricadings == null && blockedEntrancesDesc != null)
            {
                finalOutput += blockedEntrancesDesc;
            }
            else if (barricadings != null && blockedEntrancesDesc == null)
            {
                finalOutput += "broke " + barricadings;
            }

            // Any report resets the quiet-turn counter, so the no-progress message below needs two
            // report-free turns in a row.
            ResetStatusReportTimer(_t);

            msg_builder.AddString(finalOutput);
        }
        else if (demolitionReport != null)
        {
            ResetStatusReportTimer(_t);

            // More than two survivors are written as "We", one or two by the list's text, and zero
            // again as "We".
            if (_t.AssignedSurvivors.Count > 2)                
                msg_builder.AddString("We " + demolitionReport);
            else if (_t.AssignedSurvivors.Count > 0)    
                msg_builder.AddString(_t.AssignedSurvivors.ToString() + " " + demolitionReport);
            else if (_t.AssignedSurvivors.Count == 0)
                msg_builder.AddString("We " + demolitionReport);
        }


        // Counts turns with no report at all. The timer goes from 0 to 1 on the first quiet turn
        // and to 2 on the second, which writes the message and returns it to 0, so the message
        // appears at most every second quiet turn.
        if (barricadings == null && blockedEntrancesDesc == null && demolitionReport == null)
        {
            // The cast and increment below need the key to exist, so it is created at 0 on the
            // first quiet turn.
            if (!loc.CustomValues.ContainsKey("!barricade_status_report_timer"))
                ResetStatusReportTimer(_t);

            loc.CustomValues["!barricade_status_report_timer"] = ((int)loc.CustomValues["!barricade_status_report_timer"]) + 1;

            if (((int)loc.CustomValues["!barricade_status_report_timer"]) == 2)
            {
                ResetStatusReportTimer(_t);

                if (_t.AssignedSurvivors.Count > 2)
                    msg_builder.AddString("We haven't made any progress on barricading for a few hours. ");
                else if (_t.AssignedSurvivors.Count > 0)
                {
                    string verb = "hasn't";

                    // The verb agrees with the survivor list: "hasn't" for one survivor, "haven't"
                    // for two; three or more are covered by the "We" sentence.
                    if (_t.AssignedSurvivors.Count == 2)
                        verb = "haven't";

                    msg_builder.AddString(_t.AssignedSurvivors.ToString() + " " + verb + " made any progress on barricading for a few hours. ");
                }
                else if (_t.AssignedSurvivors.Count == 0)
                    msg_builder.AddString("It's been a few hours since any progress was made on the barricading job. ");
            }
        }


        // Dropped-survivor and relationship notes are added after the progress text, and then the
        // whole entry is written once.
        msg_builder.AddString(dropped_survivors);
        msg_builder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));

        msg_builder.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);

        if (_t.AssignedSurvivors.Count == 0)
        {
            ResetStatusReportTimer(_t);
        }

        (_t.Location.CustomValues)["last_tick"] = 1;
        // The tick counter was set back to 1 just above. The reset flag replaces all four report
        // containers with empty ones now that their contents are in the diary.
        InitialiseReportingGlobals(_t, true);
    }    


    /// <summary>
    /// Runs every tickInterval hours. On ticks where the counter divides evenly by the strategy's
    /// tolerance, each assigned survivor in turn gets an entrance and either applies the
    /// closest-fitting obvious barricade item or, if none is in view, demolishes furniture into
    /// barricades. Results are stored as CustomValues reports for OnTurnTick, and every path
    /// returns false.
    /// </summary>
    public static bool Task_BarricadeEntrances_OnSimulationTick(ref Task _t)
    {
        TaskTracker tracker = Trackers.GetTaskTracker(_t);

        /*
        * This is the other important method in a task script. OnSimulationTick will be called after each
        * tick interval (, set above, passes. You can use the prescribed methods to see how many hours the task ran for or factor in survivor stats.
        * The purpose of this method is to return true if you want something to happen, or return false if you'd like everything
        * to continue as if nothing happened. This method will be called with every tick interval, so if you're waiting on a survivor to 
        * do something detect this by using the [method] = true method case so this is run only once.
        */

        var loc = _t.Location;

        // "slow" lowers the loudness used for tool choice and demolition from Medium to VeryLow;
        // any other value keeps Medium.
        string barricade_strategy = _t.GetDynamicVariableObject<string>("barricade_strategy");   
        MapManager.Loudness defaultLoudness = MapManager.Loudness.Medium;

        if (barricade_strategy == "slow")
            defaultLoudness = MapManager.Loudness.VeryLow;
        
        // The counter starts at 1 here, and OnTurnTick sets it back to 1 each turn.
        if (!_t.Location.CustomValues.ContainsKey("last_tick"))
            _t.Location.CustomValues.Add("last_tick", 1);

        int turn_tolerance = 1;
        int current_tick = (int)_t.Location.CustomValues["last_tick"];

        // Work happens only when the counter divides evenly by the tolerance. With "fast"
        // (tolerance 1) that is every tick; with "slow" (tolerance 3) it is the third, sixth and
        // later ticks since the counter was last set to 1.
        if(barricade_strategy == "slow")
            turn_tolerance = 3;

        List<string> dropped_survivors = new List<string>();

        // Reuses the list stored by earlier ticks, so names dropped over a whole turn add up until
        // OnTurnTick reports them.
        if (_t.Location.CustomValues.ContainsKey("!dropped_survivors"))
        {
            dropped_survivors = (List<string>)_t.Location.CustomValues["!dropped_survivors"];
        }

        if (current_tick % turn_tolerance == 0)
        {
            // Iterates over a copy because survivors can be removed from AssignedSurvivors inside
            // the loop.
            foreach (SurvivorManager.Survivor s in _t.AssignedSurvivors.ToList())
            {
                // The list is rebuilt for each survivor so that an entrance the previous survivor
                // just finished gets its new score.
                var entrances_to_barricade = GetEntrancesToBarricade(loc);
                var currentEntrance = s.GetCustomTaskValue<Tortevik.LocationManager.Location.Entrance>(_t, "!current_entrance");
                var assignedEntrance = AssignEntranceToSurvivor(_t, s, barricade_strategy, entrances_to_barricade);

                // A survivor with no entrance left, or with one whose maximum strength is 0, is
                // taken off the task. The break then ends the loop, so survivors after this one do
                // no work on this tick.
                if (assignedEntrance == null || assignedEntrance.MaxBarricadeStrength == 0)
                {
                    dropped_survivors.Add(s.Name);                    
                    _t.AssignedSurvivors.Remove(s);                    
                    break;
                }
                else
                    currentEntrance = assignedEntrance;


                // Equips the tool with the best BarricadingBonus before the roll below adds the
                // survivor's tool bonus.
                s.AssignItemWithBestProperty(_t, Item.GameItemTypes.Tool, "BarricadingBonus", defaultLoudness);

                // Only barricade items at the location with Obvious visibility count; when there
                // are none, the else branch demolishes furniture instead.
                var barricadingTools = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Barricade).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

                if(barricadingTools.Count > 0)
                {
                    Item bestChoice = null;

                    // Clamping an over-full entrance keeps the remaining strength computed below
                    // from going negative.
                    if (currentEntrance.BarricadeStrength > currentEntrance.MaxBarricadeStrength)
                        currentEntrance.BarricadeStrength = currentEntrance.MaxBarricadeStrength;

                    // Picks the item whose StrengthBonus is closest to the strength still missing.
                    // With 40 missing, items giving 25 and 60 differ by 15 and 20, so the 25 item
                    // wins; on a tie the earlier item stays, because only a strictly smaller
                    // difference replaces it.
                    if (currentEntrance.BarricadeStrength < currentEntrance.MaxBarricadeStrength)
                    {
                        int requiredStrengthRemaining = currentEntrance.MaxBarricadeStrength - currentEntrance.BarricadeStrength;

                        int difference = 0;

                        foreach (Item item in barricadingTools)
                        {
                            int delta = item.GetProperty<Item.BarricadeProperties>().StrengthBonus;

                            int diff = Math.Abs(requiredStrengthRemaining - delta);

                            if (bestChoice == null || diff < difference)
                            {
                                bestChoice = item;
                                difference = diff;
                            }
                        }
                    }
                    else if (currentEntrance.BarricadeQuality != Tortevik.LocationManager.Location.Entrance.EntryBarricadeQualities.Fortified)
                    {
                        // Once strength is full but quality is not yet Fortified, the same
                        // closest-fit rule compares QualityBonus against the upgrade points still
                        // needed.
                        int requiredQualityRemaining = currentEntrance.BarricadeQualityUpgradeRequirement - currentEntrance.BarricadeQualityUpgradeLevel;

                        int difference = 0;

                        foreach (Item item in barricadingTools)
                        {
                            int delta = item.GetProperty<Item.BarricadeProperties>().QualityBonus;

                            int diff = Math.Abs(requiredQualityRemaining - delta);

                            if (bestChoice == null || diff < difference)
                            {
                                bestChoice = item;
                                difference = diff;
                            }
                        }
                    }

                    // The snapshot is taken before the barricade is applied, so the check after it
                    // can tell whether this application filled the entrance.
                    bool wasFullyBarricaded = false;

                    if (currentEntrance.BarricadeStrength == currentEntrance.MaxBarricadeStrength)
                        wasFullyBarricaded = true;

                    // The modifiers added next are set on this calculator before
                    // RollAndAdjustRelationshipsOnSurvivor is called for this survivor.
                    TaskCalculator tc = new TaskCalculator(_t, 90, 95);

                    tc.AddSurvivorEffectivenessBonus(s, 0);
                    tc.AddSurvivorToolBonus(s, "BarricadingBonus");
                    tc.AddCorpseToRoomRatioModifier(2.5f);
                    tc.AddRelationshipPenalty(0.5f);

                    // Only a successful roll scales the chosen item by the survivor's bonuses,
                    // applies it and counts it; barricading noise follows either way.
                    if (tc.RollAndAdjustRelationshipsOnSurvivor(s))                        
                    {
                        AdjustBarricadeBonuses(_t, s, ref bestChoice);

                        currentEntrance.ApplyBarricade(bestChoice);

                        tracker.IncrementTaskVariable(tracker_key_barricades, 1);
                    }

                    MakeBarricadingNoise(_t, "BarricadingBonus");

                    // barricadeWasMaximised is true only when strength went from below maximum to
                    // maximum in this step.
                    bool barricadeWasMaximised = false;

                    if (!wasFullyBarricaded && currentEntrance.BarricadeStrength == currentEntrance.MaxBarricadeStrength)
                        barricadeWasMaximised = true;

                    // AddBlockedEntrance keeps each entrance once, and OnTurnTick lists them in
                    // its report.
                    if (currentEntrance.IsFullyBarricaded || barricadeWasMaximised)
                        AddBlockedEntrance(_t, currentEntrance);
                }
                else
                {
                    var validFurnitures = ItemManager.GetValidBarricadeFurnitureFromLocation(loc);

                    // With nothing left to demolish, every survivor is removed and the method
                    // returns at once. No incidental noise is made and the tick counter does not
                    // rise on this tick.
                    if (validFurnitures.Count == 0)
                    {
                        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry("There's nothing left to break down into barricades, so " + _t.AssignedSurvivors.ToString() + " stopped building fortifications.", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low));
                        _t.AssignedSurvivors.Clear();
                        return false;
                    }

                    Item furniture = new Item(); ;

                    // A null result means the demolition attempt failed, which is reported in the
                    // else branch below.
                    furniture = ItemManager.AttemptDemolitionOfFurnitureItemsForTask(_t, defaultLoudness);

                    if (furniture != null)
                    {
                        MakeBarricadingNoise(_t, "DemolitionBonus");

                        // Every produced item is added to the location, but only barricade items
                        // are counted per material.
                        ItemManager.ItemCollection demolitionProduce = ItemManager.FurnitureToBarricadesAndScrapForTask(furniture, _t);

                        GameManager.Collections.ScoreCollection<Item.FurnitureProperties.FurnitureMaterials> summaryReport = new GameManager.Collections.ScoreCollection<Item.FurnitureProperties.FurnitureMaterials>();

                        // All five materials start at zero, so after sorting there are always
                        // entries at index 0 and 1 to read below.
                        summaryReport.Add(Item.FurnitureProperties.FurnitureMaterials.Fabric, 0);
                        summaryReport.Add(Item.FurnitureProperties.FurnitureMaterials.Glass, 0);
                        summaryReport.Add(Item.FurnitureProperties.FurnitureMaterials.Metal, 0);
                        summaryReport.Add(Item.FurnitureProperties.FurnitureMaterials.Plastic, 0);
                        summaryReport.Add(Item.FurnitureProperties.FurnitureMaterials.Wood, 0);                        

                        foreach (Item barricadePiece in demolitionProduce)
                        {
                            loc.AddItem(barricadePiece);

                            if (barricadePiece.PrimaryItemType == Item.GameItemTypes.Barricade)
                                summaryReport[barricadePiece.GetProperty<Item.BarricadeProperties>().Material] += 1;
                        }

                        // Descending order puts the two most-produced materials at index 0 and 1.
                        summaryReport.Sort(GameManager.Collections.SortModes.Descending);

                        String materialsStr = "";
                        String materialsStr2 = "";

                        float firstAmt = summaryReport.GetScoreAtIndex(0);
                        float secondAmt = summaryReport.GetScoreAtIndex(1);


                        materialsStr = ((Item.FurnitureProperties.FurnitureMaterials)summaryReport[0]).ToString().ToLower();

                        // The second material is named only if at least one barricade of it was
                        // made.
                        if (summaryReport.GetScoreAtIndex(1) > 0)
                        {
                            materialsStr2 = ((Item.FurnitureProperties.FurnitureMaterials)summaryReport[1]).ToString().ToLower();
                        }

                        // Fabric and glass are dropped as the second material. When one of them
                        // leads and wood or metal comes second, the second takes its place: glass
                        // 3 and wood 2 gives "2 wood", while wood 3 and glass 1 gives "3 wood".
                        if (materialsStr2 == "fabric" || materialsStr2 == "glass")
                        {
                            materialsStr2 = "";
                        }
                        else if (materialsStr == "fabric" || materialsStr == "glass")
                        {
                            if (materialsStr2 == "wood" || materialsStr2 == "metal")
                            {
                                materialsStr = materialsStr2;
                                firstAmt = secondAmt;
                                materialsStr2 = "";
                                secondAmt = 0;
                            }
                        }
                        
                        string materialReport = firstAmt + " " + materialsStr;

                        if (materialsStr2.Length > 0)
                        {
                            materialReport += " and " + secondAmt + " " + materialsStr2;
                        }

                        // Counts only the materials kept in the text, so the glass 3, wood 2 case
                        // reports 2 barricades even though 5 were added to the location.
                        int barricadesGenerated = (int)Math.Floor(firstAmt + secondAmt);

                        materialReport += " " + HelperFunctions.NounToPlural(barricadesGenerated, "barricade", "barricades");

                        // Yields text such as "a table into 3 wood and 2 metal barricades", which
                        // OnTurnTick places after "broke ".
                        string reportStr = "a " + furniture.Name.ToLower() + " into " + materialReport;

                        // Besides the text, AddBarricadeReport records the furniture and every
                        // material unit from summaryReport, fabric and glass included.
                        AddBarricadeReport(_t, reportStr, furniture, summaryReport);
                        tracker.IncrementTaskVariable(tracker_key_furniture, 1);
                    }
                    else
                    {
                        // AddDemolitionReport keeps only the first failure per turn; the
                        // demolition noise is still made.
                        AddDemolitionReport(_t, "tried unsuccessfully to break furniture down into barricades. ");
                        MakeBarricadingNoise(_t, "DemolitionBonus");
                    }
                }
            }

            // After all survivors have worked, there is a chance of extra random noise: 80 for
            // "fast" and 10 otherwise, set against a draw from Next(0, 100).
            if (barricade_strategy == "fast")
                MakeIncidentalNoise(_t, 80);
            else
                MakeIncidentalNoise(_t, 10);
        }

        // The counter rises on every tick that gets this far, including ticks where the tolerance
        // skipped the work.
        _t.Location.CustomValues["last_tick"] = current_tick + 1;

        // The list is written back only when it holds names; a list loaded from CustomValues is
        // the same object and has already been updated.
        if(dropped_survivors.Count > 0)
            _t.Location.CustomValues["!dropped_survivors"] = dropped_survivors;        

        // Always return false unless you want to display an alert that something's happened (e.g. something was discovered, a barricade
        // broke down etc..)
        return false;
    }

    /// <summary>
    /// Creates the three barricade report containers before any tick adds to them, keeping any that
    /// already exist.
    /// </summary>
    public static void Task_BarricadeEntrances_OnFirstRun(ref Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!report_barricades"))
        {
            _t.Location.CustomValues.Add("!report_barricades",        new List<string>() );
        }

        if (!_t.Location.CustomValues.ContainsKey("!report_barricades_furniture"))
        {
            _t.Location.CustomValues.Add("!report_barricades_furniture", new ItemManager.ItemCollection());
        }

        if (!_t.Location.CustomValues.ContainsKey("!report_barricades_materials"))
        {
            _t.Location.CustomValues.Add("!report_barricades_materials",  new List<Item.FurnitureProperties.FurnitureMaterials>());
        }
    }

    /// <summary>
    /// Returns the entrance a survivor should work on and stores it as the survivor's
    /// "!current_entrance" task value, or returns null when the list is empty. The debug-log lines
    /// only record what was found at each step.
    /// </summary>
    private static LocationManager.Location.Entrance AssignEntranceToSurvivor(Task _t, SurvivorManager.Survivor s, string barricade_strategy, GameManager.Collections.ScoreCollection<LocationManager.Location.Entrance> entrances_to_barricade)
    {
        LocationManager.Location loc = _t.Location;
        DebugManager.Log.WriteRaw("---");

        if (loc == null)
        {
            DebugManager.Log.WriteRaw("AssignEntranceToSurvivor: Task location was null.");
        }

        if (s == null)
        {
            DebugManager.Log.WriteRaw("AssignEntranceToSurvivor: Survivor was null.");
        }

        if (!s.CustomValues.ContainsKey("!current_entrance"))
        {
            s.CustomValues.Add("!current_entrance", null);
        }
        
        // Stored only when missing, so later calls leave the first collection in place.
        if (!loc.CustomValues.ContainsKey(barricadeKey))
        {
            loc.CustomValues.Add(barricadeKey, entrances_to_barricade);
        }
        
        // The key is added with a null value so the slow branch below can read it.
        if (!loc.CustomValues.ContainsKey(groupEntranceKey))
        {
            loc.CustomValues.Add(groupEntranceKey, null);
        }

        // An empty list leads the caller to drop the survivor from the task.
        if (entrances_to_barricade.Count == 0)
        {
            return null;
        }
        
        Tortevik.LocationManager.Location.Entrance e = s.GetCustomTaskValue<Tortevik.LocationManager.Location.Entrance>(_t, "!current_entrance");

        if (e == null)
        {            
            DebugManager.Log.WriteRaw("AssignEntranceToSurvivor: current_entrance was null.");
        }

        if (!loc.CustomValues.ContainsKey(groupEntranceKey))
        {
            DebugManager.Log.WriteRaw("AssignEntranceToSurvivor: groupEntranceKey '" + groupEntranceKey + "' doesn't exist.");
            
        }

        // decide who will get the new entrance to barricade, unassigned survivors won't barricade.
        if (barricade_strategy == "slow")
        {
            // Slow strategy: every survivor works on one shared entrance until it is fully
            // barricaded. When it is, or when none is set, the first entry in the list becomes the
            // new shared entrance.
            if ((Tortevik.LocationManager.Location.Entrance)loc.CustomValues[groupEntranceKey] != null && !((Tortevik.LocationManager.Location.Entrance)loc.CustomValues[groupEntranceKey]).IsFullyBarricaded)
            {
                s.SetCustomTaskValue(_t, "!current_entrance", loc.CustomValues[groupEntranceKey]);
            }
            else
            {
                 s.SetCustomTaskValue(_t, "!current_entrance", entrances_to_barricade[0]);
                 loc.CustomValues[groupEntranceKey] = entrances_to_barricade[0];                
            }
        }
        else if (barricade_strategy == "fast")
        {
            // Fast strategy spreads survivors out only when there are several of them and more
            // entrances than survivors; otherwise everyone takes the first entry. For example,
            // with two survivors and entrances A, B and C, the first survivor, who has no current
            // entrance, takes A, and the second finds A taken and takes B.
            if (_t.AssignedSurvivors.Count > 1 && entrances_to_barricade.Count > _t.AssignedSurvivors.Count)
            {
                var current = s.GetCustomTaskValue<Tortevik.LocationManager.Location.Entrance>(_t, "!current_entrance");

                // A survivor keeps its current entrance while it is still in the list and nobody
                // else holds it. If every entrance is taken, the stored value is left as it was.
                if (!entrances_to_barricade.Contains(current) || IsEntranceTakenByOther(_t, s, current))
                {
                    foreach (var entrance in entrances_to_barricade)
                    {
                        if (!IsEntranceTakenByOther(_t, s, entrance))
                        {
                            s.SetCustomTaskValue(_t, "!current_entrance", entrance);
                            break;
                        }
                    }
                }
            }
            else
            {
                s.SetCustomTaskValue(_t, "!current_entrance", entrances_to_barricade[0]);
            }
        }
        // Reads back the stored value, so a strategy other than "slow" or "fast" returns whatever
        // was stored before.
        e = s.GetCustomTaskValue<Tortevik.LocationManager.Location.Entrance>(_t, "!current_entrance");

        if (e == null)
        {
            DebugManager.Log.WriteRaw("AssignEntranceToSurvivor: current_entrance was null again.");
        }
        
        return e;
    }    

    /// <summary>
    /// True when any other assigned survivor holds this entrance as "!current_entrance"; the
    /// survivor passed in is skipped in the comparison.
    /// </summary>
    private static bool IsEntranceTakenByOther(Task _t, SurvivorManager.Survivor s, LocationManager.Location.Entrance entrance)
    {
        foreach (var survivor in _t.AssignedSurvivors)
        {
            if (s != survivor && entrance == survivor.GetCustomTaskValue<Tortevik.LocationManager.Location.Entrance>(_t, "!current_entrance"))
                return true;
        }

        return false;
    }

    /// <summary>
    /// Scores every entrance that is not IsFullyBarricaded, with higher meaning more urgent.
    /// Entrances at full strength still enter the list, but with a very low score.
    /// </summary>
    private static GameManager.Collections.ScoreCollection<LocationManager.Location.Entrance> GetEntrancesToBarricade(LocationManager.Location loc)
    {
        GameManager.Collections.ScoreCollection<LocationManager.Location.Entrance> entrances_to_barricade = new GameManager.Collections.ScoreCollection<LocationManager.Location.Entrance>();

        foreach (LocationManager.Location.Entrance entrance in loc.Entrances)
        {
            if (entrance.BarricadeStrength > entrance.MaxBarricadeStrength)
                entrance.BarricadeStrength = entrance.MaxBarricadeStrength;
            
            if (!entrance.IsFullyBarricaded)
            {
                int score = 0;        

                // A door below full strength always ranks above any window. The best window
                // reaches 10000 × 5 + 7 = 50007, while the lowest such door scores 100005 + 1 =
                // 100006.
                if(!entrance.IsWindow)
                {
                    // Doors are worth considerably more than windows.
                    score += 100000;
                }
                
                // An accessibility value not listed here adds nothing.
                switch (entrance.Accessibility)
                {
                    case LocationManager.Location.Entrance.EntryAccessibilities.VeryEasy:
                        score += 10000;
                        break;
                    case LocationManager.Location.Entrance.EntryAccessibilities.Easy:
                        score += 1000;
                        break;
                    case LocationManager.Location.Entrance.EntryAccessibilities.Moderate:
                        score += 100;
                        break;
                    case LocationManager.Location.Entrance.EntryAccessibilities.Hard:
                        score += 10;
                        break;
                    case LocationManager.Location.Entrance.EntryAccessibilities.VeryHard:
                        score += 5;
                        break;                        
                }

                // Strength as a fraction of the maximum; for example, 30 of 120 gives 0.25.
                float barricadeStrength = (float)entrance.BarricadeStrength / entrance.MaxBarricadeStrength;

                // Set scores for barricade strength. The fewer barricades on an entrance, the higher the score.
                // well fortified things are valued less than things that aren't fortified.

                if (barricadeStrength != 1)
                {
                    // Below a quarter the score is multiplied by 5, below half by 3, and otherwise
                    // it is unchanged; a full entrance is reset to 1, so only its quality term
                    // remains. For example, a VeryEasy door at 10% strength with quality None
                    // scores (100000 + 10000) × 5 + 7 = 550007.
                    if(barricadeStrength < .25f)
                        score *= 5;
                    else if(barricadeStrength < .50f)
                        score *= 3;
                    else if(barricadeStrength < .75f)
                        score *= 1;
                    else
                        score *= 1;
                }
                else
                {
                    score = 1;
                }

                // Factor in the quality of the barricades. The lower the quality, the higher the score.
                switch (entrance.BarricadeQuality)
                {        
                    // Lower quality adds more, from 7 for None down to 1 for Fortified.
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.None:
                        score += 7;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Weak:
                        score += 6;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Light:
                        score += 5;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Moderate:
                        score += 4;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Heavy:
                        score += 3;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Reinforced:
                        score += 2;
                        break;
                    case LocationManager.Location.Entrance.EntryBarricadeQualities.Fortified:
                        score += 1;
                        break;
                }

                // Entries are added in the order of loc.Entrances, and callers take index 0 as
                // their first choice.
                entrances_to_barricade.Add(entrance, score);
            }
        }

        return entrances_to_barricade;
    }

    /// <summary>
    /// Scales the chosen barricade item's bonuses by the survivor's effectiveness before it is
    /// applied. It throws if the survivor, task, item or the item's barricade properties is null.
    /// </summary>
    private static void AdjustBarricadeBonuses(Task _t, SurvivorManager.Survivor s, ref Item barricade_piece)
    {
        if (s == null)
            throw new Exception("Survivor null");

        if (_t == null)
            throw new Exception("Task null");
        
        if (barricade_piece == null)
            throw new Exception("Null barricade piece");

        int survivorPoints = s.GetTotalItemBonusesForProperty(Item.GameItemTypes.Tool, "BarricadingBonus");
        float effectiveness = _t.GetSurvivorEffectiveness();

        Item.BarricadeProperties barricadeProperties = barricade_piece.GetProperty<Item.BarricadeProperties>();

        if (barricadeProperties == null)
            throw new Exception("Null barricade properties");

        // Adds the tool bonus as a percentage, so effectiveness 0.8 with 25 bonus points becomes
        // 0.8 + 0.2 = 1.0.
        effectiveness += effectiveness * (survivorPoints / 100f);

        // At a school, effectiveness is multiplied by 1.5, so 1.0 becomes 1.5.
        if (_t.Location.LocationType == LocationManager.LocationTypes.School)
        {
            effectiveness = effectiveness * 1.5f;
        }

        // Strength never drops below 25 and quality never below 5; Math.Max returns a float, and
        // the cast truncates it. For example, StrengthBonus 40 at effectiveness 1.5 becomes 60,
        // and QualityBonus 3 at 1.0 stays 3 and is raised to 5.
        int strength = (int)Math.Max((barricadeProperties.StrengthBonus * effectiveness), 25);
        // The scaled values are written back onto the properties object taken from the item passed
        // in.
        barricadeProperties.StrengthBonus = strength;

        int quality = (int)Math.Max(barricadeProperties.QualityBonus * effectiveness, 5);
        barricadeProperties.QualityBonus = quality;
    }

    /// <summary>
    /// For each tool of each assigned survivor with a positive bonus of the named kind, this plays
    /// the matching sounds and makes noise at the location equal to the item's NoiseOnUse. Each
    /// call covers all assigned survivors, and OnSimulationTick calls it once for every survivor
    /// that works.
    /// </summary>
    private static void MakeBarricadingNoise(Task _t, string property_type)
    {
        var sounds = new Dictionary<string, string>();

        sounds.Add("angle grinder", "tool_1_grinder");
        sounds.Add("circular saw", "tool_2_circularsaw");
        sounds.Add("drill", "tool_4_drill");
        sounds.Add("fire axe", "tool_5_fireaxe");
        sounds.Add("hacksaw", "tool_6_hacksaw");
        sounds.Add("hammer", "tool_7_hammer");
        sounds.Add("hand axe", "tool_5_fireaxe");
        sounds.Add("sledgehammer", "tool_8_sledgehammer");
        sounds.Add("welder", "tool_9_welder");
        sounds.Add("demolition", "amb_6_demolition");

        foreach (SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            foreach (Item item in s.Items.GetItemsOfType(Item.GameItemTypes.Tool))
            {
                Item.ToolProperties tool = item.GetProperty<Item.ToolProperties>();

                if (tool != null)
                {
                    // An unrecognised property_type leaves the value at 0, so no sound or noise
                    // follows for that tool.
                    int value = 0;

                    if (property_type == "BarricadingBonus")
                        value = (int)tool.BarricadingBonus;
                    else if (property_type == "DemolitionBonus")
                        value = (int)tool.DemolitionBonus;
                    else if (property_type == "BuildingBonus")
                        value = (int)tool.BuildingBonus;

                    if (value > 0)
                    {
                        // Every key found in the lowercased item name plays its sound, so a
                        // "sledgehammer" matches both "hammer" and "sledgehammer" and plays two
                        // sounds.
                        foreach (var toolItem in sounds)
                        {
                            if(item.Name.ToLower().Contains(toolItem.Key))
                                AudioManager.Play(sounds[toolItem.Key], AudioManager.VolumeLevels.Medium, true);
                        }
                        
                        // Demolition adds one more sound for each qualifying tool.
                        if(property_type == "DemolitionBonus")
                            AudioManager.Play(sounds["demolition"], AudioManager.VolumeLevels.Medium, true);                        


                        _t.Location.MakeNoise(item.NoiseOnUse, true);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Makes a very low noise when frequency is greater than the random draw, so a higher frequency
    /// makes noise more often.
    /// </summary>
    private static void MakeIncidentalNoise(Task _t, int frequency)
    {
        if (frequency > GameManager.Random.Next(0, 100))
        {
            _t.Location.MakeNoise(MapManager.Loudness.VeryLow, true);
        }
    }

    /// <summary>
    /// Records an entrance for OnTurnTick's report, once per turn, even if it is reported several
    /// times.
    /// </summary>
    private static void AddBlockedEntrance(Task _t, LocationManager.Location.Entrance entrance)
    {
        if (!_t.Location.CustomValues.ContainsKey("!report_entrances"))
        {
            _t.Location.CustomValues.Add("!report_entrances", new List< LocationManager.Location.Entrance >());
        }

        var entrances = (List<LocationManager.Location.Entrance>)_t.Location.CustomValues["!report_entrances"];

        if (!entrances.Contains(entrance))
            entrances.Add(entrance);
    }
    
    /// <summary>
    /// Creates any missing report container. With reset set, it replaces all four with new empty
    /// ones; the demolition report is left alone here and is cleared by GetDemolitionReport
    /// instead.
    /// </summary>
    private static void InitialiseReportingGlobals(Task _t, bool reset = false)
    {
        if (!_t.Location.CustomValues.ContainsKey("!report_entrances"))
        {
            _t.Location.CustomValues.Add("!report_entrances", new List<LocationManager.Location.Entrance>());
        }

        if (!_t.Location.CustomValues.ContainsKey("!report_barricades_furniture"))
        {
            _t.Location.CustomValues.Add("!report_barricades_furniture", new ItemManager.ItemCollection());
        }

        if (!_t.Location.CustomValues.ContainsKey("!report_barricades"))
        {
            _t.Location.CustomValues.Add("!report_barricades", new List<string>());
        }

        if (!_t.Location.CustomValues.ContainsKey("!report_barricades_materials"))
        {
            _t.Location.CustomValues.Add("!report_barricades_materials", new List<Item.FurnitureProperties.FurnitureMaterials>());
        }

        if (reset)
        {
            _t.Location.CustomValues["!report_barricades_furniture"] = new ItemManager.ItemCollection();
            _t.Location.CustomValues["!report_barricades"] = new List<string>();
            _t.Location.CustomValues["!report_barricades_materials"] = new List<Item.FurnitureProperties.FurnitureMaterials>();
            _t.Location.CustomValues["!report_entrances"] = new List<LocationManager.Location.Entrance>();
        }

        return;
    }

    /// <summary>
    /// Stores one demolition result for the turn report: its text, the demolished furniture and one
    /// entry per barricade made.
    /// </summary>
    private static void AddBarricadeReport(Task _t, string report, Item furniture, GameManager.Collections.ScoreCollection<Item.FurnitureProperties.FurnitureMaterials> materials)
    {
        InitialiseReportingGlobals(_t);

        List<string> barricadings = (List<string>)_t.Location.CustomValues["!report_barricades"];

        // An identical report string is stored only once, but the furniture and materials are
        // added every time, so their counts can exceed the number of strings.
        if (!barricadings.Contains(report))
            barricadings.Add(report);

        _t.Location.CustomValues["!report_barricades"] = barricadings;

        ItemManager.ItemCollection furnitures = (ItemManager.ItemCollection)_t.Location.CustomValues["!report_barricades_furniture"];
        furnitures.Add(furniture);
        _t.Location.CustomValues["!report_barricades_furniture"] = furnitures;

        List<Item.FurnitureProperties.FurnitureMaterials> _materials = (List<Item.FurnitureProperties.FurnitureMaterials>)_t.Location.CustomValues["!report_barricades_materials"];

        // Turns the scores into one list entry per barricade. Wood 3 and metal 1 add four entries,
        // so the list's Count is the barricade total that GetBarricadeString reports.
        foreach (Item.FurnitureProperties.FurnitureMaterials material in materials)
            for (int i = 0; i < (int)materials[material]; i++)
                _materials.Add(material);

        _t.Location.CustomValues["!report_barricades_materials"] = _materials;
    }

    /// <summary>
    /// Keeps only the first report until GetDemolitionReport clears it.
    /// </summary>
    private static void AddDemolitionReport(Task _t, string report)
    {
        if (!_t.Location.CustomValues.ContainsKey("!report_demolition"))
        {
            _t.Location.CustomValues.Add("!report_demolition", null);
        }

        if ((string)_t.Location.CustomValues["!report_demolition"] == null)
        {
            _t.Location.CustomValues["!report_demolition"] = report;
        }
    }

    /// <summary>
    /// Read-and-clear: returns the stored report, or null if there is none, and sets it back to
    /// null.
    /// </summary>
    private static string GetDemolitionReport(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!report_demolition"))
        {
            return null;
        }

        string report = (string)_t.Location.CustomValues["!report_demolition"];

        _t.Location.CustomValues["!report_demolition"] = null;

        return report;
    }

    /// <summary>
    /// Builds the text about entrances reported this turn, or null when there are none; OnTurnTick
    /// puts the survivors or a pronoun in front of it.
    /// </summary>
    private static string GetBlockedEntrancesString(Task _t)
    {
        List<LocationManager.Location.Entrance> entrancedBlocked = new List<LocationManager.Location.Entrance>();

        if (_t.Location.CustomValues.ContainsKey("!report_entrances"))
        {
            entrancedBlocked = (List<LocationManager.Location.Entrance>)_t.Location.CustomValues["!report_entrances"];
        }

        if (entrancedBlocked.Count == 0)
            return null;

        var barricadingEntranceEntrances = new List<LocationManager.Location.Entrance>();
        var fullyBarricadedEntrances = new List<LocationManager.Location.Entrance>();
        var partiallyBarricadedEntrances = new List<LocationManager.Location.Entrance>();

        // Sorts each entrance into one of three groups. Full strength without IsFullyBarricaded
        // counts as "secured", IsFullyBarricaded as "heavily fortified", and anything else as
        // "partially blocked".
        foreach (LocationManager.Location.Entrance entrance in entrancedBlocked)
        {
            if (entrance.BarricadeStrength == entrance.MaxBarricadeStrength && !entrance.IsFullyBarricaded)
            {
                barricadingEntranceEntrances.Add(entrance);
            }
            else if (entrance.IsFullyBarricaded)
            {
                fullyBarricadedEntrances.Add(entrance);
            }
            else
            {
                partiallyBarricadedEntrances.Add(entrance);
            }
        }

        string final_string = null;

        // We only have one entrance to deal with

        if (entrancedBlocked.Count <= 1)
        {
            // With one entrance only one group has an item, giving text such as "heavily fortified
            // a door leading to the kitchen. ". final_string starts as null, and C# string
            // concatenation treats null as empty.
            if (fullyBarricadedEntrances.Count > 0)
            {
                final_string += "heavily fortified ";

                foreach (LocationManager.Location.Entrance e in fullyBarricadedEntrances)
                {
                    if (e == fullyBarricadedEntrances[fullyBarricadedEntrances.Count - 1] && fullyBarricadedEntrances.Count != 1)
                        final_string += "and a ";
                    else
                        final_string += "a ";

                    if (e.IsWindow)
                        final_string += "window ";
                    else
                        final_string += "door ";

                    final_string += "leading to the " + e.LeadsToRoom.Name.ToLower();

                    if (e != fullyBarricadedEntrances[fullyBarricadedEntrances.Count - 1])
                        final_string += ", ";
                    else
                        final_string += ". ";
                }
            }

            if (barricadingEntranceEntrances.Count > 0)
            {
                if (fullyBarricadedEntrances.Count > 0)
                {
                    final_string += Utility.ToWord(barricadingEntranceEntrances.Count);

                    if (barricadingEntranceEntrances.Count > 1)
                        final_string += " entrances have ";
                    else
                        final_string += " entrance has ";

                    final_string += " also been secured: ";
                }
                else
                {
                    final_string = "secured ";
                }

                // Each entry gets "a " (or "and a " when it is the last of several), then "window
                // " or "door ", then the lowercased name of the room it leads to.
                foreach (LocationManager.Location.Entrance e in barricadingEntranceEntrances)
                {
                    if (e == barricadingEntranceEntrances[barricadingEntranceEntrances.Count - 1] && barricadingEntranceEntrances.Count != 1)
                        final_string += "and a ";
                    else
                        final_string += "a ";

                    if (e.IsWindow)
                        final_string += "window ";
                    else
                        final_string += "door ";

                    final_string += "leading to the " + e.LeadsToRoom.Name.ToLower();

                    if (e != barricadingEntranceEntrances[barricadingEntranceEntrances.Count - 1])
                        final_string += ", ";
                    else
                        final_string += ". ";
                }
            }

            if (partiallyBarricadedEntrances.Count > 0)
            {
                if (fullyBarricadedEntrances.Count > 0 || barricadingEntranceEntrances.Count > 0)
                {
                    final_string += Utility.ToWord(partiallyBarricadedEntrances.Count);
                    final_string += " " + HelperFunctions.NounToPlural(partiallyBarricadedEntrances.Count, "entrance has", "entrances have");
                    final_string += " been partially blocked. ";
                }
                else
                {
                    final_string += "partially blocked ";
                }


                foreach (LocationManager.Location.Entrance e in partiallyBarricadedEntrances)
                {
                    if (e == partiallyBarricadedEntrances[partiallyBarricadedEntrances.Count - 1] && partiallyBarricadedEntrances.Count != 1)
                        final_string += "and a ";
                    else
                        final_string += "a ";

                    if (e.IsWindow)
                        final_string += "window ";
                    else
                        final_string += "door ";

                    final_string += "leading to the " + e.LeadsToRoom.Name.ToLower();

                    if (e != partiallyBarricadedEntrances[partiallyBarricadedEntrances.Count - 1])
                        final_string += ", ";
                    else
                        final_string += ". ";
                }
            }
        }
        else
        {
            // Several entrances are summed up with one count per group, and the sections are
            // joined by GetStringSeq.
            var sections = new List<string>();

            if (fullyBarricadedEntrances.Count > 0)
            {
                sections.Add("heavily fortifed " + HelperFunctions.NounToPluralWithCount(fullyBarricadedEntrances.Count, "entrance", "entrances").ToLower());
            }

            if (barricadingEntranceEntrances.Count > 0)
            {
                sections.Add("secured " + HelperFunctions.NounToPluralWithCount(barricadingEntranceEntrances.Count, "entrance", "entrances").ToLower());
            }

            if (partiallyBarricadedEntrances.Count > 0)
            {
                sections.Add("partially blocked " + HelperFunctions.NounToPluralWithCount(partiallyBarricadedEntrances.Count, "entrance", "entrances").ToLower());
            }

            final_string += sections.GetStringSeq() + ". ";
        }

        return final_string;
    }

    /// <summary>
    /// Builds the demolition text that OnTurnTick places after "broke ", or null when nothing was
    /// demolished this turn.
    /// </summary>
    private static string GetBarricadeString(Task _t)
    {
        InitialiseReportingGlobals(_t);

        List<string> reportBarricades = new List<string>();
        
        if (_t.Location.CustomValues.ContainsKey("!report_barricades"))
        {
           reportBarricades = ((List<string>)_t.Location.CustomValues["!report_barricades"]);
        }

        if (reportBarricades.Count == 0)
            return null;

        ItemManager.ItemCollection barricadedFurniture = (ItemManager.ItemCollection)_t.Location.CustomValues["!report_barricades_furniture"];
        List<Item.FurnitureProperties.FurnitureMaterials> barricades = (List<Item.FurnitureProperties.FurnitureMaterials>)_t.Location.CustomValues["!report_barricades_materials"];

        // One report is used word for word. Two or three use the grouped furniture text plus the
        // total barricade count, and four or more use just the furniture count; both counts go
        // through Utility.ToWord.
        if (reportBarricades.Count <= 1)
            return HelperFunctions.GetStringSeq(reportBarricades, 0) + ". ";
        else if (reportBarricades.Count <= 3)
            return barricadedFurniture.ToGroupedString() + " into " + Utility.ToWord(barricades.Count).ToLower() + " " + HelperFunctions.NounToPlural(barricades.Count, "barricade", "barricades") + ". ";
        else
            return Utility.ToWord(barricadedFurniture.Count).ToLower() + " pieces of furniture into " + Utility.ToWord(barricades.Count).ToLower() + " " + HelperFunctions.NounToPlural(barricades.Count, "barricade", "barricades") + ". ";
    }

    /// <summary>
    /// Returns "She" for Female and "He" for any other gender.
    /// </summary>
    public static String HeShe(SurvivorManager.Survivor s)
    {
        if (s.Gender == Gender.Female)
            return "She";
        else
            return "He";
    }

    /// <summary>
    /// Creates the quiet-turn counter if it is missing and sets it to 0.
    /// </summary>
    private static void ResetStatusReportTimer(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!barricade_status_report_timer"))
        {
            _t.Location.CustomValues.Add("!barricade_status_report_timer", 0);
        }

        _t.Location.CustomValues["!barricade_status_report_timer"] = 0;
    }
}
