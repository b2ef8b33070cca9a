/*
 * Runs a vehicle-repair task in which assigned survivors replace the vehicle's required parts one
 * at a time, each part gaining progress through per-survivor effectiveness rolls. Initialise fills
 * the task's settings through ref parameters, and Conditions admits the task only when a vehicle
 * that is not fully repaired has at least one required part at the location. Each simulation tick
 * picks or resumes a current part, rolls once per survivor, and on completion finishes and
 * destroys the part, writes diary text and counts it in the tracker. State that must survive
 * between ticks lives in the location's CustomValues under "!"-prefixed keys: the current part,
 * the latest milestone, the last reported milestone, a struggle counter and a report-delay
 * counter.
 */
using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>
/// All members are static, so the tracker field is shared by every task run through this class
/// rather than held per task.
/// </summary>
internal class ZafehouseScript_Task_RepairVehicle
{
    // Any trackers or trackable variables you might want to use in your code
    private static TaskTracker tracker;

    // Custom enumeration for tracking the progress status that has been reported to player
    private enum repairvehicle_progress { struggling_to_start, getting_started, slow_progress, halfway, getting_there, almost, none }

    // List of statistics to monitor for progress
    private static string tracker_key_modified = "Total vehicle parts replaced";
    private static string[] initial_tracker_variables = { tracker_key_modified };

    private static Func<Tortevik.ItemManager.Item, string> td;

    /// <summary>
    /// Every setting is returned through ref parameters; extraParameters is added to, so it must be
    /// non-null and must not already hold any of the keys added below, because Dictionary.Add
    /// throws on a duplicate key.
    /// </summary>
    public static void Task_RepairVehicle_Initialise(ref Int32 tickInterval, ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref Boolean isIdleTask, ref Dictionary<String, Object> extraParameters)
    {
        // Task requires relatively minor tick intervals
        tickInterval = 20;

        personalityRequirements = new Tortevik.SurvivorManager.SurvivorPersonality(Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.None, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High);

        // Statistics requirements are fairly simple
        statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, 3, 3, -1);

        isIdleTask = false;

        // Add additional custom parameters
        extraParameters.Add("Gerund", "Repairing a vehicle");
        extraParameters.Add("ConditionsText", "Requires a vehicle in need of repair and at least one required part.");
        extraParameters.Add("ExertionLevel", Tortevik.SurvivorManager.Survivor.ExertionLevels.Extreme);
        // Mechanic knowledge is weighted 2.0 against 1.0 for Engineer.
        extraParameters.Add("Knowledge", new Dictionary<String, Single> { { "Engineer", 1.0f }, { "Mechanic", 2.0f } });
        extraParameters.Add("ValidGameModes", new List<Tortevik.GameManager.GameModes>() { Tortevik.GameManager.GameModes.Repair });
    }

    /// <summary>
    /// The static tracker is assigned only here, so Conditions must run before a simulation tick
    /// finishes a part, which increments that tracker. The method returns true only when a vehicle
    /// is at the location, it is not fully repaired, and at least one required part is there.
    /// </summary>
    public static Boolean Task_RepairVehicle_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        // Init tracker
        tracker = Trackers.GetTaskTracker(_t);
        // Incrementing each key by 0 leaves its count unchanged.
        foreach (String key in initial_tracker_variables)
            tracker.IncrementTaskVariable(key, 0);

        // Are there required parts at the loc?
        if (!VehicleVictoryHelpers.VehicleAtLocation(_t.Location) || VehicleVictoryHelpers.VehicleFullyRepaired())
            return false;

        // Any count above zero is enough; which part gets worked on is chosen later in the
        // simulation tick.
        if(VehicleVictoryHelpers.RequiredVehiclePartsAtLocation(_t.Location).Count > 0)
            return true;

        return false;
    }

    public static String Task_RepairVehicle_Status(ref Tortevik.TaskManager.Task _t)
    {
        return "Repair vehicle.";
    }

    public static void Task_RepairVehicle_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
    }

    /// <summary>
    /// Per tick: choose or resume a part, roll once for each survivor, then either finish the part
    /// or maybe add a progress report, and write the diary. Every path returns false.
    /// </summary>
    public static Boolean Task_RepairVehicle_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        DebugHelper d = new DebugHelper("Repair vehicle", 30);

        // Diary entry
        EntryBuilder diary = new EntryBuilder(_t.Location);

        // Init
        if(!_t.Location.CustomValues.ContainsKey("!current_vehicle_part"))
            _t.Location.CustomValues.Add("!current_vehicle_part", (Tortevik.ItemManager.Item)null);

        // Progress is reported for each part based on this number
        int prog_increment = 20; // Out of 100%

        // Current part
        Tortevik.ItemManager.Item current_part = (Tortevik.ItemManager.Item)_t.Location.CustomValues["!current_vehicle_part"];

        // First tick
        if (current_part == null || VehicleVictoryHelpers.PartProgress(current_part) >= 100)
        {
            // Are there any parts left to do?
            if (VehicleVictoryHelpers.RequiredVehiclePartsAtLocation(_t.Location).Count == 0)
            {
                // With no required parts left, survivors are removed from the task and the tick
                // ends before any roll or diary write.
                _t.AssignedSurvivors.Clear();
                d.Add("No parts at location", "Exiting");
                d.OutputToDebugger();
                return false;
            }

            // Pick random part
            current_part = VehicleVictoryHelpers.RequiredVehiclePartsAtLocation(_t.Location).ToList().Random();
            // Storing the pick keeps the same part across ticks; a new random pick happens only
            // when the stored part is null or has reached 100.
            _t.Location.CustomValues["!current_vehicle_part"] = current_part;

            // Diary entry
            diary.AddString(_t.AssignedSurvivors.ToString() + " " + _t.AssignedSurvivors.IsAre().ToLower() + " replacing the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + "'s " + VehicleVictoryHelpers.GetAltPartName(current_part.Name).ToLower() + ". ");

            // Now this task will appear to rest until a progress report is possible
            SetReportDelay(_t);
        }

        d.Add("Part name", current_part.Name);
        d.Add("Current part progress", VehicleVictoryHelpers.PartProgress(current_part));
        d.Add("Prog increment", prog_increment);

        // Check on each assigned survivor
        foreach (Tortevik.SurvivorManager.Survivor survivor in _t.AssignedSurvivors)
        {
            // Progress is rechecked per survivor, so once one survivor brings the part to 100, the
            // rest skip their roll for this tick.
            d.Add("Checking " + survivor.Name);

            // Does the part still need replacing?
            if (VehicleVictoryHelpers.PartProgress(current_part) < 100)
            {
                // Assign best available building tool automatically
                survivor.AssignItemWithBestProperty(_t, Tortevik.ItemManager.Item.GameItemTypes.Tool, "BuildingBonus", Tortevik.MapManager.Loudness.Medium);
                
                // Perform an effectiveness challenge
                float challenge_rating = 100f;

                // This effectiveness challenge is strongly geared so that theoretically most competent survivors will succeed most of the time
                TaskCalculator tc = new TaskCalculator(_t, challenge_rating, 95.0f);

                // Bonuses and penalties
                tc.AddSurvivorEffectivenessBonus(survivor);
                // Values come from the table in GetPartDifficultyModifier, for example 0.25 for
                // "Container of brake fluid", 0.5 for "Tire" and 1 for any unlisted part.
                tc.AddCustomModifier("Part diff (" + current_part.Name.ToLower() + ")", GetPartDifficultyModifier(current_part));
                tc.AddSurvivorToolBonus(survivor, "BuildingBonus");
                tc.AddRelationshipPenalty();
                tc.AddCorpseToRoomRatioModifier();

                // Play sounds the tools being used
                PlayToolSounds(_t, survivor);

                // Work out these calculations
                bool result = tc.RollAndAdjustRelationships();

                // Success
                if (result)
                {
                    // Update part progress
                    VehicleVictoryHelpers.PartProgress(current_part.Name, prog_increment);

                    // Possible update of milestone value
                    SetMilestone(_t, VehicleVictoryHelpers.PartProgress(current_part.Name));
                }

                // Add to debug log
                d.Add(tc.GetChallengeResultSummary());
            }
        }

        // Part is finished
        if (VehicleVictoryHelpers.PartProgress(current_part) >= 100)
        {
            // This branch reads current_part.Name for the diary text before Destroy is called, and
            // it also clears the milestone and report keys so the next part starts its reports
            // fresh. Progress reports are considered only on ticks where the part is not finished.
            d.Add("Part finished");

            // Prepare next part
            VehicleVictoryHelpers.FinishPartReplacement(current_part);
            
            // Diary entry
            diary.AddString(_t.AssignedSurvivors.ToString() + " replaced the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + "'s " + VehicleVictoryHelpers.GetAltPartName(current_part.Name).ToLower() + ". ");
            // If needed part names remain, the diary lists them; otherwise it adds a hint about
            // leaving town.
            if (VehicleVictoryHelpers.GetNeededPartNames(false).Count > 0)
                diary.AddString(Tortevik.GameState.Survivors.LivingSurvivors.HeSheWe() + " also " + HelperFunctions.NounToPlural(Tortevik.GameState.Survivors.LivingSurvivors.Count, "needs", "need") + " to replace the " + VehicleVictoryHelpers.GetNeededPartNames(true).GetStringSeq().ToLower() + ". ");
            else
                diary.AddString("If " + Tortevik.GameState.Survivors.LivingSurvivors.HeSheWe().ToLower() + " have the map, " + Tortevik.GameState.Survivors.LivingSurvivors.HeSheWe().ToLower() + " can leave the town. ");
            
            // Reset report
            ClearLastReportsAndMilestones(_t);
            
            // Destroy the part
            current_part.Destroy();

            // Increment stats
            tracker.IncrementTaskVariable(tracker_key_modified);
        }
        else if (ProgressReportPossible(_t))
            diary.AddString(GetProgressReport(_t));

        // Create diary entry
        diary.WriteToDiary();
        
        // De-assign all survivors
        return false;
    }

    public static void Task_RepairVehicle_OnFirstRun(ref Tortevik.TaskManager.Task _t)
    {
    }

    // Useful helper methods

    // Names of the given vehicle parts
    public static List<String> GetVehiclePartNames(Tortevik.ItemManager.ItemCollection vehicle_parts)
    {
        // Names are projected in collection order, and duplicate names are kept.
        return vehicle_parts.Select(part => part.Name).ToList();
    }

    // Some parts are harder to replace
    private static float GetPartDifficultyModifier(Tortevik.ItemManager.Item part)
    {
        // The lookup is an exact, case-sensitive match on Name, so a name differing only in case
        // gets the default of 1.
        Dictionary<String, Single> difficulty_modifier = new Dictionary<string, float> { { "Radiator", 0.9f }, { "Tire", 0.5f }, { "Carburettor", 0.95f }, { "Battery", 0.75f }, { "Set of spark plugs", 0.9f }, { "Distributor", 0.9f }, { "Set of ignition leads", 0.5f }, { "Air filter", 0.5f }, { "Fuel pump", 0.9f }, { "Container of brake fluid", 0.25f } };
        if (difficulty_modifier.ContainsKey(part.Name))
            return difficulty_modifier[part.Name];
        else
            return 1f;
    }

    /// <summary>
    /// All thresholds are strict "greater than": for example 60 gives halfway, 90 gives
    /// getting_there rather than almost, 76 gives getting_there, 1 to 10 gives none, and only
    /// exactly 0 gives struggling_to_start.
    /// </summary>
    private static void SetMilestone(Tortevik.TaskManager.Task _t, int progress)
    {
        // Certain repair milestones occur within each part replacement progress
        repairvehicle_progress milestone = repairvehicle_progress.none;

        if (progress > 90)
            milestone = repairvehicle_progress.almost;
        else if (progress > 75)
            milestone = repairvehicle_progress.getting_there;
        else if (progress > 50)
            milestone = repairvehicle_progress.halfway;
        else if (progress > 30)
            milestone = repairvehicle_progress.slow_progress;
        else if (progress > 10)
            milestone = repairvehicle_progress.getting_started;
        else if (progress == 0)
            milestone = repairvehicle_progress.struggling_to_start;

        // Save it
        if (!_t.Location.CustomValues.ContainsKey("!repairvehicle_progress"))
            _t.Location.CustomValues.Add("!repairvehicle_progress", null);
        // The value is overwritten even when it is none, and LatestProgressReport treats none as
        // nothing to report.
        _t.Location.CustomValues["!repairvehicle_progress"] = milestone;
    }

    /// <summary>
    /// Creates the key on first use, then overwrites it with the milestone just reported.
    /// </summary>
    private static void SetLastReport(Tortevik.TaskManager.Task _t, repairvehicle_progress report)
    {
        // Note the last report given
        if (!_t.Location.CustomValues.ContainsKey("!repairvehicle_progress_last_report"))
            _t.Location.CustomValues.Add("!repairvehicle_progress_last_report", null);
        _t.Location.CustomValues["!repairvehicle_progress_last_report"] = report;
    }

    /// <summary>
    /// Removes up to four keys, and each removal is guarded, so calling it when none exist does
    /// nothing. Once the report-tick key is gone, ProgressReportPossible returns false until
    /// SetReportDelay recreates it, which happens when the next part is picked.
    /// </summary>
    private static void ClearLastReportsAndMilestones(Tortevik.TaskManager.Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("!repairvehicle_progress"))
            _t.Location.CustomValues.Remove("!repairvehicle_progress");

        if (_t.Location.CustomValues.ContainsKey("!repairvehicle_progress_last_report"))
            _t.Location.CustomValues.Remove("!repairvehicle_progress_last_report");

        // Clearing the struggle factor will prompt messages about how survivors have been working on the current part for a while but not seeing any progress/reporting
        if (_t.Location.CustomValues.ContainsKey("!rescuevehicle_struggle_factor"))
            _t.Location.CustomValues.Remove("!rescuevehicle_struggle_factor");

        // Clearing the report delay will cause a delay to the first report on a new part
        if (_t.Location.CustomValues.ContainsKey("!rescuevehicle_last_report_tick"))
            _t.Location.CustomValues.Remove("!rescuevehicle_last_report_tick");
    }

    /// <summary>
    /// Returns a milestone only once. When the stored milestone differs from the last report, it
    /// records the milestone as reported and returns it; later calls return none until SetMilestone
    /// stores a different value. Missing keys read as none.
    /// </summary>
    private static repairvehicle_progress LatestProgressReport(Tortevik.TaskManager.Task _t)
    {
        repairvehicle_progress milestone = repairvehicle_progress.none;
        if (_t.Location.CustomValues.ContainsKey("!repairvehicle_progress"))
            milestone = (repairvehicle_progress)_t.Location.CustomValues["!repairvehicle_progress"];

        repairvehicle_progress last_report = repairvehicle_progress.none;
        if (_t.Location.CustomValues.ContainsKey("!repairvehicle_progress_last_report"))
            last_report = (repairvehicle_progress)_t.Location.CustomValues["!repairvehicle_progress_last_report"];

        // Do we need to report?
        if (milestone == repairvehicle_progress.none || milestone == last_report)
            return repairvehicle_progress.none;

        if (milestone != last_report)
        {
            SetLastReport(_t, milestone);
            return milestone;
        }

        return repairvehicle_progress.none;
    }

    /// <summary>
    /// Returns null when no survivors are assigned, and also on struggle ticks that have not
    /// reached their threshold. The current part is read straight from CustomValues, so the
    /// simulation tick must already have stored it.
    /// </summary>
    private static String GetProgressReport(Tortevik.TaskManager.Task _t)
    {
        // Account for death
        if (_t.AssignedSurvivors.Count == 0)
            return null;

        // Progress report is based on latest available state of repair
        String _part_name = VehicleVictoryHelpers.GetAltPartName(((Tortevik.ItemManager.Item)_t.Location.CustomValues["!current_vehicle_part"]).Name).ToLower();

        Dictionary<repairvehicle_progress, String> progress_reports = new Dictionary<repairvehicle_progress, string>
        { 
            { repairvehicle_progress.almost, _t.AssignedSurvivors.HasHave().ToLower() + " almost finished replacing the " + _part_name + ". " },
            { repairvehicle_progress.getting_there, _t.AssignedSurvivors.IsAre().ToLower() + " making good progress on the " + _part_name + ". " },
            { repairvehicle_progress.halfway, _t.AssignedSurvivors.IsAre().ToLower() + " halfway through replacing the " + _part_name + ". " },
            { repairvehicle_progress.slow_progress, _t.AssignedSurvivors.HasHave().ToLower() + " made some progress on the " + _part_name + ". " },
            { repairvehicle_progress.getting_started, _t.AssignedSurvivors.HasHave().ToLower() + " barely made any progress on the " + _part_name + ". " },
            { repairvehicle_progress.struggling_to_start, _t.AssignedSurvivors.IsAre().ToLower() + " still getting started on the " + _part_name + ". " }
        };

        // This call has a side effect: it marks the milestone it returns as reported.
        repairvehicle_progress latest = LatestProgressReport(_t);

        // Report struggle
        if (latest == repairvehicle_progress.none)
        {
            String struggle_message = null;
            // The struggle counter advances only on calls that produce no new milestone, and those
            // calls happen only when ProgressReportPossible is true. A reported milestone does not
            // reset it; only reaching the threshold or ClearLastReportsAndMilestones does.
            if (!_t.Location.CustomValues.ContainsKey("!rescuevehicle_struggle_factor"))
                _t.Location.CustomValues.Add("!rescuevehicle_struggle_factor", 0);
            // With a TickInterval of 20, the integer threshold is 120 / 20 = 6. Counts 0 to 5 each
            // add one, and at 6 the message is produced and the count returns to 0, so the message
            // appears on every seventh such call.
            int journey_struggle_factor = (int)_t.Location.CustomValues["!rescuevehicle_struggle_factor"];

            // 2 hours of complete radio silence
            if (journey_struggle_factor == 120 / _t.TickInterval)
            {
                struggle_message = "It's been a couple of hours since " + _t.AssignedSurvivors.NameOrCoupleOrWeLower() + " made progress on the repairs to the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + ". ";
                _t.Location.CustomValues["!rescuevehicle_struggle_factor"] = 0; // Reset
            }
            else
                _t.Location.CustomValues["!rescuevehicle_struggle_factor"] = journey_struggle_factor + 1;

            return struggle_message;
        }

        // A milestone found in the table is prefixed with the assigned survivors' names to form
        // the diary sentence.
        if (progress_reports.ContainsKey(latest))
            return _t.AssignedSurvivors.ToString() + " " + progress_reports[latest];

        return latest.ToString();
    }
    /// <summary>
    /// Sets the counter to 0, creating the key if needed, which restarts the wait before the next
    /// report.
    /// </summary>
    private static void SetReportDelay(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!rescuevehicle_last_report_tick"))
            _t.Location.CustomValues.Add("!rescuevehicle_last_report_tick", 0);
        _t.Location.CustomValues["!rescuevehicle_last_report_tick"] = 0;
    }

    /// <summary>
    /// Returns false while the key is absent, which is the case after ClearLastReportsAndMilestones
    /// until a new part is picked. With a TickInterval of 20, the threshold is 180 / 20 = 9: the
    /// counter climbs from 0 to 10, and on the call that sees 10 the method resets it and returns
    /// true, which is the eleventh call after a reset.
    /// </summary>
    private static bool ProgressReportPossible(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!rescuevehicle_last_report_tick"))
            return false;

        int report_tick = (int)_t.Location.CustomValues["!rescuevehicle_last_report_tick"];

        // Delay of roughly 3 hours
        if (report_tick > 180 / _t.TickInterval)
        {
            SetReportDelay(_t);
            return true;
        }
        _t.Location.CustomValues["!rescuevehicle_last_report_tick"] = report_tick + 1;
        return false;
    }

    /// <summary>
    /// Called once for each rolling survivor. It acts on every tool the survivor holds whose
    /// BuildingBonus is above 0, not only one tool.
    /// </summary>
    private static void PlayToolSounds(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.Survivor s)
    {
        Dictionary<string, string> sounds = new Dictionary<string, string> { 
            { "angle grinder", "tool_1_grinder" },
            { "circular saw", "tool_2_circularsaw" },
            { "drill", "tool_4_drill" },
            { "fire axe", "tool_5_fireaxe" },
            { "hacksaw", "tool_6_hacksaw" },
            { "hammer", "tool_7_hammer" },
            { "hand axe", "tool_5_fireaxe" },
            { "sledgehammer", "tool_8_sledgehammer" },
            { "welder", "tool_9_welder" },
            { "demolition", "amb_6_demolition" }
            };
        foreach (Tortevik.ItemManager.Item itm in s.Items.GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Tool))
        {
            Tortevik.ItemManager.Item.ToolProperties tool = itm.GetProperty<Tortevik.ItemManager.Item.ToolProperties>();
            if ((tool != null) && (tool.BuildingBonus > 0))
            {
                // Names are matched in lowercase against the table, and "hand axe" reuses the fire
                // axe sound. A tool with no entry plays no sound but still makes noise below.
                if (sounds.ContainsKey(itm.Name.ToLower()))
                    Tortevik.AudioManager.Play(sounds[itm.Name.ToLower()], Tortevik.AudioManager.VolumeLevels.High, true, false, false);

                // Noise is made for every qualifying tool, whether or not a sound was played.
                _t.Location.MakeNoise(itm.NoiseOnUse);
            }
        }
    }

}
