/*
 * Runs a survivor task that turns furniture at a fortified location into points for an incomplete
 * watchtower, fence or sniper nest. Initialise sets the task's timing and requirements, Conditions
 * decides whether the task can be offered, and a dynamic variable lets the player pick one
 * incomplete type or leave the default "fortifications" for a random pick each tick. On each
 * simulation tick a survivor who finds no obvious furniture demolishes some first, and each
 * survivor then rolls once per furniture piece, adding its StrengthBonus to the fortification
 * level. Progress goes to the diary, and survivors are released once the location's CustomValues
 * entry for the type being worked on holds NONE.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;

public class ZafehouseScript_Task_BuildFortifications
{
    /// <summary>
    /// Static, so one tracker is shared by every instance of this task. Conditions reassigns it on
    /// each call, so it holds whichever task was checked last.
    /// </summary>
    static TaskTracker tracker;
    /// <summary>
    /// Used twice, each time scaled by the hours in TickInterval: as the number of demolition
    /// attempts and as the cap on pieces one survivor barricades per tick. A 60-tick interval gives
    /// 5 of each.
    /// </summary>
    static int demolitionAttemptsPerHour = 5;
    /// <summary>
    /// The same key picks the survivor's tool and feeds the tool bonus in the roll, so the equipped
    /// tool is the one rated for that bonus.
    /// </summary>
    static string bestToolPropertyKey = "BarricadingBonus";
    /// <summary>
    /// Stored in the location's CustomValues rather than on the task, so every task at the same
    /// location reads and writes one shared value.
    /// </summary>
    static string fortTypeWorkedOnKey = "fortification_being_worked_on";
    static string tracker_key_furniture = "Furniture destroyed";
    static string buildFortificationsKey = "Fortifications built";
    /// <summary>
    /// Conditions increments each of these names by zero, which leaves any existing count
    /// unchanged.
    /// </summary>
    static string[] initial_tracker_variables = new string[] { tracker_key_furniture };
    /// <summary>
    /// Each helper multiplies the roll by this factor once, via Math.Pow. One spotter gives 0.90,
    /// two give 0.81 and three give 0.729.
    /// </summary>
    private static float spotHelp = 0.90f;
    private static float snipeHelp = 0.90f;
    private static float patrolHelp = 0.90f;

    #region Task properties

    /// <summary>
    /// Fills the ref parameters the task system reads when the task is registered. Dictionary.Add
    /// throws if a key is already present, so extraParameters must not already contain Gerund,
    /// ConditionsText or ExertionLevel.
    /// </summary>
    public static void Task_BuildFortifications_Initialise(
        ref int tickInterval,
        ref SurvivorManager.SurvivorPersonality personalityRequirements,
        ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements,
        ref bool isIdleTask,
        ref System.Collections.Generic.Dictionary<string, object> extraParameters)
    {
        // OnSimulationTick divides TickInterval by 60 to get hours of work, so 60 means one hour
        // and 5 demolition attempts per tick.
        tickInterval = 1 * 60;

        personalityRequirements = new SurvivorManager.SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.None,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.High);

        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(3, 2, 2, 1, null);

        isIdleTask = false;
        extraParameters.Add("Gerund", "Building fortifications");
        extraParameters.Add("ConditionsText", "Requires a fortified location and enough furniture to be converted into fortification materials.");
        extraParameters.Add("ExertionLevel", SurvivorManager.Survivor.ExertionLevels.Large);
    }

    /// <summary>
    /// Returns true only when the selected location has at least one incomplete fortification type,
    /// is Investigated, has survivors, is at the Fortified level, and holds some furniture. It
    /// reads GameState.Locations.SelectedLocation rather than _t.Location, and it refreshes the
    /// static tracker as a side effect.
    /// </summary>
    public static bool Task_BuildFortifications_Conditions(ref TaskManager.Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t);

        foreach (string s in initial_tracker_variables)
            tracker.IncrementTaskVariable(s, 0);

        LocationManager.Location l = GameState.Locations.SelectedLocation;

        FortificationManager.GetFortificationsAtLocation(l);

        List<FortificationManager.FortificationTypes> incompleteFortifications = FortificationManager.GetIncompleteFortificationsAtLocation(l);

        // Checked before the location checks, so a location whose fortifications are all finished
        // never offers the task.
        if (incompleteFortifications.Count == 0)
            return false;

        if (l.DiscoveryState == LocationManager.DiscoveryStates.Investigated && l.Survivors.Count > 0 && l.GetFortificationLevel() == LocationManager.Location.FortificationLevels.Fortified)
        {
            // Counts furniture of any visibility, while the tick only barricades Obvious pieces.
            // If every piece is hidden, the tick falls back to demolition instead.
            if (l.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Furniture).Count > 0
                || ItemManager.GetValidBarricadeFurnitureFromLocation(l).Count > 0)
            {
                return true;
            }
        }

        return false;
    }



    /// <summary>
    /// The placeholder uses the same tag name as the dynamic variable registered in
    /// Task_BuildFortifications_DynamicVariable_Custom.
    /// </summary>
    public static string Task_BuildFortifications_Status(ref TaskManager.Task _t)
    {
        return "Build %fortification_strategy%.";
    }

    /// <summary>
    /// "fortifications" is both the display default and the stored default. It is the one value
    /// OnSimulationTick treats as "pick any incomplete type", and the populator never offers it as
    /// an option.
    /// </summary>
    public static void Task_BuildFortifications_DynamicVariable_Custom(
        ref string tag,
        ref TaskManager.Task.DynamicOption handler,
        ref TaskManager.Task.DynamicOptionPopulator populator,
        ref string defaultValue,
        ref object defaultObject)
    {
        tag = "fortification_strategy";
        defaultValue = "fortifications";
        defaultObject = "fortifications";
        populator = DynamicVariablePopulator;
        handler = DynamicVariableHandler;
    }

    /// <summary>
    /// Adds one option per type that is still incomplete at the task's location, with the key and
    /// value as the same string. These strings must match the case labels in OnSimulationTick
    /// exactly, or the tick will find no type. When every type is complete, no options are added.
    /// </summary>
    public static void DynamicVariablePopulator(ref TaskManager.Task _t, ref System.Collections.Generic.Dictionary<string, object> options)
    {
        List<FortificationManager.FortificationTypes> incompleteFortifications = FortificationManager.GetIncompleteFortificationsAtLocation(_t.Location);

        if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.WATCHTOWER))
        {
            options.Add("watchtower", "watchtower");
        }
        if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.FENCE))
        {
            options.Add("fence", "fence");
        }
        if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.SNIPERNEST))
        {
            options.Add("sniper nest", "sniper nest");
        }
    }
    /// <summary>
    /// The cast throws if data is not a string. Each known value maps to itself, and any other
    /// string is passed through unchanged as the new value.
    /// </summary>
    public static void DynamicVariableHandler(ref TaskManager.Task _t, ref System.Object data, ref string newValue)
    {
        string newVal = (string)data;
        switch (newVal)
        {
            case "watchtower": newVal = "watchtower"; break;
            case "fence": newVal = "fence"; break;
            case "sniper nest": newVal = "sniper nest"; break;
        }

        newValue = newVal;
    }


    #endregion
    /// <summary>
    /// Once per turn, writes the task's relationship changes since the last turn as a low-priority
    /// diary entry.
    /// </summary>
    public static void Task_BuildFortifications_OnTurnTick(ref TaskManager.Task _t)
    {
        EntryBuilder e = new EntryBuilder(_t.Location);
        e.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);
    }

    /// <summary>
    /// Every path through this method returns false. Work stops early when no type can be chosen,
    /// when the chosen type reaches completedFortLevel, or when no furniture can be barricaded or
    /// demolished.
    /// </summary>
    public static bool Task_BuildFortifications_OnSimulationTick(ref TaskManager.Task _t)
    {
        string strategy = _t.GetDynamicVariableObject<string>("fortification_strategy");

        // Stays NONE when the stored strategy names a type that is already complete, or when it is
        // any string not handled by the switch. Either case ends the task below.
        FortificationManager.FortificationTypes fType = FortificationManager.FortificationTypes.NONE;

        List<FortificationManager.FortificationTypes> incompleteFortifications = FortificationManager.GetIncompleteFortificationsAtLocation(_t.Location);

        switch (strategy)
        {
            case "watchtower":
                if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.WATCHTOWER))
                {
                    fType = FortificationManager.FortificationTypes.WATCHTOWER;
                }
                break;
            case "fence":
                if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.FENCE))
                {
                    fType = FortificationManager.FortificationTypes.FENCE;
                }
                break;
            case "sniper nest":
                if (incompleteFortifications.Contains(FortificationManager.FortificationTypes.SNIPERNEST))
                {
                    fType = FortificationManager.FortificationTypes.SNIPERNEST;
                }
                break;
            case "fortifications":
                if (incompleteFortifications.Count > 0)
                {
                    // A random incomplete type is drawn afresh on every tick, so progress under
                    // the default strategy can be spread across several types.
                    fType = incompleteFortifications.Random();
                }
                break;
        }

        // Clears the assigned survivors without touching the stored type being worked on.
        if (fType == FortificationManager.FortificationTypes.NONE)
        {
            EntryBuilder e = new EntryBuilder(_t.Location);
            e.AddString(_t.AssignedSurvivors.ToString() + " have completed all available fortification upgrades. ");
            e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);
            _t.AssignedSurvivors.Clear();
            return false;
        }

        // These three queries are deferred, so each Count() below re-reads the location's active
        // tasks and counts survivors assigned to tasks named exactly "Snipe", "Spot" or "Patrol"
        // at that moment.
        IEnumerable<Tortevik.SurvivorManager.Survivor> sniperSurvivorHelped = (from c in (from t in _t.Location.ActiveTasks
                                                                                            from s in t.AssignedSurvivors
                                                                                            select new { t, s })
                                                                                 where c.t.Name == "Snipe"
                                                                                 select c.s);

        IEnumerable<Tortevik.SurvivorManager.Survivor> spotSurvivorHelped = (from t in _t.Location.ActiveTasks
                                                                               where t.Name == "Spot"
                                                                               from s in t.AssignedSurvivors
                                                                               select s);

        IEnumerable<Tortevik.SurvivorManager.Survivor> patrolSurvivorHelped = (from t in _t.Location.ActiveTasks
                                                                                 where t.Name == "Patrol"
                                                                                 from s in t.AssignedSurvivors
                                                                                 select s);

        // Becomes false as soon as any survivor reaches the barricading step, even one who used
        // existing furniture without demolishing anything.
        bool neverBrokeFurniture = true;
        // Collects every piece demolished by any survivor this tick, for the "broke" part of the
        // diary entry.
        List<ItemManager.Item> brokenLarge = new List<ItemManager.Item>();

        // Running totals of materials produced by all demolitions this tick, summed across
        // survivors.
        Dictionary<ItemManager.Item.FurnitureProperties.FurnitureMaterials, int> materialsFromLargeFurniture = new Dictionary<ItemManager.Item.FurnitureProperties.FurnitureMaterials, int>();

        // Sum of StrengthBonus from successful rolls this tick. It drives the minor, moderate or
        // major wording.
        int fortPointsToday = 0;

        string s_broke = null;
        string s_made = null;

        // Iterates a copy, so the loop is not affected if the assigned collection changes while it
        // runs.
        foreach (SurvivorManager.Survivor s in _t.AssignedSurvivors.ToList())
        {
            //Have we completed the fortification strategy?
            if (FortificationManager.GetFortificationTypeLevel(_t.Location, fType) >= FortificationManager.completedFortLevel)
            {
                break; //If success on last attempt, we are done.
            }

            //Do we have furniture available to barricade?
            ItemManager.ItemCollection furnitureAvailableToBarricade = _t.Location.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Furniture).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);

            // With no obvious furniture, this survivor first tries to demolish furniture into
            // barricade pieces.
            if (furnitureAvailableToBarricade.Count == 0)
            {
                // No more furniture to barricade with, then break it down first.
                ItemManager.ItemCollection demolitionReadyFurniture = ItemManager.GetValidBarricadeFurnitureFromLocation(_t.Location);

                // Stops the whole task. Points earned by earlier survivors this tick stay applied,
                // but no progress entry is written for them.
                if (demolitionReadyFurniture.Count == 0)
                {
                    EntryBuilder e = new EntryBuilder(_t.Location);
                    e.AddString("There's nothing left to break down, so " + _t.AssignedSurvivors.ToString() + " stopped building fortifications.");
                    e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);
                    _t.AssignedSurvivors.Clear();
                    SetFortTypeBeingWorkedOn(_t.Location, FortificationManager.FortificationTypes.NONE);
                    return false;
                }

                List<ItemManager.Item> brokenItems = new List<ItemManager.Item>();

                // Uses integer division, so a TickInterval of 60 or 90 both give 1 × 5 = 5
                // attempts, and 30 gives 0 attempts.
                for (int i = 0; i < _t.TickInterval / 60 * demolitionAttemptsPerHour; i++)
                {
                    ItemManager.Item furnitureBroken = new ItemManager.Item();

                    // A null result means the attempt failed, and only non-null results are kept.
                    furnitureBroken = ItemManager.AttemptDemolitionOfFurnitureItemsForTask(_t, MapManager.Loudness.VeryHigh);

                    // Noise is made on every attempt, whether or not the demolition succeeds.
                    MakeBarricadingNoise(_t, "DemolitionBonus");

                    if (furnitureBroken != null)
                        brokenItems.Add(furnitureBroken);
                }

                if (brokenItems.Count > 0)
                {
                    foreach (ItemManager.Item broken in brokenItems)
                    {
                        brokenLarge.Add(broken);

                        // This call also adds the resulting pieces to the location, which is why
                        // furniture is fetched again after the loop.
                        Tortevik.GameManager.Collections.ScoreCollection<ItemManager.Item.FurnitureProperties.FurnitureMaterials> temp = GetMaterialsFromBrokenFurniture(ref _t, broken);

                        foreach (ItemManager.Item.FurnitureProperties.FurnitureMaterials mat in temp)
                        {
                            if (!materialsFromLargeFurniture.ContainsKey(mat))
                            {
                                materialsFromLargeFurniture[mat] = 0;
                            }

                            materialsFromLargeFurniture[mat] += (int)temp[mat];
                        }
                    }

                    // Picks up the pieces just added, so this same survivor can barricade with
                    // them.
                    furnitureAvailableToBarricade = _t.Location.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Furniture).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious); //Get available furniture again
                }
                else
                {
                    // Every attempt failed, so the loop ends for all remaining survivors. If this
                    // happens to the first survivor, neverBrokeFurniture stays true and the "tried
                    // unsuccessfully" entry is written.
                    break;
                }
            }

            // Reached even if demolition worked but the fetch again returns nothing, in which case
            // this survivor makes no rolls.
            neverBrokeFurniture = false;

            s.AssignItemWithBestProperty(_t, ItemManager.Item.GameItemTypes.Tool, bestToolPropertyKey, MapManager.Loudness.VeryHigh);

            // Uses float division with Math.Ceiling: an interval of 90 gives 1.5 × 5 = 7.5, which
            // rounds up to 8 pieces, and 30 gives 3.
            int numFurnitureToBarricade = (int)Math.Ceiling((_t.TickInterval / 60f * demolitionAttemptsPerHour));

            IEnumerable<ItemManager.Item> furnitureItemsToBarricade = furnitureAvailableToBarricade.Take(numFurnitureToBarricade);

            foreach (ItemManager.Item furnitureBroken in furnitureItemsToBarricade)
            {
                // A fresh calculator per piece, so survivor, tool, relationship and helper
                // modifiers are applied to every roll separately.
                TaskCalculator calc = new TaskCalculator(_t, 100, 95, 1);

                calc.AddSurvivorEffectivenessBonus(s, 0);
                calc.AddSurvivorToolBonus(s, bestToolPropertyKey);
                calc.AddRelationshipPenalty(0.5f);

                // Counted again for each piece, because the query is re-evaluated.
                int snipeCount = sniperSurvivorHelped.Count();
                if (snipeCount > 0)
                    calc.AddCustomModifier("Sniper help", (float)Math.Pow(snipeHelp, snipeCount));
                int spotCount = spotSurvivorHelped.Count();
                if (spotCount > 0)
                    calc.AddCustomModifier("Spot help", (float)Math.Pow(spotHelp, spotCount));
                int patrolCount = patrolSurvivorHelped.Count();
                if (patrolCount > 0)
                    calc.AddCustomModifier("Patrol help", (float)Math.Pow(patrolHelp, patrolCount));

                calc.OutputRollResultToDebugWindow(true);
                bool isSuccess = calc.RollAndAdjustRelationships();

                if (isSuccess)
                {
                    // The piece must carry BarricadeProperties, and its StrengthBonus is added as
                    // fortification points.
                    int fortificationPointsWon = furnitureBroken.GetProperty<ItemManager.Item.BarricadeProperties>().StrengthBonus;
                    int currentFortificationTypeLevel = FortificationManager.GetFortificationTypeLevel(_t.Location, fType);

                    fortPointsToday += fortificationPointsWon;

                    // The level is not capped. Completion is only checked at the start of each
                    // survivor's turn, so one survivor can keep adding past completedFortLevel.
                    // For example, a level 10 short of completion plus a 25-point piece ends 15
                    // over.
                    FortificationManager.SetFortificationTypeLevel(_t.Location, fType, currentFortificationTypeLevel + fortificationPointsWon);

                    // Only pieces whose roll succeeds are destroyed. Failed pieces stay at the
                    // location for later ticks.
                    furnitureBroken.Destroy();

                }
            }
        }

        // No survivor got as far as barricading this tick.
        if (neverBrokeFurniture == true)
        {
            EntryBuilder e = new EntryBuilder(_t.Location);
            e.AddString(_t.AssignedSurvivors.ToString() + " tried unsuccessfully to break furniture down into fortification materials. ");

            e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);
        }
        else
        {
            // On completion the stored type goes back to NONE, which makes the final check release
            // the survivors.
            if (FortificationManager.GetFortificationTypeLevel(_t.Location, fType) >= FortificationManager.completedFortLevel)
            {
                s_made = "completed " + FortificationManager.GetFortificationTypeDesc(fType) + ". ";

                FortificationManager.LogPhotoEntryForLocation(_t.Location, fType);

                SetFortTypeBeingWorkedOn(_t.Location, FortificationManager.FortificationTypes.NONE);
            }
            else
            {
                s_made = "made ";

                string magnitude = "minor";

                // Points worth 60 percent of completedFortLevel give 0.6, which is above 0.5 but
                // not 0.75, so the wording is "moderate". Zero points give "no".
                float fraction = (fortPointsToday / (float)FortificationManager.completedFortLevel);

                // Recording the type keeps the survivors assigned, because the final check only
                // clears them when NONE is stored.
                SetFortTypeBeingWorkedOn(_t.Location, fType);

                if (fraction > 0.75f)
                    magnitude = "major";
                else if (fraction > 0.5f)
                    magnitude = "moderate";
                else if (fraction > 0f)
                    magnitude = "minor";
                else if (fraction == 0)
                    magnitude = "no";

                // The lookup knows only the fence, sniper nest and watchtower types.
                s_made += magnitude + " progress on the " + StrategyEnumToString(fType);

                string supportGerund = null;

                // Only the fence text mentions help from survivors on Spot, Snipe or Patrol tasks.
                if (fType == FortificationManager.FortificationTypes.FENCE)
                {
                    Tortevik.SurvivorManager.SurvivorCollection helpingSurvivors = new Tortevik.SurvivorManager.SurvivorCollection();
                    helpingSurvivors.AddRange(spotSurvivorHelped.Concat(sniperSurvivorHelped.Concat(patrolSurvivorHelped)));
                    List<string> gerunds = new List<string>();

                    if (spotSurvivorHelped.Count() > 0)
                        gerunds.Add("spotting");
                    if (patrolSurvivorHelped.Count() > 0)
                        gerunds.Add("patrolling");
                    if (sniperSurvivorHelped.Count() > 0)
                        gerunds.Add("sniping");

                    // The gerunds are shuffled, so their order in the sentence changes from tick
                    // to tick.
                    supportGerund = gerunds.Shuffled().GetStringSeq().ToLower();

                    if (helpingSurvivors.Count() > 0)
                    {
                        // Low progress is phrased as "despite" the help, and moderate or major
                        // progress as "thanks to" it.
                        if (magnitude == "minor" || magnitude == "no")
                        {
                            s_made += " despite getting some help " + helpingSurvivors.ToString() + ", who " + helpingSurvivors.WasWere().ToLower() + " " + supportGerund + " at the time. ";
                        }
                        else
                        {
                            s_made += ", thanks to help from " + helpingSurvivors.ToString() + ", who " + helpingSurvivors.WasWere().ToLower() + " " + supportGerund + " at the time. ";
                        }
                    }
                    else
                    {
                        if (helpingSurvivors.Count() == 0)
                        {
                            if (magnitude == "minor" || magnitude == "no")
                            {
                                // When survivors at the location are not assigned to this task and
                                // progress is low, the entry adds a hint that someone should cover
                                // the workers.
                                if (_t.Location.Survivors.Count() - _t.AssignedSurvivors.Count() > 0)
                                {
                                    s_made += ". " + _t.AssignedSurvivors.HeSheThey() + " " + _t.AssignedSurvivors.IsAre().ToLower() + " exposed while working on the fence. ";
                                    // Uses "back" for one assigned survivor and "backs" for
                                    // several.
                                    s_made += _t.AssignedSurvivors.HeSheThey() + " might work better if someone had " + _t.AssignedSurvivors.HisHerTheir().ToLower() + " " + (_t.AssignedSurvivors.Count() == 1 ? "back" : "backs") + ". ";
                                }
                                else
                                {
                                    s_made += ". ";
                                }
                            }
                            else
                            {
                                s_made += ". ";
                            }
                        }
                        else
                        {
                            s_made += ". ";
                        }
                    }
                }
                else
                {
                    s_made += ". ";
                }
            }

            // Built only when something was demolished this tick.
            if (materialsFromLargeFurniture.Count > 0 && brokenLarge.Count > 0)
                s_broke = _t.AssignedSurvivors.ToString() + " broke " + MergeMaterialCreationStrings(brokenLarge, materialsFromLargeFurniture);

            // When the "broke" sentence comes first and already names the survivors, the progress
            // sentence opens with a pronoun instead of repeating their names.
            if (s_made != null)
            {
                if (s_broke != null)
                {
                    s_made = _t.AssignedSurvivors.HeSheThey() + " " + s_made;
                }
                else
                {
                    s_made = _t.AssignedSurvivors.ToString() + " " + s_made;
                }
            }

            EntryBuilder e = new EntryBuilder(_t.Location);
            e.AddString(s_broke);
            e.AddString(s_made);
            e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low);
        }

        // GetFortTypeBeingWorkedOn stores NONE when no entry exists. So on a tick where nothing
        // was set, survivors are released unless an earlier tick recorded a type.
        if (GetFortTypeBeingWorkedOn(_t.Location) == FortificationManager.FortificationTypes.NONE)
        {
            _t.AssignedSurvivors.Clear();
        }

        return false;
    }

    /// <summary>
    /// Scales a barricade piece's strength and quality by the task's survivor effectiveness. For
    /// example, effectiveness 0.8 with a 25 percent tool bonus becomes 0.8 + 0.2 = 1.0, and 1.5 at
    /// a Hospital. A StrengthBonus of 20 then becomes 30, and a QualityBonus of 4 becomes 6. Null
    /// inputs throw before anything changes.
    /// </summary>
    private static void AdjustBarricadeBonuses(TaskManager.Task _t, SurvivorManager.Survivor s, ref ItemManager.Item barricade_piece)
    {
        if (s == null)
            throw new Exception("Survivor null");

        if (_t == null)
            throw new Exception("Task null");

        if (barricade_piece == null)
            throw new Exception("Null barricade piece");

        int bonusFromItems = s.GetTotalItemBonusesForProperty(ItemManager.Item.GameItemTypes.Tool, "BarricadingBonus");

        float effectiveness = _t.GetSurvivorEffectiveness();

        ItemManager.Item.BarricadeProperties barricadeProperties = barricade_piece.GetProperty<ItemManager.Item.BarricadeProperties>();

        if (barricadeProperties == null)
            throw new Exception("Null barricade properties");

        // The tool bonus is treated as a percentage of effectiveness, so a bonus of 50 raises 0.8
        // to 1.2.
        effectiveness += effectiveness * (bonusFromItems / 100f);

        if (_t.Location.LocationType == LocationManager.LocationTypes.Hospital)
        {
            effectiveness *= 1.5f;
        }

        // Strength never falls below 25, and the cast truncates, so 37.9 becomes 37. With
        // effectiveness 1.0, a base of 10 is raised to 25.
        int newStrengthBonus = (int)Math.Max((barricadeProperties.StrengthBonus * effectiveness), 25);

        barricadeProperties.StrengthBonus = newStrengthBonus;


        // Quality has a floor of 5, so a base of 3 at effectiveness 1.0 becomes 5.
        int newQualityBonus = (int)Math.Max((barricadeProperties.QualityBonus * effectiveness), 5);
        barricadeProperties.QualityBonus = newQualityBonus;
    }

    /// <summary>
    /// For each assigned survivor's tool with a positive bonus for the named property, this plays
    /// every sound whose key appears in the tool's lowercased name and makes that tool's NoiseOnUse
    /// at the location. A "sledgehammer" contains both "hammer" and "sledgehammer", so it plays two
    /// sounds. An unrecognised property_type leaves the bonus at 0, so nothing plays.
    /// </summary>
    private static void MakeBarricadingNoise(TaskManager.Task _t, string property_type)
    {
        Dictionary<string, string> toSound = new Dictionary<string, string>();

        toSound.Add("angle grinder", "tool_1_grinder");
        toSound.Add("circular saw", "tool_2_circularsaw");
        toSound.Add("drill", "tool_4_drill");
        toSound.Add("fire axe", "tool_5_fireaxe");
        toSound.Add("hacksaw", "tool_6_hacksaw");
        toSound.Add("hammer", "tool_7_hammer");
        toSound.Add("hand axe", "tool_5_fireaxe");
        toSound.Add("sledgehammer", "tool_8_sledgehammer");
        toSound.Add("welder", "tool_9_welder");
        toSound.Add("demolition", "amb_6_demolition");

        foreach (var s in _t.AssignedSurvivors)
        {
            foreach (ItemManager.Item i in s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Tool))
            {
                ItemManager.Item.ToolProperties toolProps = i.GetProperty<ItemManager.Item.ToolProperties>();

                if (toolProps != null)
                {
                    int bonusToPropertyType = 0;

                    if (property_type == "BarricadingBonus")
                        bonusToPropertyType = (int)toolProps.BarricadingBonus;
                    else if (property_type == "DemolitionBonus")
                        bonusToPropertyType = (int)toolProps.DemolitionBonus;
                    else if (property_type == "BuildingBonus")
                        bonusToPropertyType = (int)toolProps.BuildingBonus;

                    if (bonusToPropertyType > 0)
                    {
                        foreach (KeyValuePair<string, string> pair in toSound)
                        {
                            if (i.Name.ToLower().Contains(pair.Key))
                            {
                                AudioManager.Play(toSound[pair.Key], AudioManager.VolumeLevels.High, true, false, false);
                            }
                        }

                        // For demolition, each qualifying tool also plays the demolition sound, so
                        // two qualifying tools play it twice.
                        if (property_type == "DemolitionBonus")
                        {
                            AudioManager.Play(toSound["demolition"], AudioManager.VolumeLevels.High, true, false, false);
                        }

                        _t.Location.MakeNoise(i.NoiseOnUse);
                    }
                }
            }
        }
    }

    /// <summary>
    /// frequency works as a percentage chance per call: a low noise is made when it exceeds the
    /// random draw. A value of 0 or less never triggers.
    /// </summary>
    private static void MakeIncidentalNoise(TaskManager.Task _t, int frequency)  //A bang every now and then.
    {
        if (frequency > GameManager.Random.Next(0, 100))
        {
            _t.Location.MakeNoise(MapManager.Loudness.Low);
        }
    }

    /// <summary>
    /// Chooses one of three phrasings by piece count. One piece gets the detailed material
    /// breakdown, two or three pieces are listed by grouped name with a total, and four or more
    /// become "N pieces of furniture". First() throws on an empty list, so callers must pass at
    /// least one piece.
    /// </summary>
    private static string MergeMaterialCreationStrings(List<ItemManager.Item> furniture, Dictionary<ItemManager.Item.FurnitureProperties.FurnitureMaterials, int> materialsFromFurniture)
    {
        ItemManager.ItemCollection items = new ItemManager.ItemCollection();
        items.AddRange(furniture);

        if (furniture.Count <= 1)
        {
            return GetReportForMaterialsFromFurniture(furniture.First(), materialsFromFurniture) + ". ";
        }
        else if (furniture.Count <= 3)
        {
            // The total is the sum across all materials, so 3 wood and 4 metal read as "seven
            // building materials".
            return items.ToGroupedString() + " into " + Utility.ToWord(materialsFromFurniture.Values.Sum()).ToLower() +
                " " + materialsFromFurniture.Values.Sum().NounToPlural("building material", "building materials") + ". ";
        }
        else
        {
            return Utility.ToWord(furniture.Count).ToLower() + " pieces of furniture into " + Utility.ToWord(materialsFromFurniture.Values.Sum()).ToLower() +
                " " + materialsFromFurniture.Values.Sum().NounToPlural("building material", "building materials") + ". ";
        }
    }

    /// <summary>
    /// Zero-seeds all five materials so every key exists for later lookups. Only chunks typed as
    /// Furniture are added to the location and counted by their barricade Material. Any other
    /// chunks returned by the conversion are neither added here nor counted.
    /// </summary>
    private static Tortevik.GameManager.Collections.ScoreCollection<ItemManager.Item.FurnitureProperties.FurnitureMaterials> GetMaterialsFromBrokenFurniture(ref TaskManager.Task _t, ItemManager.Item furniture)
    {
        ItemManager.ItemCollection returnvalue = ItemManager.FurnitureToBarricadesAndScrapForTask(furniture, _t);

        Tortevik.GameManager.Collections.ScoreCollection<ItemManager.Item.FurnitureProperties.FurnitureMaterials> materialCount = new Tortevik.GameManager.Collections.ScoreCollection<ItemManager.Item.FurnitureProperties.FurnitureMaterials>();
        materialCount.Add(ItemManager.Item.FurnitureProperties.FurnitureMaterials.Fabric, 0);
        materialCount.Add(ItemManager.Item.FurnitureProperties.FurnitureMaterials.Glass, 0);
        materialCount.Add(ItemManager.Item.FurnitureProperties.FurnitureMaterials.Metal, 0);
        materialCount.Add(ItemManager.Item.FurnitureProperties.FurnitureMaterials.Plastic, 0);
        materialCount.Add(ItemManager.Item.FurnitureProperties.FurnitureMaterials.Wood, 0);

        foreach (ItemManager.Item chunk in returnvalue.Where(chunk => chunk.PrimaryItemType == ItemManager.Item.GameItemTypes.Furniture))
        {
            _t.Location.AddItem(chunk);
            materialCount[chunk.GetProperty<ItemManager.Item.BarricadeProperties>().Material] += 1;
        }

        return materialCount;
    }

    /// <summary>
    /// Orders materials by count, highest first, and reads the top two. The dictionary therefore
    /// needs at least two keys. Fabric or glass is never reported as the second material. If fabric
    /// or glass leads and wood or metal is second, the second takes its place: glass 3 and wood 2
    /// reads "a chair into 2 wood pieces".
    /// </summary>
    private static string GetReportForMaterialsFromFurniture(ItemManager.Item furniture, Dictionary<ItemManager.Item.FurnitureProperties.FurnitureMaterials, int> materialsFromFurniture)
    {
        string prop = "";
        string prop2 = "";

        List<ItemManager.Item.FurnitureProperties.FurnitureMaterials> c = materialsFromFurniture
                                                                                            .OrderByDescending(entry => entry.Value)
                                                                                            .Select(entry => entry.Key).ToList();

        float c1 = materialsFromFurniture[c[0]];
        float c2 = materialsFromFurniture[c[1]];

        prop = (c[0]).ToString().ToLower();

        // A second material with a zero count is left out, so wood 3 and metal 0 gives only "3
        // wood".
        if (materialsFromFurniture[c[1]] > 0)
            prop2 = (c[1]).ToString().ToLower();

        if (prop2 == "fabric" || prop2 == "glass")
            prop2 = "";
        else
        {
            if (prop == "fabric" || prop == "glass")
            {
                if (prop2 == "wood" || prop2 == "metal")
                {
                    prop = prop2;
                    c1 = c2;
                    prop2 = "";
                    c2 = 0;
                }
            }
        }

        string andString = c1.ToString() + " " + prop;
        if (prop2.Length > 0)
        {
            andString += " and " + c2.ToString() + " " + prop2;
        }

        // The plural uses the combined count: wood 3 and metal 1 gives 4, which reads "3 wood and
        // 1 metal pieces".
        int plurality = (int)Math.Floor(c1 + c2);

        andString = andString + " " + plurality.NounToPlural("piece", "pieces");

        return "a " + furniture.Name.ToLower() + " into " + andString;
    }

    /// <summary>
    /// Reading adds a NONE entry when the key is missing, so even a lookup changes CustomValues.
    /// The stored value must be a FortificationTypes for the unboxing cast to work.
    /// </summary>
    private static FortificationManager.FortificationTypes GetFortTypeBeingWorkedOn(LocationManager.Location loc)
    {
        if (!loc.CustomValues.ContainsKey(fortTypeWorkedOnKey))
        {
            loc.CustomValues.Add(fortTypeWorkedOnKey, FortificationManager.FortificationTypes.NONE);
        }

        return (FortificationManager.FortificationTypes)loc.CustomValues[fortTypeWorkedOnKey];
    }


    /// <summary>
    /// Adds the key when missing, then overwrites it, so the value is shared by every task at that
    /// location.
    /// </summary>
    private static void SetFortTypeBeingWorkedOn(LocationManager.Location loc, FortificationManager.FortificationTypes fType)
    {
        if (!loc.CustomValues.ContainsKey(fortTypeWorkedOnKey))
        {
            loc.CustomValues.Add(fortTypeWorkedOnKey, FortificationManager.FortificationTypes.NONE);
        }

        loc.CustomValues[fortTypeWorkedOnKey] = fType;
    }

    private static void ClearFortTypeBeingWorkedOn(LocationManager.Location loc)
    {
        SetFortTypeBeingWorkedOn(loc, FortificationManager.FortificationTypes.NONE);
    }

    /// <summary>
    /// The dictionary is rebuilt on each call. Any type outside these three, NONE included, makes
    /// the indexer throw KeyNotFoundException.
    /// </summary>
    private static string StrategyEnumToString(FortificationManager.FortificationTypes fType)
    {
        Dictionary<FortificationManager.FortificationTypes, string> lookup = new Dictionary<FortificationManager.FortificationTypes, string>()
                                                                                    {
                                                                                        {FortificationManager.FortificationTypes.FENCE, "fence"},
                                                                                        {FortificationManager.FortificationTypes.SNIPERNEST, "sniper nest"},
                                                                                        {FortificationManager.FortificationTypes.WATCHTOWER, "watchtower"}
                                                                                    };
        return lookup[fType];
    }
}
