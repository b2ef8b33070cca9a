/*
 * Runs a lookout task in which, on each simulation tick, the assigned survivors roll to spot
 * zombies within a radius set by their effectiveness, the fortification level and a watchtower.
 * They also gain or lose experience, and in Survive mode they may lose their place over missing
 * signalling tools or attract new survivors. State passes between calls through the location's
 * CustomValues: the last zombie count, the reporter, a report counter, a simulation tick counter
 * and a list of dilemma sightings. Each turn tick turns that state into one diary entry from the
 * reporter, then clears the reporter and the tick counter, so the simulation ticks that set them
 * must run before the turn tick that reads them. Dilemma sightings come from hourly rolls and are
 * drained into the next report.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.TaskManager;
using static Tortevik.ZombieManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.SurvivorManager;

class ZafehouseScript_Task_Spot
{
    /// <summary>
    /// The tick interval of 5 also drives the experience fraction and the hourly check in the
    /// simulation tick.
    /// </summary>
    public static void Task_Spot_Initialise(ref int tickInterval, ref SurvivorManager.SurvivorPersonality personalityRequirements,
        ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements,
        ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 5;

        personalityRequirements = new SurvivorManager.SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low, SurvivorManager.SurvivorPersonality.RIASECPriority.None);

        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(-1, 2, 1, -1);

        isIdleTask = false;

        extraParameters.Add("Gerund", "Watching for zombies");
        extraParameters.Add("ConditionsText", "No special requirements.");
    }

    /// <summary>
    /// The task is offered only when the currently selected location, not the task's own location,
    /// has been investigated.
    /// </summary>
    public static bool Task_Spot_Conditions(ref Task _t)
    {
        if (GameState.Locations.SelectedLocation.DiscoveryState == LocationManager.DiscoveryStates.Investigated)
            return true;

        return false;
    }

    /// <summary>
    /// In Survive mode the status carries the %attract_option% placeholder, whose tag matches the
    /// dynamic variable set up below.
    /// </summary>
    public static string Task_Spot_Status(ref Task _t)
    {
        if (GameState.GameMode == GameManager.GameModes.Survive)
            return "Watch for zombies %attract_option%.";

        return "Watch for zombies.";
    }

    /// <summary>
    /// Outside Survive mode every ref is left untouched, so no dynamic variable exists; in Survive
    /// mode the default shown text is "and report" and the stored object is "report".
    /// </summary>
    public static void Task_Spot_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler,
        ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
        if (GameState.GameMode == GameManager.GameModes.Survive)
        {
            tag = "attract_option";
            defaultValue = "and report";
            defaultObject = "report";
            populator = DynamicVariablePopulator;
            handler = DynamicVariableHandler;
        }
    }

    /// <summary>
    /// Lists the choices as shown text mapped to a stored key; the signalling options appear only
    /// when GetAttractionTools finds a flashlight or beacon at the task's location.
    /// </summary>
    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options)
    {
        if (GameState.GameMode == GameManager.GameModes.Survive)
        {
            options.Add("and report", "report");

            var tools = GetAttractionTools(_t.Location);

            if (tools.ContainsKey("Flashlights"))
                options.Add("and signal survivors with flashlight", "attract_flashlight");

            if (tools.ContainsKey("Beacons"))
                options.Add("and signal survivors with beacon", "attract_beacon");
        }
    }

    /// <summary>
    /// Maps a stored key back to its shown text, the reverse of the populator; any other string
    /// passes through unchanged.
    /// </summary>
    public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue)
    {
        if (GameState.GameMode == GameManager.GameModes.Survive)
        {
            string val = (string)data;

            if (val == "report") val = "and report";
            else if (val == "attract_flashlight") val = "and signal survivors with flashlight";
            else if (val == "attract_beacon") val = "and signal survivors with beacon";

            newValue = val;
        }
    }

    /// <summary>
    /// Runs once per turn and compares the current adjacent zombie count with the count saved last
    /// turn. If a reporter was set by the simulation ticks and is alive, it writes one diary entry
    /// from the sudden change, the periodic report, the dilemma sightings and the relationship
    /// changes.
    /// </summary>
    public static void Task_Spot_OnTurnTick(ref Task _t)
    {
        // Creates the CustomValues keys read below, so the casts on them do not meet a missing key
        // on the first turn.
        ConfigureSpotVariables(ref _t);

        var previous_zombie_count = _t.Location.CustomValues["last_spotted_zs"];
        var current_zs = _t.Location.GetAdjacentZombies(LocationManager.Location.ZombieFilters.All);
        var reporter = (Survivor)_t.Location.CustomValues["reporter"];

        if (reporter != null && !reporter.Dead)
        {
            EntryBuilder entryBuilder = new EntryBuilder(_t.Location);
            int threshold = 4;
            float past_thresh = 0.1f;
            // A change counts only if it is more than 4 zombies and more than 10% of last turn's
            // count: from 20 to 26 the change is 6 and 26 > 22, so growth is reported, while from
            // 50 to 54 neither test passes.
            int num_change = Math.Abs((int)previous_zombie_count - current_zs.Count);

            if (num_change > threshold && current_zs.Count > (int)previous_zombie_count * (1 + past_thresh))
            {
                entryBuilder.AddString("Zombie numbers have grown quickly around the " +
                    _t.Location.Name.ToLower() + ". " +
                    GetMobSizeString(_t, _t.Location.Name, reporter.Name, current_zs.Count) +
                    reporter.HeShe() + " adds that " + GetNoiseString(_t));
                AdjustSpotReport(_t, 0);
            }
            else if (num_change > threshold && current_zs.Count < (int)previous_zombie_count * (1 - past_thresh))
            {
                // Shrinking mirrors growth: from 30 to 20 the change is 10 and 20 < 27, so this
                // branch is taken.
                entryBuilder.AddString("Zombie numbers have shrunk significantly around the " +
                    _t.Location.Name.ToLower() + ". " +
                    GetMobSizeString(_t, _t.Location.Name, reporter.Name, current_zs.Count) +
                    reporter.HeShe() + " adds that " + GetNoiseString(_t));
                AdjustSpotReport(_t, 0);
            }

            // The counter holds turns since the last report; at 3 a routine report is written and
            // it goes back to 0, otherwise it rises by 1. A sudden-change report above has already
            // reset it to 0 before it is read here, so that turn ends with it at 1.
            int report_interval = 3;
            int since_last_rep = (int)_t.Location.CustomValues["since_last_spot_report"];
            if (since_last_rep == report_interval)
            {
                string report = GetMobSizeString(_t, _t.Location.Name, reporter.Name, current_zs.Count);
                report += reporter.HeShe() + " added that " + GetNoiseString(_t);
                entryBuilder.AddString(report);
                AdjustSpotReport(_t, 0);
            }
            else
            {
                AdjustSpotReport(_t, 1);
            }

            // Drains the sightings collected by CheckForDilemmaMovement, so each is reported once;
            // the first gets its own sentence and the rest are joined into a second.
            List<string> dilemma_reports = GetDilemmaReports(_t.Location);
            if (dilemma_reports.Count > 0)
            {
                entryBuilder.AddString(reporter.Name + " thinks " + reporter.HeShe().ToLower() + " " + dilemma_reports[0] + ". ");

                if (dilemma_reports.Count > 1)
                {
                    entryBuilder.AddString(reporter.HeShe() + " also thinks " + reporter.HeShe().ToLower() +
                        " " + dilemma_reports.GetRange(1, dilemma_reports.Count - 1).GetStringSeq() + ". ");
                }
            }

            entryBuilder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
            entryBuilder.WriteToDiary();
        }

        // Saved even when no entry was written, so the next turn compares against this count;
        // clearing the reporter means the next entry needs a simulation tick to set one again.
        _t.Location.CustomValues["last_spotted_zs"] = current_zs.Count;
        _t.Location.CustomValues["reporter"] = null;

        // The simulation tick counter restarts each turn, so the hourly check counts from the
        // start of the turn.
        ResetSimTick(_t);
    }

    /// <summary>
    /// Picks the first assigned survivor as reporter, then each survivor rolls once per zombie in
    /// range, so the reporter ends up as the last survivor who had any zombie in range. Returns
    /// false in every case.
    /// </summary>
    public static bool Task_Spot_OnSimulationTick(ref Task _t)
    {
        SetReporter(_t, _t.AssignedSurvivors[0]);
        IncSimTick(_t);

        int zombies_spotted = 0;
        int zombies_not_spotted = 0;

        // Runs before the loop because in Survive mode it may remove survivors from
        // AssignedSurvivors, which the loop and the experience and attraction steps then read.
        AssignSpottingTools(_t, "SpotBonus");

        foreach (Survivor survivor in _t.AssignedSurvivors)
        {
            // Effectiveness is doubled and clamped to 1..2.5, then scaled: effectiveness 0.8 gives
            // 1.6, Fortified makes it 4.8 and a watchtower doubles that to 9.6.
            float spot_radius = Math.Max(1, Math.Min(2.5f, 
                TaskManager.CalculateSurvivorEffectivenessForTask(_t, survivor, 1) * 2));

            LocationManager.Location.FortificationLevels fort_level = _t.Location.GetFortificationLevel();
            switch (fort_level)
            {
                case LocationManager.Location.FortificationLevels.Fortified:
                    spot_radius *= 3; break;
                case LocationManager.Location.FortificationLevels.Secured:
                    spot_radius *= 1.5f; break;
                default:
                    break;
            }

            // add watchtower bonus to spotting, plus detection
            if (FortificationManager.GetCompleteFortificationsAtLocation(_t.Location).Contains(FortificationManager.FortificationTypes.WATCHTOWER))
                spot_radius *= 2;

            // Each zombie maps to a score that the modifier label below shows as its distance, and
            // ascending order visits the lowest scores first.
            ScoreCollection<Zombie> zombies_in_range = _t.Location.GetZombiesInRadiusAroundLocation(spot_radius);

            zombies_in_range.SortMode = SortModes.Ascending;
            foreach (Zombie zombie in zombies_in_range)
            {
                SetReporter(_t, survivor);

                // Starting value handed to TaskCalculator, halved to 25 when a watchtower is
                // complete.
                float relationship_factor = 50;

                // add watchtower bonus to spotting, plus detection
                if (FortificationManager.GetCompleteFortificationsAtLocation(_t.Location).Contains(FortificationManager.FortificationTypes.WATCHTOWER))
                    relationship_factor *= 0.5f;

                var taskCalc = new TaskCalculator(_t, relationship_factor);
                taskCalc.AddSurvivorEffectivenessBonus(survivor);
                taskCalc.AddSurvivorToolBonus(survivor, "SpotBonus", 1);
                // The modifier is the zombie's score divided by the radius, e.g. 2.4 / 4.8 = 0.5.
                taskCalc.AddCustomModifier("Zombie distance (" + zombies_in_range[zombie] + "/" + spot_radius + ")",
                    zombies_in_range[zombie] / spot_radius);
                taskCalc.AddRelationshipPenalty(0.5f);

                if (GameState.Time.IsDay == false)
                    taskCalc.AddCustomModifier("Nighttime penalty", 1.5f);

                // A success marks this zombie spotted; the two counters feed the experience step
                // after the loop.
                if (taskCalc.Roll())
                {
                    zombie.Spot();
                    zombies_spotted++;
                }
                else
                {
                    zombies_not_spotted++;
                }
            }

            // With a tick interval of 5, TickInterval times the counter is a multiple of 60 on
            // every 12th simulation tick since the last turn tick (12, 24, ...).
            if (GetSimTick(_t) != 0 && (_t.TickInterval * GetSimTick(_t)) % 60 == 0)
            {
                float quarter_chance = 100;

                // add watchtower bonus to spotting, plus detection
                if (FortificationManager.GetCompleteFortificationsAtLocation(_t.Location).Contains(FortificationManager.FortificationTypes.WATCHTOWER))
                    quarter_chance *= 0.5f;

                // Uses the same modifiers as the zombie roll except distance, starting from 100,
                // or 50 with a watchtower; a success lets CheckForDilemmaMovement look for an
                // event near its scheduled hour.
                var taskCalc = new TaskCalculator(_t, quarter_chance);
                taskCalc.AddSurvivorEffectivenessBonus(survivor);
                taskCalc.AddSurvivorToolBonus(survivor, "SpotBonus", 1);
                taskCalc.AddRelationshipPenalty(0.5f);
                taskCalc.OutputRollResultToDebugWindow(true);
                if (GameState.Time.IsDay == false)
                    taskCalc.AddCustomModifier("Nighttime penalty", 1.5f);

                if (taskCalc.Roll())
                {
                    CheckForDilemmaMovement(_t.Location);
                }
            }
        }

        //If they spotted more zombies than they failed to, they develop positive experience, negative otherwise.
        float exp = 1.0f / (60 / _t.TickInterval);
        // exp is 1 / (60 / TickInterval) with integer division inside, so an interval of 5 gives
        // 1/12 ≈ 0.083 as negative experience; a winning tick multiplies it by 0.02 to about
        // 0.0017, and a tie gives neither.
        if (zombies_spotted > zombies_not_spotted)
        {
            exp *= 0.02f;
            _t.AssignedSurvivors.ApplyPositiveExperience(exp, _t);
        }
        else if (zombies_not_spotted > zombies_spotted)
        {
            _t.AssignedSurvivors.ApplyNegativeExperience(exp, _t);
        }

        //for each survivor there is a 0.5% chance per tick of attracting a survivor. Beacons 5%, Flashlights 2.5%.
        if (GameState.GameMode == GameManager.GameModes.Survive && _t.AssignedSurvivors.Count > 0)
        {
            // The stored object of attract_option picks the chance per survivor, which then scales
            // with headcount: two survivors with a beacon give 0.05 × 2 = 0.1 against a uniform
            // draw in [0, 1).
            string attract_method = _t.GetDynamicVariableObject<string>("attract_option");
            float chance = 0.005f;

            if (attract_method == "attract_beacon") chance = 0.05f;
            else if (attract_method == "attract_flashlight") chance = 0.025f;

            chance *= _t.AssignedSurvivors.Count;

            if (chance > GameManager.Random.NextDouble())
            {
                DebugManager.Log.Write("ATTRACT CHANCE (SUCCESS): " + chance.ToString());
                PoolHelper.tryToAttractSurvivor(false, _t.Location, _t.Location.Survivors);
            }
            else
            {
                DebugManager.Log.Write("ATTRACT CHANCE (FAIL): " + chance.ToString());
            }
        }

        return false;
    }

    /// <summary>
    /// Nothing is set up here; the state keys are created as needed by ConfigureSpotVariables and
    /// the other helpers.
    /// </summary>
    public static void Task_Spot_OnFirstRun(ref Task _t)
    {
    }

    /// <summary>
    /// Gives each survivor the best tool with the given property. In Survive mode with a flashlight
    /// or beacon option, it moves a missing signalling tool from the location to the survivor;
    /// survivors still without one are dropped from the task and named in one diary entry.
    /// </summary>
    private static void AssignSpottingTools(Task _t, string tool_property)
    {
        // give everyone, who will get it, the tool
        foreach (Survivor s in _t.AssignedSurvivors)
        {
            s.AssignItemWithBestProperty(_t, ItemManager.Item.GameItemTypes.Tool, tool_property, MapManager.Loudness.Medium);

            var tools = GetAttractionTools(_t.Location);
        } 

        if (GameState.GameMode == GameManager.GameModes.Survive)
        {
            var survivors_with_no_tools = new SurvivorCollection();
            // Iterates a copy, and removals from AssignedSurvivors wait until after this loop.
            foreach (Survivor s in _t.AssignedSurvivors.ToList())
            {
                // Looked up again for each survivor, after the previous survivor's tool has been
                // removed from the location.
                var tools = GetAttractionTools(_t.Location);
                string attract_method = _t.GetDynamicVariableObject<string>("attract_option");

                if (attract_method == "attract_flashlight")
                {
                    bool has_flashlight = false;
                    foreach (Item item in s.Items)
                    {
                        // Flashlights match on a case-insensitive name substring and beacons on
                        // the exact name Beacon, the same tests GetAttractionTools uses.
                        if (item.Name.ToLower().Contains("flashlight"))
                            has_flashlight = true;
                    }

                    // give spotter a flashlight so they can signal
                    if (!has_flashlight && tools.ContainsKey("Flashlights") && tools["Flashlights"].Count > 0)
                    {
                        s.Items.AddTaskItem(tools["Flashlights"][0], _t);
                        _t.Location.RemoveItem(tools["Flashlights"][0]);
                        has_flashlight = true;
                    }

                    if (!has_flashlight)
                    {
                        // place survivor back in inactivity state
                        survivors_with_no_tools.Add(s);
                    }
                }
                else if (attract_method == "attract_beacon")
                {
                    bool has_beacon = false;
                    foreach (Item item in s.Items)
                    {
                        if (item.Name == "Beacon")
                            has_beacon = true;
                    }

                    // give spotter a beacon so they can signal
                    if (!has_beacon && tools.ContainsKey("Beacons") && tools["Beacons"].Count > 0)
                    {
                        s.Items.AddTaskItem(tools["Beacons"][0], _t);
                        _t.Location.RemoveItem(tools["Beacons"][0]);
                        has_beacon = true;
                    }

                    if (!has_beacon)
                    {
                        // place survivor back in inactivity state
                        survivors_with_no_tools.Add(s);
                    }
                }
            }

            if (survivors_with_no_tools.Count > 0)
            {
                foreach (Survivor s in survivors_with_no_tools)
                {
                    _t.AssignedSurvivors.Remove(s);
                }

                string tool_str = "flashlight";
                if (_t.GetDynamicVariableObject<string>("attract_option") == "attract_beacon")
                    tool_str = "beacon";

                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(survivors_with_no_tools.ToString() +
                    " could not find a " + tool_str + " and stopped trying to attract survivors. ", _t.Location));
            }
        }
    }

    /// <summary>
    /// Adds only missing keys; on the first turn the saved count is the current adjacent count, so
    /// the first comparison finds no change.
    /// </summary>
    private static void ConfigureSpotVariables(ref Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("last_spotted_zs"))
            _t.Location.CustomValues.Add("last_spotted_zs",
                _t.Location.GetAdjacentZombies(LocationManager.Location.ZombieFilters.All).Count);

        if (!_t.Location.CustomValues.ContainsKey("reporter"))
        {
            _t.Location.CustomValues.Add("reporter", null);
            if (_t.AssignedSurvivors.Count > 0)
                _t.CustomValues["reporter"] = _t.AssignedSurvivors[0];
        }

        if (!_t.Location.CustomValues.ContainsKey("since_last_spot_report"))
            _t.Location.CustomValues.Add("since_last_spot_report", 0);
    }

    /// <summary>
    /// Picks a phrase by count: 0 means none, 1–5 a small number, 6–15 a large mob and above 15 a
    /// horde, so a count of 12 gives the mob sentence.
    /// </summary>
    private static string GetMobSizeString(Task _t, string location_name, string survivor_name, int new_zs)
    {
        int prev_zs = (int)_t.Location.CustomValues["last_spotted_zs"];
        string ret = survivor_name + " reported that ";

        if (new_zs == 0) return ret + "there are no zombies outside the " + location_name.ToLower() + ". ";
        if (new_zs > 0 && new_zs <= 5) return ret + "the " + location_name.ToLower() + " is surrounded by a small number of zombies. ";
        if (new_zs <= 15 && new_zs > 5) return ret + "a large mob of zombies is outside the " + location_name.ToLower() + ". ";
        if (new_zs > 15) return ret + "a horde of zombies completely surrounds the " + location_name.ToLower() + ". ";

        return null;
    }

    /// <summary>
    /// Bands the location's noise: above 10 and below 50 draws zombies, 50 up to 75 is dangerously
    /// loud, 75 and above is extreme, and 10 or less is low. A Fortified or Secured level appends a
    /// dampening sentence.
    /// </summary>
    private static string GetNoiseString(Task _t)
    {
        string ret = null;
        if (_t.Location.Noise > 10 && _t.Location.Noise < 50)
        {
            ret = "the noise level at the " + _t.Location.Name.ToLower() +
                                " is going to draw zombies here. ";
        }
        else if (_t.Location.Noise >= 50 && _t.Location.Noise < 75)
        {
            ret = "the noise level at the " + _t.Location.Name.ToLower() +
                                " is getting dangerously loud. ";
        }
        else if (_t.Location.Noise >= 75)
        {
            ret = "the noise level at the " + _t.Location.Name.ToLower() +
                                " is extreme. It's a beacon for zombies. ";
        }
        else
        {
            ret = "the noise level at the " + _t.Location.Name.ToLower() +
                                " is low. Hopefully zombies won't be interested. ";
        }

        LocationManager.Location.FortificationLevels fort_level = _t.Location.GetFortificationLevel();
        if (fort_level == LocationManager.Location.FortificationLevels.Fortified)
            ret += "The fortifications should dampen the noise. ";
        else if (fort_level == LocationManager.Location.FortificationLevels.Secured)
            ret += "The secured doors and windows should slightly dampen the noise. ";

        return ret;
    }

    /// <summary>
    /// An adj of 0 resets the counter to 0 and any other value is added, so OnTurnTick passes 1 to
    /// count a turn without a report.
    /// </summary>
    private static void AdjustSpotReport(Task _t, int adj)
    {
        if (!_t.Location.CustomValues.ContainsKey("since_last_spot_report"))
            _t.Location.CustomValues.Add("since_last_spot_report", 0);

        int since_last_rep = (int)_t.Location.CustomValues["since_last_spot_report"];

        // 0 means to reset, otherwise adjust by [adj]
        if (adj != 0)
        {
            since_last_rep += adj;
            _t.Location.CustomValues["since_last_spot_report"] = since_last_rep;
        }
        else
        {
            _t.Location.CustomValues["since_last_spot_report"] = 0;
        }
    }

    /// <summary>
    /// Creates the key if needed and overwrites any reporter already stored.
    /// </summary>
    private static void SetReporter(Task _t, Survivor reporter)
    {
        if (!_t.Location.CustomValues.ContainsKey("reporter"))
            _t.Location.CustomValues.Add("reporter", reporter);
        else
        {
            _t.Location.CustomValues["reporter"] = reporter;
        }
    }

    /// <summary>
    /// Scans the location's tool items filtered by the Hidden visibility rule. Each key is created
    /// by its first matching item, so each collection holds at most one item, the [0] that
    /// AssignSpottingTools hands out.
    /// </summary>
    private static Dictionary<string, ItemCollection> GetAttractionTools(LocationManager.Location loc)
    {
        var ret = new Dictionary<string, ItemCollection>();

        foreach (ItemManager.Item item in loc.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Tool).
            GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Hidden))
        {
            if (item.Name.ToLower().Contains("flashlight"))
            {
                if (!ret.ContainsKey("Flashlights"))
                {
                    ret.Add("Flashlights", new ItemCollection());
                    ret["Flashlights"].Add(item);
                }
            }
            else if (item.Name == "Beacon")
            {
                if (!ret.ContainsKey("Beacons"))
                {
                    ret.Add("Beacons", new ItemCollection());
                    ret["Beacons"].Add(item);
                }
            }
        }

        return ret;
    }

    /// <summary>
    /// Checks the timing window of each of three scheduled events held in GameState.Globals through
    /// ConditionsMet. On a hit it adds one random phrase to the location's list and sets that
    /// event's Spotted flag, so later calls reject the event while the flag stays set.
    /// </summary>
    private static void CheckForDilemmaMovement(LocationManager.Location loc)
    {
        if (!loc.CustomValues.ContainsKey("DilemmaMovementReport"))
            loc.CustomValues.Add("DilemmaMovementReport", new List<string>());

        var report = (List<string>)loc.CustomValues["DilemmaMovementReport"];

        string[] lynchmob_reports = new string[] { "saw a group of people in the distance", 
            "heard people whispering somewhere nearby", "saw someone spying on the " + loc.Name.ToLower() };

        int next_visit = (int)GameState.Globals["LynchMob_NextVisit"];
        int visit_hour = (int)GameState.Globals["LynchMob_VisitingHour"];
        var target_loc = (LocationManager.Location)GameState.Globals["LynchMob_TargetLocation"];
        bool spotted = (bool)GameState.Globals["LynchMob_Spotted"];
        bool completed = (bool)GameState.Globals["LynchMob_Completed"];
        if (ConditionsMet(loc, next_visit, visit_hour, target_loc, spotted, completed))
        {
            GameState.Globals["LynchMob_Spotted"] = true;
            report.Add(lynchmob_reports[GameManager.Random.Next(0, lynchmob_reports.Length - 1)]);
        }

        string[] mobydick_reports = new string[] { "heard a roar in the distance", "heard some grunting outside",
            "saw a large shape moving around outside the " + loc.Name.ToLower() };

        next_visit = (int)GameState.Globals["MobyDick_StrikeDelay"];
        visit_hour = (int)GameState.Globals["MobyDick_StrikeHour"];
        target_loc = (LocationManager.Location)GameState.Globals["MobyDick_TargetLocation"];
        spotted = (bool)GameState.Globals["MobyDick_Spotted"];
        completed = (bool)GameState.Globals["MobyDick_Killed"];
        if (ConditionsMet(loc, next_visit, visit_hour, target_loc, spotted, completed))
        {
            report.Add(mobydick_reports[GameManager.Random.Next(0, mobydick_reports.Length - 1)]);
            GameState.Globals["MobyDick_Spotted"] = true;
        }

        string[] girl_scout_reports = new string[] { "saw some people searching a nearby location",
        "heard someone in the distance shout out a name", "heard someone crying in the distance" };

        completed = (bool)GameState.Globals["GirlScoutFamily_Completed"];
        visit_hour = (int)GameState.Globals["GirlScoutFamily_VisitHour"];
        next_visit = (int)GameState.Globals["GirlScoutFamily_VisitDayDelay"];
        target_loc = (LocationManager.Location)GameState.Globals["GirlScoutFamily_TargetLocation"];
        spotted = (bool)GameState.Globals["GirlScoutFamily_Spotted"];
        if (ConditionsMet(loc, next_visit, visit_hour, target_loc, spotted, completed))
        {
            report.Add(girl_scout_reports[GameManager.Random.Next(0, girl_scout_reports.Length - 1)]);
            GameState.Globals["GirlScoutFamily_Spotted"] = true;
        }

        loc.CustomValues["DilemmaMovementReport"] = report;
    }

    /// <summary>
    /// Returns the collected list and stores a fresh empty one, so the caller keeps the returned
    /// list and sightings are not repeated.
    /// </summary>
    private static List<string> GetDilemmaReports(LocationManager.Location loc)
    {
        if (!loc.CustomValues.ContainsKey("DilemmaMovementReport"))
            loc.CustomValues.Add("DilemmaMovementReport", new List<string>());

        var report = (List<string>)loc.CustomValues["DilemmaMovementReport"];
        loc.CustomValues["DilemmaMovementReport"] = new List<string>();
        return report;
    }

    /// <summary>
    /// lead_time is 2, 3 or 4, and the current hour must lie strictly between hour − lead_time and
    /// hour − 1, e.g. hour 20 with lead 4 allows only 17 and 18. When current hour + lead passes
    /// 24, both bounds rise by 24. It also needs the matching location, an event neither spotted
    /// nor completed, and days since the start date equal to day.
    /// </summary>
    private static bool ConditionsMet(LocationManager.Location loc, int day, int hour, LocationManager.Location target_loc,
        bool spotted, bool completed)
    {
        int lead_time = GameManager.Random.Next(2, 5);
        int min_time = hour - lead_time;
        int max_time = hour - 1;
        int current_hour = GameState.Time.Now.Hour;

        if (current_hour + lead_time > 24)
        {
            min_time += 24;
            max_time += 24;
        }

        if (loc == target_loc &&
            completed == false &&
            spotted == false &&
            current_hour < max_time && // one hour prep
            current_hour > min_time)
        {
            if ((GameManager.CurrentDate - GameManager.StartDate).Days == day)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Counts simulation ticks since the last turn tick; GetSimTick reads 0 before the key exists,
    /// and ResetSimTick leaves a missing key absent.
    /// </summary>
    private static void IncSimTick(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("SpotSimTick"))
            _t.Location.CustomValues.Add("SpotSimTick", 0);
        _t.Location.CustomValues["SpotSimTick"] = (int)_t.Location.CustomValues["SpotSimTick"] + 1;
    }

    private static int GetSimTick(Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("SpotSimTick"))
            return (int)_t.Location.CustomValues["SpotSimTick"];

        return 0;
    }

    private static void ResetSimTick(Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("SpotSimTick"))
            _t.Location.CustomValues["SpotSimTick"] = 0;
    }
}
