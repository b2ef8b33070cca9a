using System.Collections.Generic;
using System.Linq;

internal class ZafehouseScript_Task_MakeTraps
{
    enum ProgressStates { NONE, SOME, FINISHED }

    /// <summary>
    /// Tracked task variables, shared through the Trackers class.
    /// </summary>
    private static TaskTracker tracker;
    private static string tracker_key_traps_set_exp = "Experimental traps set";
    private static string tracker_key_traps_set_reg = "Regular traps set";
    private static string tracker_key_traps_set_out = "Outdoor traps set";
    //Initial variables to set to 0 if the key does not already exist
    private static string[] initial_tracker_variables = new string[]
    {
        tracker_key_traps_set_exp,
        tracker_key_traps_set_reg,
        tracker_key_traps_set_out
    };

    /// <summary>
    /// Sets initial values for a task (ie. time it takes, skill and personality requirements), can also add extra values specific to this task in the extraParameters dictionary.
    /// </summary>
    /// <param name="tickInterval">Time in minutes between Task_X_OnTurnTick being called</param>
    /// <param name="personalityRequirements">Bias towards/against survivors with certain RIASEC personality traits (one Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority per trait, in the order R, I, A, S, E, C)</param>
    /// <param name="statisticsRequirements">Bias towards/against survivors with certain stats (use like: new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, 2, 2, -1, null))</param>
    /// <param name="isIdleTask">Is task a default idle task?</param>
    /// <param name="extraParameters">Dictionary<string:object> containing any exta values specific to this task (Gerund, ConditionsText, ExertionLevel)</param>
    public static void Task_MakeTraps_Initialise(ref int tickInterval, ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref System.Collections.Generic.Dictionary<string, object> extraParameters)
    {
        //How often OnTickTurn is called in minutes (i.e. the "pace" of the task)
        tickInterval = 5;

        //Personality bias, use with [new SurvivorPersonality()]
        personalityRequirements = new Tortevik.SurvivorManager.SurvivorPersonality( // R, I, A, S, E, C 
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.None,
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High,
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High,
                                                                                      Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High);

        //Statistics bias, use with [new SurvivorStatistics()]
        statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, 2, 2, -1, null);

        //Is task a default idle task?
        isIdleTask = false;

        //Extra task parameters
        extraParameters.Add("Gerund", "Making traps");
        extraParameters.Add("ConditionsText", "Requires a free trap slot and scrap; furniture may be converted to scrap.");
        extraParameters.Add("ExertionLevel", Tortevik.SurvivorManager.Survivor.ExertionLevels.Large);
    }

    /// <summary>
    /// Checks if a task has its conditions met. The task is only allowed to be set if the conditions are met.
    /// </summary>
    /// <param name="_t">The task the conditions are being checked for.</param>
    /// <returns>Boolean stating whether the task conditions are met or not.</returns>
    public static bool Task_MakeTraps_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t); 
        //Initialise unset tracked variables to 0
        foreach(var key in initial_tracker_variables)
            tracker.IncrementTaskVariable(key, 0);

        Tortevik.ItemManager.ItemCollection seen_items = _t.Location.GetAllItems().GetItemsOfVisibility(Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious),
            scraps = seen_items.GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Scrap, false),
            furniture = seen_items.GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Furniture, false);
        int num_scrap_furniture = scraps.Count + furniture.Count;

        //First condition: The location must be investigated (survivors hold it)
        if (_t.Location.DiscoveryState == Tortevik.LocationManager.DiscoveryStates.Investigated)
            //Second condition: There must be some seen scrap or furniture to build traps from
     
                if (num_scrap_furniture > 0)
                {
                    if (RoomSlotsAvailable(_t) != null || OutdoorSlotsAvailable(_t.Location))
                        return true;
                }
        return false;
    }

    /// <summary>
    /// Sets the status text for this task.
    /// </summary>
    /// <param name="_t">The task the message is being created for.</param>
    /// <returns>A string describing what action is in progress.</returns>
    public static string Task_MakeTraps_Status(ref Tortevik.TaskManager.Task _t)
    {
        return "Make %trap_type%.";
    }

    /// <summary>
    /// Sets up the dynamic variable used by this task.
    /// </summary>
    /// <param name="tag">the Tag the variable should be referenced by (i.e. %tag%)</param>
    /// <param name="handler">A Dynamic option handler method to handle the value of the dynamic variable.</param>
    /// <param name="populator">A Dynamic option populator method to give the player a choice of variables.</param>
    /// <param name="defaultValue">Default value of dynamic variable if not set.</param>
    /// <param name="defaultObject">Optional default object related to dynamic variable.</param>
    public static void Task_MakeTraps_DynamicVariable_Custom(ref string tag, ref Tortevik.TaskManager.Task.DynamicOption handler, ref Tortevik.TaskManager.Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
        tag = "trap_type"; //tag to reference the variable by i.e. %my_tag%
        defaultValue = "traps"; //default value
        defaultObject = "traps"; //default object as well as the print value

        //Bind handlers
        populator = new Tortevik.TaskManager.Task.DynamicOptionPopulator(DynamicVariablePopulator);
        handler = new Tortevik.TaskManager.Task.DynamicOption(DynamicVariableHandler);
    }

    /// <summary>
    /// Populates dynamic variables with values, all values need to be key as the printed value and value as the object returned to dynamic variable handler.
    /// </summary>
    /// <param name="_t">The task that is assigning/setting px a value to a dynmaic variable.</param>
    /// <param name="options">Dictionary of options that need to be appended to. Format is <printed text : object to be received>.</param>
    public static void DynamicVariablePopulator(ref Tortevik.TaskManager.Task _t, ref System.Collections.Generic.Dictionary<string, object> options)
    {
        if (RoomSlotsAvailable(_t) != null)
        {
            options.Add("regular traps", "regular traps");
            options.Add("experimental traps", "experimental traps");
        }
        if (OutdoorSlotsAvailable(_t.Location))
        {
            options.Add("outdoor traps", "outdoor traps");
        }
    }

    /// <summary>
    /// Turns the object chosen in the DynamicVariablePopulator into the printed value.
    /// </summary>
    /// <param name="_t">The task that is assigning/setting px a value to a dynmaic variable.</param>
    /// <param name="data">The data the initial populator method returned.</param>
    /// <param name="newValue">The text to be printed in a report.</param>
    public static void DynamicVariableHandler(ref Tortevik.TaskManager.Task _t, ref object data, ref string newValue)
    {
        string var_param = (string)data;
        newValue = var_param;
    }


    /// <summary>
    /// Called by task manager every _t.TickInterval minutes to write the turn's report.
    /// </summary>
    /// <param name="_t">The task the messages are being created for.</param>
    public static void Task_MakeTraps_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
        string trap_type = _t.GetDynamicVariableObject<string>("trap_type");
        EntryBuilder entBuilder = new EntryBuilder(_t.Location);

        // Describe progress every even hour
        if (Tortevik.GameManager.CurrentDate.Hour % 2 == 0)
        {
            var progress = GetTickProgress(_t);
            if (_t.AssignedSurvivors.Count > 0)
            {
                if (progress == ProgressStates.NONE)
                {
                    entBuilder.AddString(_t.AssignedSurvivors.ToString() + " didn't make any progress on " + _t.AssignedSurvivors.HisHerTheir().ToLower() + " trap. ");
                }
                else if (progress == ProgressStates.SOME)
                {
                    entBuilder.AddString(_t.AssignedSurvivors.ToString() + " made some progress on " + _t.AssignedSurvivors.HisHerTheir().ToLower() + " trap. ");
                }
            }

            ResetTickProgress(_t);
        }

        if (RoomSlotsAvailable(_t) == null && !OutdoorSlotsAvailable(_t.Location))
        {
            entBuilder.AddString("The location is now fully trapped.");
            _t.AssignedSurvivors.Clear();
        }
        else if ((trap_type == "regular traps" || trap_type == "experimental traps") && RoomSlotsAvailable(_t) == null)
        {
            //If a room cannot be found, the last room has been trapped in this turn
            entBuilder.AddString("The interior is now fully trapped.");
            _t.AssignedSurvivors.Clear();
        }
        else if (trap_type == "outdoor traps" && !OutdoorSlotsAvailable(_t.Location))
        {
            //If a space cannot be found, the last space has been trapped in this turn
            entBuilder.AddString("The exterior is now fully trapped.");
            _t.AssignedSurvivors.Clear();
        }
        else
        {
            Tortevik.SurvivorManager.SurvivorCollection removed_survivors = new Tortevik.SurvivorManager.SurvivorCollection();

            //Survivors who found neither scrap nor furniture stop working on this task
            foreach (var s in _t.AssignedSurvivors.ToList())
                if (s.GetCustomTaskValue<bool>(_t, "!remove", false))
                {
                    removed_survivors.Add(s);
                    _t.AssignedSurvivors.Remove(s);
                }

            if (removed_survivors.Count > 0)
                entBuilder.AddString(removed_survivors.ToString() + " couldn't find any scrap so " + removed_survivors.HeSheThey().ToLower() + " stopped making traps. ");
        }

        //Add any assignation changes
        entBuilder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        entBuilder.AddString(TaskRelationshipReporter.ModifyTaskDifficulty(_t, "trap_task_difficulty_modifier"));
        entBuilder.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None);

        ResetTickProgress(_t);
    }

    /// <summary>
    /// Called by task manager every frame to calculate all task events.
    /// </summary>
    /// <param name="_t">The task being updated.</param>
    /// <returns>True if task is completed, false otherwise.</returns>
    public static bool Task_MakeTraps_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        string trap_type = _t.GetDynamicVariableObject<string>("trap_type");

        //If no trap type was chosen, pick the first option available
        if (trap_type == "traps")
        {
            List<string> trap_onlys = new List<string>();

            if (RoomSlotsAvailable(_t) != null)
            {
                trap_onlys.Add("regular traps");
                trap_onlys.Add("experimental traps");
            }
            else if (OutdoorSlotsAvailable(_t.Location))
            {
                trap_onlys.Add("outdoor traps");
            }

            if (trap_onlys.Count == 0)
                return false;

            _t.SetDynamicVariableObject("trap_type", trap_onlys[0]);
        }

        if (trap_type == "regular traps" || trap_type == "experimental traps")
        {
            //If there are no available slots, stop
            if (RoomSlotsAvailable(_t) == null)
            {
                return false;
            }
        }
        else if (trap_type == "outdoor traps" && !OutdoorSlotsAvailable(_t.Location))
        {
            //If there are no available slots, stop
            return false;
        }
        AssignTools(_t, "BuildingBonus");

        //Designate a trap
        if (TrapProgress(_t) == 0)
            DesignateTrap(_t);

        //Any modifiers to chance of success
        float baseDifficulty = 80.0f;

        //Outdoor traps only progress every third tick
        if (trap_type == "outdoor traps" && Tortevik.GameManager.CurrentDate.Minute % (_t.TickInterval * 3) != 0)
            return false;

        //Best progress made this tick
        ProgressStates progress_made = ProgressStates.NONE;

        foreach (var s in _t.AssignedSurvivors.ToList())
        {
            TaskCalculator roller = new TaskCalculator(_t, baseDifficulty, 95f, 1f);

            if (_t.Location.LocationType == Tortevik.LocationManager.LocationTypes.Factory)
                roller.AddCustomModifier("In a factory", 0.5f);

            roller.AddSurvivorEffectivenessBonus(s, 0f);
            roller.AddSurvivorToolBonus(s, "BuildingBonus", 1f);
            roller.AddCorpseToRoomRatioModifier(2.5f);
            roller.AddRelationshipPenalty(0.5f);
            roller.OutputRollResultToDebugWindow(false);

            //How well planning went compared to expectation (previous turn)
            float overAll = GetTaskDifficultyModifier(_t);
            if(overAll != 0.0f)
            {
                if (overAll < 0.8f)
                    overAll = 0.8f;
                else if (overAll > 1.2f)
                    overAll = 1.2f;

                roller.AddCustomModifier("Planning modifier", overAll);
            }

            bool did_make_progress = false;

            //Only while the trap is unfinished
            if (TrapProgress(_t) < 100 )
            {
                if (trap_type == "regular traps" || trap_type == "experimental traps")
                {
                    if (RoomSlotsAvailable(_t) != null)
                        did_make_progress = true;
                }
                else if (trap_type == "outdoor traps" && OutdoorSlotsAvailable(_t.Location))
                {
                    did_make_progress = true;
                }
            }

            if (did_make_progress)
            {
                //Setting a trap
                Tortevik.ItemManager.ItemCollection scraps = GatherScrap(_t, 100 - TrapProgress(_t));
                if (scraps.Count > 0)
                {
                    bool success = roller.RollAndAdjustRelationships(-1f, -1f);

                    if (success)
                    {
                        Tortevik.ItemManager.Item scrap = scraps[0];
                        s.Items.AddTaskItem(scrap, _t);
                        _t.Location.RemoveItem(scrap);
                        Tortevik.ItemManager.Item.ScrapProperties sp = scrap.GetProperty<Tortevik.ItemManager.Item.ScrapProperties>();
                        _t.Location.CustomValues["!trap"] = (int)_t.Location.CustomValues["!trap"] + sp.Utility;
                        progress_made = ProgressStates.SOME;
                    }
                }
                else //Making a scrap
                    CreateScrap(_t, s);
            }

            //Create a trap finished?
            if ((int)_t.Location.CustomValues["!trap"] >= 100)
            {
                Tortevik.AudioManager.Play("amb_11_trap", Tortevik.AudioManager.VolumeLevels.Medium, true, false, false);

                string new_trap = SetTrap(_t);
                progress_made = ProgressStates.FINISHED;

                Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(new_trap, _t.Location, Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None));

                //Clear any trap progress for any other surviors who are making this trap. The first one to finish a trap will "win"
                ClearTrap(_t);
            }
        }

        if (progress_made > GetTickProgress(_t))
            SetTickProgress(_t, progress_made);

        //Finished trapping is calculated in the next turn tick (so that a report can be given)
        return false;
    }

    /// <summary>
    /// Called when a task is first set or when it is reloaded in a savegame.
    /// </summary>
    /// <param name="_t">The task being reloaded.</param>
    public static void Task_MakeTraps_OnFirstRun(ref Tortevik.TaskManager.Task _t)
    {
        AssignTools(_t, "BuildingBonus");
    }

    private static void AssignTools(Tortevik.TaskManager.Task _t, string tool_property)
    {
        foreach(var s in _t.AssignedSurvivors)
                s.AssignItemWithBestProperty(_t, Tortevik.ItemManager.Item.GameItemTypes.Tool, tool_property, Tortevik.MapManager.Loudness.High);
    }

    /// <summary>
    /// Gathers the seen scrap at the location, or none if there is not enough of it.
    /// </summary>
    /// <param name="_t">Task that wants to use a scrap.</param>
    /// <param name="required_scrap">Amount of utility scrap that should have.</param>
    /// <returns>An item collection containg all the scrap for use in creating other items.</returns>
    private static Tortevik.ItemManager.ItemCollection GatherScrap(Tortevik.TaskManager.Task _t, int required_scrap)
    {
        Tortevik.ItemManager.ItemCollection scraps = _t.Location.GetAllItems().GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Scrap, false).GetItemsOfVisibility(Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);
        int found_scrap = 0;

        foreach(var i in scraps.ToList())
        {
            Tortevik.ItemManager.Item.ScrapProperties scrap = i.GetProperty<Tortevik.ItemManager.Item.ScrapProperties>();
           
            if (scrap.Utility == 0)
                scraps.Remove(i);
            else if (scrap.Utility > 0)
                found_scrap += scrap.Utility;
        }

        if (found_scrap < required_scrap)
            scraps.Clear();
       
        return scraps;
    }

    /// <summary>
    /// Creates scrap from one furniture, makes the survivor stop making traps if furniture not possible.
    /// </summary>
    /// <param name="_t">Task this will be used for.</param>
    /// <param name="s">Survivor</param>
    private static void CreateScrap(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.Survivor s)
    {
        if (_t.Location.GetAllItems().GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Furniture, false).GetItemsOfVisibility(Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).Count > 0)
        {
            //Get a piece of furniture
            Tortevik.ItemManager.Item furniture = Tortevik.ItemManager.AttemptDemolitionOfFurnitureItemsForTask(_t, Tortevik.MapManager.Loudness.High);
            if (furniture != null)
            {
                Tortevik.DebugManager.Log.Write("Scrapping " + furniture.Name, false);

                //Convert into scrap
                foreach (Tortevik.ItemManager.Item scrap in Tortevik.ItemManager.FurnitureToBarricadesAndScrapForTask(furniture, _t).ToList())
                {
                    _t.Location.AddItem(scrap);
                }
            }
        }
        else
            s.SetCustomTaskValue(_t, "!remove", true);
    }

    /// <summary>
    /// Finds a room with a free trap slot.
    /// </summary>
    /// <param name="_t">Task (to access LocationManager.Location object)</param>
    /// <returns>Either null for no free room or an actual Room object</returns>
    private static Tortevik.LocationManager.Location.Room RoomSlotsAvailable(Tortevik.TaskManager.Task _t)
    {
        foreach (Tortevik.LocationManager.Location.Room r in _t.Location.Rooms)
            if (r.ActiveTraps.Count < r.MaximumTraps)
                return r;
        return null;
    }

    /// <summary>
    /// Finds free areas
    /// </summary>
    /// <param name="loc">Location to check for free outdoor trap slots</param>
    /// <returns>True if another outdoor trap can be set</returns>
    private static bool OutdoorSlotsAvailable(Tortevik.LocationManager.Location loc)
    {
        if (OutdoorTrapHelper.GetTrapsAtLocation(loc).Count < OutdoorTrapHelper.GetMaxOutdoorTrapCount(loc))
            return true;
        return false;
    }

    /// <summary>
    /// Designates a trap in the custom values
    /// </summary>
    /// <param name="_t"></param>
    private static void DesignateTrap(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!trap"))
            _t.Location.CustomValues.Add("!trap", 1);
        else
            _t.Location.CustomValues["!trap"] = 1;
    }

    private static void ClearTrap(Tortevik.TaskManager.Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("!trap"))
            _t.Location.CustomValues["!trap"] = 0;
    }

    private static int TrapProgress(Tortevik.TaskManager.Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("!trap"))
            return (int)_t.Location.CustomValues["!trap"];
        return 0;
    }

    /// <summary>
    /// Returns string that can be shown in status screen and also creates
    /// the trap by add the trap type to the location room.
    /// </summary>
    /// <param name="_t">Active task.</param>
    /// <returns>String contaning trap type created.</returns>
    private static string SetTrap(Tortevik.TaskManager.Task _t)
    {
        string trap_type = _t.GetDynamicVariableObject<string>("trap_type");
        Tortevik.LocationManager.Location.Room slot = RoomSlotsAvailable(_t);

        float total_effectiveness = _t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(_t);
        float effectiveness = total_effectiveness / _t.AssignedSurvivors.Count;
        string trap_name = "";

        Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.None;
        Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.None;
        int use = 1;

        if (trap_type == "regular traps" || trap_type == "outdoor traps")
        {
            //set status based on effectiveness
            if (effectiveness < 0.3f)
            {
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Low;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slight;
            }
            else if (effectiveness < 0.6f)
            {
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Low;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slow;
            }
            else if (effectiveness < 0.8f)
            {
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Medium;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.VerySlow;
            }
            else
            {
                use += 1;
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.High;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Immobile;
            }

            //Tracking
            if (trap_type == "regular traps")
                tracker.IncrementTaskVariable(tracker_key_traps_set_reg, 1);
            else
                tracker.IncrementTaskVariable(tracker_key_traps_set_out, 1);
        }
        else if (trap_type == "experimental traps")
        {
            //Squaring lowers weaker results, the random factor makes the outcome less predictable
            effectiveness = (effectiveness * effectiveness) * (Tortevik.GameManager.Random.Next(50, 150) / 100f);
            if (effectiveness < 0.3f)
            {
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Low;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slight;
            }
            else if (effectiveness < 0.6f)
            {
                use += Tortevik.GameManager.Random.Next(1, 10);
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slow;
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Low;
            }
            else if (effectiveness < 1)
            {
                use += Tortevik.GameManager.Random.Next(5, 10);
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Medium;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.VerySlow;
            }
            else
            {
                use += Tortevik.GameManager.Random.Next(10, 20);
                dmg = Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.High;
                slowdown = Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Immobile;
            }

            trap_name = "Experimental ";
            tracker.IncrementTaskVariable(tracker_key_traps_set_exp, 1);
        }

        trap_name = trap_name + GetDamageTrapName(dmg) + " and " + GetImmobiliserTrapName(slowdown);

        int tool_bonus = _t.AssignedSurvivors.GetAllTotalItemBonusesForProperty(Tortevik.ItemManager.Item.GameItemTypes.Tool, "BuildingBonus");
        //A chance for 2 x or 3 x the strikes handled depending on tools used
        use += use * (int)System.Math.Ceiling((float)(tool_bonus / 50f));

        //Strikes
        bool best_is_num = false;
        int more_than_fifty = 50 + _t.Location.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.All).Count;
        int outdoor_strikes = Tortevik.GameManager.Random.Next(5, 10);
        if (Tortevik.GameManager.Random.Next(1, 100) < more_than_fifty)
        {
            best_is_num = true;
            if (trap_type == "outdoor traps")
            {
                use *= 5;
                Tortevik.LocationManager.Location.Room.Trap outdoor_trap = OutdoorTrapHelper.CreateTrap(dmg, slowdown, use, outdoor_strikes, trap_name);
                OutdoorTrapHelper.SetOutdoorTrap(_t.Location, outdoor_trap);
            }
            else
            {
                slot.AddNewTrap(dmg, slowdown, use, 1, trap_name);
            }
        }
        else if (trap_type == "outdoor traps")
        {
            Tortevik.LocationManager.Location.Room.Trap outdoor_trap = OutdoorTrapHelper.CreateTrap(dmg, slowdown, outdoor_strikes, use, trap_name);
            OutdoorTrapHelper.SetOutdoorTrap(_t.Location, outdoor_trap);
        }
        else
        {
            slot.AddNewTrap(dmg, slowdown, 1, use, trap_name);
        }

        string aorAn = HelperFunctions.AorAn(trap_name);
        string out_status = "";
        if (trap_type != "outdoor traps")
            out_status += aorAn + " " + trap_name.ToLower() + " trap has been set in the " + slot.Name.ToLower() + ". ";
        else
            out_status += aorAn + " " + trap_name.ToLower() + " trap has been set outside the " + _t.Location.Name.ToLower() + ". ";

        if (trap_type == "outdoor traps")
        {
            out_status += "It deals a " + dmg.ToString().ToLower() + " amount of damage and ";
            out_status += "will " + GetSpeedString(slowdown) + ". ";
            if (best_is_num == true)
                out_status += "It can strike " + use + " targets at once " + "and has " + outdoor_strikes + " uses. ";
            else
                out_status += "It can strike " + outdoor_strikes + " targets at once " + "and has " + use + " uses. ";
        }
        else
        {
            out_status += "It deals a " + dmg.ToString().ToLower() + " amount of damage and ";
            out_status += "will " + GetSpeedString(slowdown) + ". ";
            out_status += "It ";

            if (best_is_num == true)
            {
                string pluralize = "target";
                if (use > 1)
                    pluralize = "targets";
                out_status += "can strike " + use + " " + pluralize + " at once. ";
            }
            else
            {
                string pluralize = "use";
                if (use > 1)
                    pluralize = "uses";
                out_status += "has " + use + " " + pluralize + ". ";
            }
        }

        AddToFinishedTrapsString(_t, out_status);
        return out_status;
    }

    private static void AddToFinishedTraps(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!finished_traps"))
            _t.Location.CustomValues.Add("!finished_traps", 0);
        _t.Location.CustomValues["!finished_traps"] = (int)_t.Location.CustomValues["!finished_traps"] + 1;
    }

    private static void AddToFinishedTrapsString(Tortevik.TaskManager.Task _t, string trap_string)
    {
        if (!_t.Location.CustomValues.ContainsKey("!finished_trap_string"))
            _t.Location.CustomValues.Add("!finished_trap_string", new List<string>());
        ((List<string>)_t.Location.CustomValues["!finished_trap_string"]).Add(trap_string);

        AddToFinishedTraps(_t);
    }

    private static string GetDamageTrapName(Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude damage)
    {
        var trap_names = new System.Collections.Generic.Dictionary<Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude, string[]>() {
            { Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Low, new string[] {
                "Cutlery",
                "Block",
                "Firework"
            } },
            { Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.Medium, new string[] {
                "Knife",
                "Nail",
                "Glass",
                "Boiling oil",
                "Stake"
            } },
            { Tortevik.LocationManager.Location.Room.Trap.TrapDamageMagnitude.High, new string[] {
                "Spike",
                "Guillotine"
            } }
        };
        return trap_names[damage][Tortevik.GameManager.Random.Next(trap_names[damage].Length - 1)];
    }

    private static string GetImmobiliserTrapName(Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude slowdown)
    {
        var trap_names = new System.Collections.Generic.Dictionary<Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude, string[]>() {
            { Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slight, new string[] {
                "Fishing line",
                "Blanket",
                "Glue"
            } },
            { Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slow, new string[] {
                "Net",
                "Rope"
            } },
            { Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.VerySlow, new string[] {
                "Clamp",
                "Piano wire",
                "Chain"
            } },
            { Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Immobile, new string[] {
                "Cage"
            } }
        };
        return trap_names[slowdown][Tortevik.GameManager.Random.Next(trap_names[slowdown].Length - 1)];
    }

    private static string GetSpeedString(Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude slowdown)
    {
        var slowdownStr = new System.Collections.Generic.Dictionary<Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude, string>() {
            {Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slight, "slightly slow a zombie down"},
            {Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Slow, "slow a zombie down"},
            {Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.VerySlow, "considerably slow a zombie down"},
            {Tortevik.LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude.Immobile, "make a zombie immobile"},
        };
        return slowdownStr[slowdown];
    }

    private static float GetTaskDifficultyModifier(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("trap_task_difficulty_modifier"))
            return 0.0f;

        float uses = ((float[])_t.Location.CustomValues["trap_task_difficulty_modifier"])[1];
        float modif = ((float[])_t.Location.CustomValues["trap_task_difficulty_modifier"])[0];

        if (uses == 0)
            modif = 0.0f;
        else
            --uses; //Only "use up" when there were uses left, 0 uses means the return value is wasted/sentinel value

        ((float[])_t.Location.CustomValues["trap_task_difficulty_modifier"])[1] = uses;
        ((float[])_t.Location.CustomValues["trap_task_difficulty_modifier"])[0] = modif;

        return modif;
    }

    /// <summary>
    /// Sets progress ticks for whether a survivor managed to make a trap or not.
    /// </summary>
    /// <param name="_t"></param>
    /// <param name="progressMade"></param>
    private static void SetTickProgress(Tortevik.TaskManager.Task _t, ProgressStates progressMade)
    {
        if (!_t.Location.CustomValues.ContainsKey("trap_task_tick_report_progress"))
            _t.Location.CustomValues["trap_task_tick_report_progress"] = ProgressStates.NONE;
        _t.Location.CustomValues["trap_task_tick_report_progress"] = progressMade;
    }

    /// <summary>
    /// Returns the progress made since the last reset
    /// </summary>
    /// <param name="_t"></param>
    /// <returns></returns>
    private static ProgressStates GetTickProgress(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("trap_task_tick_report_progress"))
            _t.Location.CustomValues["trap_task_tick_report_progress"] = ProgressStates.NONE;

        return (ProgressStates)_t.Location.CustomValues["trap_task_tick_report_progress"];
    }

    /// <summary>
    /// Removes the progress label from location custom values
    /// </summary>
    /// <param name="_t"></param>
    private static void ResetTickProgress(Tortevik.TaskManager.Task _t)
    {
        _t.Location.CustomValues.Remove("trap_task_tick_report_progress");
    }
}
