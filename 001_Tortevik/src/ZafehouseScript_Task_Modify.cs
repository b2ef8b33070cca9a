/*
 * Runs a survivor task that upgrades one unmodified weapon or tool per survivor by feeding it
 * scrap until a progress total reaches 100, then raises one chosen property of the item and
 * renames it. The engine-facing entry points (Initialise, Conditions, DynamicVariable_Custom,
 * OnFirstRun, OnSimulationTick, OnTurnTick, Status) drive private helpers. The helpers keep
 * per-survivor state in task custom values ("!augment_item", "!augment_prop", "!augment_progress",
 * "!remove" and the milestone keys) and per-location state in Location.CustomValues
 * (initialisation messages, the scrap-attempt flag, the furniture scrap log). Simulation ticks
 * gather scrap, demolish furniture for more when none is usable, and complete augments. Turn ticks
 * drop survivors flagged for removal and write throttled progress diary entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;


/// <summary>
/// Static task script with no instance state; everything that must survive between ticks lives in
/// the static tracker field, on the survivors or on the location.
/// </summary>
internal class ZafehouseScript_Task_Modify {

    /// <summary>
    /// Set only in Task_Modify_Conditions and read in Augment_Finalise, so Conditions must have run
    /// for the task before any augment completes.
    /// </summary>
    private static TaskTracker tracker;
    /// <summary>
    /// Key of the running count of finished modifications, incremented once per successful
    /// Augment_Finalise.
    /// </summary>
    private static string tracker_key_modified = "Total modified items";
    /// <summary>
    /// Keys that Task_Modify_Conditions touches with a zero increment, so the counter exists before
    /// anything is modified.
    /// </summary>
    private static string[] initial_tracker_variables = new string[] { tracker_key_modified };
    /// <summary>
    /// Maps each player-facing strategy name to the item property names it covers. It decides which
    /// items count as modifiable, which options the dynamic variable offers, and which property an
    /// augment targets. A property listed under no strategy is never upgraded.
    /// </summary>
    public static Dictionary<string, List<string>> strategy_dict = new Dictionary<string, List<string>>() {
        {
            "Spotting", 
            new List<string>() {
                "SpotBonus"
            }
        },
        {
            "Cleaning", 
            new List<string>() {
                "CleaningBonus"
            }
        },
        {
            "Searching", 
            new List<string>() {
                "SearchBonus"
            }
        },
        {
            "Engineering", 
            new List<string>() {
                "BuildingBonus"
            }
        },
        {
            "Demolition", 
            new List<string>() {
                "DemolitionBonus"
            }
        },
        {
            "Music", 
            new List<string>() {
                "MusicBonus"
            }
        },
        {
            "Cooking", 
            new List<string>() {
                "CookingBonus"
            }
        },
        {
            "Exercising", 
            new List<string>() {
                "ExerciseBonus"
            }
        },
        {
            "Barricading", 
            new List<string>() {
                "BarricadingBonus"
            }
        },
        {
            "Close combat",
            new List<string>() {
                "AccuracyClose",
                "DamageClose"
            }
        },
        {
            "Assault",
            new List<string>() {
                "AccuracyNear",
                "DamageNear"
            }
        },
        {
            "Sniping",
            new List<string>() {
                "AccuracyFar",
                "DamageFar"
            }
        },
        {
            "Defense",
            new List<string>() {
                "RangedProtectionBonus",
                "MeleeProtectionBonus"
            }
        },
        {
            "Condition",
            new List<string>() {
                "ConditionBonus"
            }
        }
    };


    /// <summary>
    /// Fills the engine's task definition through ref parameters: tick interval, survivor
    /// personality and statistic requirements, non-idle status, plus display and knowledge metadata
    /// in extraParameters.
    /// </summary>
    public static void Task_Modify_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters) {

        tickInterval = 20;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.Medium);
        statisticsRequirements = new Survivor.SurvivorStatistics(1, 2, 2, -1);
        isIdleTask = false;

        extraParameters.Add("Gerund", "Modifying items");
        extraParameters.Add("ConditionsText", "Requires an unmodified weapon or tool and scrap materials; furniture can also be converted to scrap.");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
        extraParameters.Add("Knowledge", new Dictionary<string, float>() { { "Engineer", 3.0f } });
    }

    /// <summary>
    /// Refreshes the shared tracker for this task, then allows the task only while the location
    /// holds at least one item that GetModifiableItems accepts.
    /// </summary>
    public static bool Task_Modify_Conditions(ref Task _t) {

        tracker = Trackers.GetTaskTracker(_t);

        foreach (string var in initial_tracker_variables) {
            // An increment of 0 leaves the value unchanged and only guarantees the counter exists
            // in the tracker.
            tracker.IncrementTaskVariable(var, 0);
        }

        if (ZafehouseScript_Task_Modify.GetModifiableItems(_t.Location).Count > 0) {
            return true;
        }

        return false;
    }

    public static string Task_Modify_Status(ref Task _t) {
        // "%modify_type%" is the tag registered in Task_Modify_DynamicVariable_Custom, so the
        // chosen strategy appears in the status line.
        return "Modify item, focusing on %modify_type% capability.";
    }

    /// <summary>
    /// Registers the "modify_type" dynamic variable with a default of "any". A value that is not a
    /// strategy_dict key makes GetTargetProperty choose a strategy at random.
    /// </summary>
    public static void Task_Modify_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject) {
        tag = "modify_type";
        defaultValue = "any";
        defaultObject = "any";

        populator = DynamicVariablePopulator;
        handler = DynamicVariableHandler;
    }

    /// <summary>
    /// Offers "any" plus every strategy available from the location's modifiable items, keyed by
    /// the lower-cased name with the original strategy name as the stored object. Example: an item
    /// with positive AccuracyClose adds the key "close combat" with the value "Close combat".
    /// </summary>
    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options) {
        options.Add("any", "any");
        foreach (string s in ZafehouseScript_Task_Modify.GetPossibleStrategies(ZafehouseScript_Task_Modify.GetModifiableItems(_t.Location))) {
            options.Add(s.ToLower(), s);
        }
    }

    /// <summary>
    /// Converts the selected option's object, a strategy name string, into the lower-cased value
    /// shown for the variable.
    /// </summary>
    public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue) {
        string strategy = (string)data;
        newValue = strategy.ToLower();
    }

    /// <summary>
    /// Milestones in increasing order of completion; none means no milestone applies or nothing new
    /// to report.
    /// </summary>
    private enum modify_progress {
        struggling_to_start,
        getting_started,
        slow_progress,
        halfway,
        getting_there,
        almost,
        none
    }

    /// <summary>
    /// Once per turn: clears the location's scrap-attempt flag, removes survivors flagged
    /// "!remove", writes one throttled progress line per survivor still working, and ends with the
    /// relationship summary for the task.
    /// </summary>
    public static void Task_Modify_OnTurnTick(ref Task _t) {

        EntryBuilder builder = new EntryBuilder(_t.Location);

        // Removing the flag lets OnSimulationTick write the "trying to scrap some furniture"
        // message again, at most once per turn.
        if (_t.Location.CustomValues.ContainsKey("!scrap_gather_attempt")) {
            _t.Location.CustomValues.Remove("!scrap_gather_attempt");
        }


        // ToList copies the survivor list, because survivors are removed from AssignedSurvivors
        // inside the loop.
        foreach (Survivor s in _t.AssignedSurvivors.ToList()) {
            // "!remove" is set in OnSimulationTick when a survivor has neither usable scrap nor
            // furniture to demolish.
            if (s.GetCustomTaskValue<bool>(_t, "!remove", false)) {
                builder.AddString(s.Name + " stopped modifying items - not enough scrap.");
                _t.AssignedSurvivors.Remove(s);
                continue;
            }

            // Progress is out of 100. For example, 60 gives 0.6, which SetMilestone maps to
            // halfway before GetProgressReport decides whether that is new.
            if (s.GetCustomTaskValue<int>(_t, "!augment_progress", 0) < 100) {
                SetMilestone(_t, s, ((float)s.GetCustomTaskValue<int>(_t, "!augment_progress", 0) / 100.0f));
                string progress_report = GetProgressReport(_t, s);
                if (progress_report != null) {
                    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(progress_report, _t.Location));
                }

            }

            // The flag suppresses progress reports only for the first turn after
            // Augment_Initialise picks an item; clearing it here lets later turns report.
            if (s.GetCustomTaskValue<bool>(_t, "!just_started", false)) {
                s.SetCustomTaskValue(_t, "!just_started", false);
            }


        }

        builder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));

        builder.WriteToDiary();

    }

    /// <summary>
    /// One simulation step: claims items for survivors who need one, reports new claims, assigns
    /// the best building tools, then per survivor either adds one piece of scrap to the augment or
    /// scraps furniture to make more. Afterwards it finishes any augment that reached 100 and
    /// writes a scrapping summary. The return value is always false.
    /// </summary>
    public static bool Task_Modify_OnSimulationTick(ref Task _t) {

        // pre-sims
        foreach (Survivor s in _t.AssignedSurvivors.ToList()) {
            // Runs before tool assignment so AssignTools can protect the item now recorded in
            // "!augment_item". It may also remove survivors who find nothing to modify.
            Augment_Initialise(_t, s);
        }

        // first run
        string transition_msg = ZafehouseScript_Task_Modify.GetInitialisationString(_t);
        // Non-null only when Augment_Initialise queued messages this tick; GetInitialisationString
        // consumes them, so each message is written once.
        if (transition_msg != null) {
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(transition_msg + ". ", _t.Location));
        }

        // assign the best modification tool to the modifier
        AssignTools(_t, "BuildingBonus");


        // True if any survivor this tick found too little obvious scrap; it gates the
        // furniture-scrapping message after the loop.
        bool no_scrap = false;

        // Created as false so the cast after the loop never meets a missing key; OnTurnTick
        // removes it again each turn.
        if (!_t.Location.CustomValues.ContainsKey("!scrap_gather_attempt")) {
            _t.Location.CustomValues.Add("!scrap_gather_attempt", false);
        }

        foreach (Survivor s in _t.AssignedSurvivors.ToList()) {

            // ok let's do a simulation!

            TaskCalculator calculator = new TaskCalculator(_t, 90f, 95f, 1f);
            // Working in a factory adds a 0.5 custom modifier to the roll.
            if (_t.Location.LocationType == LocationTypes.Factory) {
                calculator.AddCustomModifier("In a factory", 0.5f);
            }
            calculator.AddSurvivorEffectivenessBonus(s);
            calculator.AddSurvivorToolBonus(s, "BuildingBonus");
            calculator.AddCorpseToRoomRatioModifier(2.5f);
            calculator.AddRelationshipPenalty();

            calculator.OutputRollResultToDebugWindow();

            // check for progress on the modification here

            if (s.GetCustomTaskValue<int>(_t, "!augment_progress", 0) < 100) {

                // Asks for exactly the amount still missing. For example, progress 70 needs 30, so
                // at least 30 utility of obvious scrap must be present or nothing is returned.
                ItemCollection scrap_stuff = GatherScrap(_t, 100 - s.GetCustomTaskValue<int>(_t, "!augment_progress", 0));

                // if we got enough scrap, move on!
                if (scrap_stuff.Count > 0) {
                    // A successful roll consumes only the first scrap item returned, so progress
                    // grows by one item's Utility per survivor per tick even when more scrap is
                    // available.
                    if (calculator.RollAndAdjustRelationshipsOnSurvivor(s, -1f, -1f)) {

                        Item scrap = scrap_stuff[0];

                        // The scrap moves from the location into the survivor's task items, where
                        // Augment_Finalise destroys it when the augment completes.
                        s.Items.AddTaskItem(scrap, _t);
                        _t.Location.RemoveItem(scrap);

                        // get scrap value
                        Item.ScrapProperties scrap_prop = scrap.GetProperty<Item.ScrapProperties>();

                        // Example: progress 70 plus a scrap Utility of 45 gives 115, which passes
                        // the completion check below in this same tick.
                        int new_scrap_total = s.GetCustomTaskValue<int>(_t, "!augment_progress", 0) + scrap_prop.Utility;
                        s.SetCustomTaskValue(_t, "!augment_progress", new_scrap_total);
                    }


                } else {
                    // Without enough scrap the survivor tries demolishing furniture instead; the
                    // scrap produced lands in the location and can be gathered on a later tick.
                    no_scrap = true;

                    // see if there's any furniture that can be scrapped or barricaded
                    if (ItemManager.GetValidBarricadeFurnitureFromLocation(_t.Location).Count > 0) {

                        // let's try it!
                        Item furniture = ItemManager.AttemptDemolitionOfFurnitureItemsForTask(_t, Loudness.High);
                        // On success, the scrapping is logged under the survivor's name for the
                        // summary sentence, and every item produced is added to the location.
                        if (furniture != null) {

                            DebugManager.Log.Write(s.Name + " is scrapping " + furniture.Name, false);

                            AddScrapJob(_t, s.Name, furniture.Name);

                            foreach (Item i in ItemManager.FurnitureToBarricadesAndScrapForTask(furniture, _t).ToList()) {
                                _t.Location.AddItem(i);
                            }

                        } else {
                            DebugManager.Log.Write(s.Name + " tried but failed to scrap some furniture", false);
                        }

                    } else {
                        // Flagged rather than removed immediately; OnTurnTick performs the removal
                        // and writes the reason.
                        s.SetCustomTaskValue(_t, "!remove", true);
                    }



                }

            }



            // check for completion
            if (s.GetCustomTaskValue<int>(_t, "!augment_progress", 0) >= 100) {
                // Null means no property was recorded or the item's value for it was not positive;
                // the survivor's state is reset below either way.
                string augment = Augment_Finalise(_t, s);

                string diary_entry = null;
                if (augment == null) {
                    diary_entry = s.Name + " failed to modify the " + s.GetCustomTaskValue<Item>(_t, "!augment_item", null).Name.ToLower() + ". ";
                    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(diary_entry, _t.Location));
                } else {
                    string mod_prop = ZafehouseScript_Task_Modify.GetModifiedProperty(augment);
                    // GetModifiedProperty returns null for a property missing from
                    // init_modified_properties, so the sentence falls back to a generic word.
                    if (mod_prop == null) { mod_prop = "something"; }

                    string item_name = s.GetCustomTaskValue<Item>(_t, "!augment_item", null).Name;

                    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(s.Name + " created " + HelperFunctions.AorAnWithString(item_name).ToLower() + ". It is now better at " + mod_prop.ToLower() + ". ", _t.Location));
                }

                // Resetting these values lets the next Augment_Initialise pick a fresh item for
                // this survivor.
                s.SetCustomTaskValue(_t, "!augment_item", null);
                s.SetCustomTaskValue(_t, "!augment_progress", 0);
                s.SetCustomTaskValue(_t, "!augment_prop", null);

                ClearLastReportsAndMilestones(_t, s);
            }


        }


        // from both the search and the augment
        string scrap_gather_string = ZafehouseScript_Task_Modify.GetScrapJobs(_t);

        // Writing the summary also deletes the scrap log, so each demolition is reported only
        // once.
        if (scrap_gather_string != null) {

            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(scrap_gather_string, _t.Location));
            _t.Location.CustomValues.Remove("modification_scrap_tracker");

        } else if (_t.AssignedSurvivors.Count > 0) {
            // Written at most once per turn, and only when no demolition was logged this tick but
            // some survivor lacked scrap.
            if (no_scrap && !(bool)_t.Location.CustomValues["!scrap_gather_attempt"]) {
                string diary_entry = _t.AssignedSurvivors.ToString() + " " + _t.AssignedSurvivors.IsAre().ToLower() + " trying to scrap some furniture. ";
                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(diary_entry, _t.Location));
                _t.Location.CustomValues["!scrap_gather_attempt"] = true;
            }


        }

        return false;
    }

    /// <summary>
    /// On the first run, claims an item for each assigned survivor and equips tools, the same
    /// pre-simulation steps OnSimulationTick repeats every tick.
    /// </summary>
    public static void Task_Modify_OnFirstRun(ref Task _t) {

        // pre-sims
        foreach (Survivor s in _t.AssignedSurvivors.ToList()) {
            Augment_Initialise(_t, s);

        }

        // first run
        // assign the best modification tool to the modifier
        AssignTools(_t, "BuildingBonus");
    }

    // sets up the augmentation
    private static void Augment_Initialise(Task _t, Survivor s) {

        // check if this survivor already has an item being augmented

        if (s.CustomTaskValueExists(_t, "!augment_item") && s.GetCustomTaskValue<Item>(_t, "!augment_item", null) != null) {
            // An item no longer among the survivor's items is forgotten, so a new one is chosen
            // below.
            Item augment_item = s.GetCustomTaskValue<Item>(_t, "!augment_item", null);
            if (!s.Items.Contains(augment_item)) {
                s.SetCustomTaskValue(_t, "!augment_item", null);
            }

        }

        // Ends false only if no unmodified candidate was found; the survivor is then removed from
        // the task.
        bool valid_item_found = false;

        // if not...
        if (!s.CustomTaskValueExists(_t, "!augment_item") || s.GetCustomTaskValue<Item>(_t, "!augment_item", null) == null) {

            // get the preferred augment type from the dynamic variable
            string mod_strategy = _t.GetDynamicVariableObject<string>("modify_type");

            // get the specific modifiable property according to the strategy

            string target_property = GetTargetProperty(_t, mod_strategy);

            // get a list of valid weapons and tools

            ItemCollection all_modifiables = GetModifiableItems(_t.Location);
            // Weapons are checked first, then tools, so the first unmodified match in this order
            // is claimed.
            ItemCollection weapons = all_modifiables.GetItemsOfType(Item.GameItemTypes.Weapon, true);
            ItemCollection tools = all_modifiables.GetItemsOfType(Item.GameItemTypes.Tool);

            // add the items in order
            ItemCollection valid_modifiables = new ItemCollection();
            // Tools are matched against both weapon and tool properties, so a tool can appear in
            // the list twice; the loop still claims only one item.
            valid_modifiables.AddRange(weapons.GetItemsWithPositiveProperty(Item.GameItemTypes.Weapon, target_property));
            valid_modifiables.AddRange(tools.GetItemsWithPositiveProperty(Item.GameItemTypes.Weapon, target_property));
            valid_modifiables.AddRange(tools.GetItemsWithPositiveProperty(Item.GameItemTypes.Tool, target_property));


            // choose the first available
            foreach (Item item in valid_modifiables) {
                // The first unmodified item is moved from the location into the survivor's task
                // items. Progress starts at 0 and the target property is stored for
                // Augment_Finalise.
                if (item != null && !item.Modified) {
                    s.SetCustomTaskValue(_t, "!augment_item", item);
                    s.SetCustomTaskValue(_t, "!augment_prop", target_property);

                    s.Items.AddTaskItem(item, _t);
                    _t.Location.RemoveItem(item);

                    s.SetCustomTaskValue(_t, "!remove", false);

                    s.SetCustomTaskValue(_t, "!augment_progress", 0);
                    valid_item_found = true;

                    // The message is queued on the location, not written now; OnSimulationTick
                    // joins all queued messages into one diary entry.
                    ZafehouseScript_Task_Modify.AddToInitialisationString(_t, s.Name + " is modifying " + HelperFunctions.AorAnWithString(item.Name).ToLower());

                    s.SetCustomTaskValue(_t, "!just_started", true);


                    break;
                } else {
                    valid_item_found = false;
                }
            }

        } else {
            // A survivor already holding an augment item keeps it, so the strategy is not
            // re-evaluated mid-modification.
            valid_item_found = true;
        }

        if (!valid_item_found) {
            DebugManager.Log.Write("Removing (no item available) " + s.Name, false);
            ZafehouseScript_Task_Modify.AddToInitialisationString(_t, s.Name + " could not find an item to modify");
            // The survivor is removed straight from AssignedSurvivors, which is why the callers
            // iterate over copies.
            _t.AssignedSurvivors.Remove(s);
        }

        return;
    }

    // applies the completed augment
    private static string Augment_Finalise(Task _t, Survivor s) {

        ItemCollection bits_of_scrap = s.Items.GetItemsOfType(Item.GameItemTypes.Scrap);

        foreach (Item i in bits_of_scrap) {
            // All scrap the survivor carries is destroyed, not only the scrap added for this
            // augment.
            i.Destroy();
        }

        Item augment_item = s.GetCustomTaskValue<Item>(_t, "!augment_item", null);

        // get tool value
        float tool_sum = 0.0f;
        // Only tools held by the survivor count, normally the ones AssignTools equipped with
        // BuildingBonus.
        foreach (Item tool in s.Items.GetItemsOfType(Item.GameItemTypes.Tool)) {
            Item.ToolProperties tp = tool.GetProperty<Item.ToolProperties>();
            tool_sum += tp.BuildingBonus;
        }

        List<ValueList<string, int>> mod_values = GetModifiableItemValues(augment_item);
        string mod_prop = s.GetCustomTaskValue<string>(_t, "!augment_prop", null);

        if (mod_prop == null) {
            return null;
        }

        int amount_added = 0;
        int max_added = 40;

        foreach (ValueList<string, int> v in mod_values) {
            for (int i = 0; i < v.Count; i++) {
                if (v.Keys[i] == mod_prop) {

                    if (v[i] > 0) {
                        int base_amount = (int)Math.Ceiling(0.5f * v[i]);
                        // Example: value 10, tool sum 8, effectiveness 1.0 gives base 5 and extra
                        // 5 + 4 = 9, under the cap of 40, so the property becomes 19.
                        int extra_amount = base_amount + (int)Math.Ceiling(tool_sum * (0.5f) * TaskManager.CalculateSurvivorEffectivenessForTask(_t, s));
                        amount_added = Math.Min(extra_amount, max_added);

                        v[i] = v[i] + amount_added;

                        // The whole value list is written back, so the change only takes effect
                        // through SetValueList.
                        ZafehouseScript_Task_Modify.SetValueList(augment_item, v);


                    } else {
                        return null;
                    }
                }
            }
        }


        // The prefix depends on the amount added relative to the 40 cap; both the singular and the
        // plural name get it before the lower-cased old name.
        string enhanced_name = HelperFunctions.GetModifiedItemPrefix(augment_item, mod_prop, amount_added, max_added, true);
        augment_item.Name = enhanced_name + " " + augment_item.Name.ToLower();
        augment_item.PluralName = enhanced_name + " " + augment_item.PluralName.ToLower();
        // Modified items are excluded by GetModifiableItems and Augment_Initialise, so an item is
        // upgraded at most once.
        augment_item.Modified = true;

        tracker.IncrementTaskVariable("Modified item: " + augment_item.Name);
        tracker.IncrementTaskVariable(tracker_key_modified);

        s.Items.RemoveTaskItem(augment_item);

        // cleanup
        s.CustomValues.Remove("!augment_prop");
        s.CustomValues.Remove("!augment_item");

        // Releases every remaining task item, such as tools, after the augment item itself has
        // been released.
        foreach (Item i in s.Items.ToList()) {
            if (i.IsTaskItem) {
                s.Items.RemoveTaskItem(i);
            }
        }

        if (mod_prop == null) {
            DebugManager.Log.Write("Null property found: " + augment_item.Name + " | " + s.Name, false);
        }

        return mod_prop;

    }


    /// <summary>
    /// Equips each survivor with the tool that has the best value for tool_property, passing the
    /// item being modified as one to keep.
    /// </summary>
    private static void AssignTools(Task _t, string tool_property) {
        foreach (Survivor s in _t.AssignedSurvivors) {
            // assigns the most useful tool for the primary engineer
            ItemCollection items_to_keep = new ItemCollection();

            // keep the item being modified no matter what
            items_to_keep.Add(s.GetCustomTaskValue<Item>(_t, "!augment_item", null));

            s.AssignItemWithBestProperty(_t, Item.GameItemTypes.Tool, tool_property, items_to_keep, Loudness.High);
        }
    }

    /// <summary>
    /// Returns all obvious scrap with nonzero Utility when their total reaches required_scrap,
    /// otherwise an empty collection. Example: need 40 with scrap of 25 and 20 gives 45, so both
    /// are returned; with only 25 the result is empty.
    /// </summary>
    private static ItemCollection GatherScrap(Task _t, int required_scrap) {
        // gets uncontained scrap
        ItemCollection job_scrap = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Scrap).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

        int scrap_sum = 0;

        foreach (Item i in job_scrap.ToList()) {
            Item.ScrapProperties scrap = i.GetProperty<Item.ScrapProperties>();
            if (scrap.Utility == 0) {
                job_scrap.Remove(i);
            } else if (scrap.Utility > 0) {
                scrap_sum += scrap.Utility;
            }
        }

        // When required_scrap is 0 or less the check passes even with no scrap.
        if (scrap_sum >= required_scrap) {
            return job_scrap;
        }

        // if there's no scrap, return an empty arraylist
        job_scrap.Clear();
        return job_scrap;

    }

    /// <summary>
    /// Only the primary type's properties are written back. A value list read from the other type
    /// on a dual-type item is applied to the primary type's properties.
    /// </summary>
    private static void SetValueList(Item item, ValueList<string, int> valueList) {

        if (item.PrimaryItemType == Item.GameItemTypes.Tool) {
            item.GetProperty<Item.ToolProperties>().SetAllPropertyValues(valueList);
        } else if (item.PrimaryItemType == Item.GameItemTypes.Weapon) {
            item.GetProperty<Item.WeaponProperties>().SetAllPropertyValues(valueList);
        }

    }

    /// <summary>
    /// Queues a message in a location-level list, created on first use, for GetInitialisationString
    /// to join and consume.
    /// </summary>
    private static void AddToInitialisationString(Task _t, string entry) {

        if (!_t.Location.CustomValues.ContainsKey("location_initialisation_string")) {
            _t.Location.CustomValues.Add("location_initialisation_string", new List<string>());
        }

        ((List<string>)_t.Location.CustomValues["location_initialisation_string"]).Add(entry);

    }

    /// <summary>
    /// Returns the queued messages as one sentence and deletes the list, or null when nothing is
    /// queued.
    /// </summary>
    private static string GetInitialisationString(Task _t) {

        if (_t.Location.CustomValues.ContainsKey("location_initialisation_string")) {
            List<string> strings = (List<string>)_t.Location.CustomValues["location_initialisation_string"];
            if (strings.Count > 0) {
                _t.Location.CustomValues.Remove("location_initialisation_string");
                return ZafehouseScript_Task_Modify.GetStringSeq(strings);
            }
        }

        return null;
    }

    /// <summary>
    /// Joins strings with commas and a final " and ". For example, ["A", "B", "C"] becomes "A, B
    /// and C". With num at 0 the caller's list elements are rewritten in place; a positive num
    /// first copies the first num entries with GetRange.
    /// </summary>
    public static string GetStringSeq(List<string> str_list, int num = 0) {

        if (num > 0) {
            str_list = str_list.GetRange(0, num);
        }


        for (int i = 0; i < str_list.Count; i++) {
            if (i == str_list.Count - 2) {
                str_list[i] = str_list[i] + " and ";
            } else if (i < str_list.Count - 2) {
                str_list[i] = str_list[i] + ", ";
            }
        }

        string joint_string = "";
        foreach (string s in str_list) {
            joint_string += s;
        }

        return joint_string;
    }

    /// <summary>
    /// Diary phrases for each upgradable property; the keys mirror the property names used in
    /// strategy_dict.
    /// </summary>
    private static Dictionary<string, string> init_modified_properties = new Dictionary<string, string>() {
        {"SpotBonus", "spotting zombies"},
        {"CleaningBonus", "cleaning up corpses"},
        {"SearchBonus", "searching locations"},
        {"BuildingBonus", "modifying items and making devices"},
        {"DemolitionBonus", "turning furniture into barricades and scrap"},
        {"CookingBonus", "preparing meals"},
        {"BarricadingBonus", "building barricades"},
        {"MusicBonus", "playing music"},
        {"ExerciseBonus", "exercising"},
        {"AccuracyFar", "shooting over a long distance"},
        {"DamageFar", "shooting over a long distance"},
        {"AccuracyNear", "assaulting and breaching locations"},
        {"DamageNear", "assaulting and breaching locations"},
        {"AccuracyClose", "close quarters combat"},
        {"DamageClose", "close quarters combat"},
        {"RangedProtectionBonus", "protecting someone from ranged weapon attacks"},
        {"MeleeProtectionBonus", "protecting someone from melee attacks"},
        {"ConditionBonus", "withstanding attacks"},
    };

    /// <summary>
    /// Returns the phrase for a property name, or null when it is unknown.
    /// </summary>
    public static string GetModifiedProperty(string prop) {
        if (init_modified_properties.ContainsKey(prop)) {
            return init_modified_properties[prop];
        } else {
            return null;
        }

    }

    /// <summary>
    /// Keeps obvious, unmodified weapons and tools with at least one positive property listed in
    /// strategy_dict. It orders weapons before tools and shuffles randomly within each group, so
    /// repeated calls can return a different order.
    /// </summary>
    public static ItemCollection GetModifiableItems(Location loc) {
        List<Item.GameItemTypes> modifiable_types = new List<Item.GameItemTypes>() {
            Item.GameItemTypes.Weapon,
            Item.GameItemTypes.Tool
        };

        ItemCollection item_collection = new ItemCollection(loc.GetAllItems()
            .Where(item => item.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious &&
                           modifiable_types.Contains(item.PrimaryItemType) && !item.Modified &&
                           CheckForModifiableItemValues(item, strategy_dict)
                  )
            .OrderBy(item => modifiable_types.IndexOf(item.PrimaryItemType))
            .ThenBy(item => GameManager.Random.NextDouble())
        );

        return item_collection;
    }

    /// <summary>
    /// Collects the distinct strategy names covering any positive, listed property of the given
    /// items, in the order found. An item with positive AccuracyClose and DamageClose yields "Close
    /// combat" once.
    /// </summary>
    public static List<string> GetPossibleStrategies(ItemCollection modifiable_items) {

        List<string> strategies = new List<string>();

        foreach (Item item in modifiable_items) {

            List<ValueList<string, int>> item_list = GetModifiableItemValues(item);

            foreach (ValueList<string, int> vl in item_list) {

                for (int i = 0; i < vl.Count; i++) {
                    if (vl[i] > 0 && IsModifiableProperty(vl.Keys[i], strategy_dict)) {
                        string strat = GetTargetStrategy(vl.Keys[i]);
                        if (!strategies.Contains(strat) && strat != null) {
                            strategies.Add(strat);
                        }
                    }

                }
            }

        }

        return strategies;
    }

    /// <summary>
    /// Returns up to two value lists: weapon properties if the item is a weapon, then tool
    /// properties if it is a tool. It returns an empty list for neither.
    /// </summary>
    public static List<ValueList<string, int>> GetModifiableItemValues(Item item) {

        List<ValueList<string, int>> all_properties = new List<ValueList<string, int>>();

        if (item.ItemTypes.Contains(Item.GameItemTypes.Weapon)) {
            all_properties.Add(item.GetProperty<Item.WeaponProperties>().GetAllPropertyValues());
        }
        if (item.ItemTypes.Contains(Item.GameItemTypes.Tool)) {
            all_properties.Add(item.GetProperty<Item.ToolProperties>().GetAllPropertyValues());
        }


        return all_properties;

    }

    /// <summary>
    /// True as soon as any listed property has a positive value on any of the item's value lists.
    /// </summary>
    public static bool CheckForModifiableItemValues(Item item, Dictionary<string, List<string>> strategy_dict) {
        List<ValueList<string, int>> all_properties = ZafehouseScript_Task_Modify.GetModifiableItemValues(item);

        foreach (ValueList<string, int> vList in all_properties) {
            foreach (string prop in vList.Keys) {
                if (vList[prop] > 0 && ZafehouseScript_Task_Modify.IsModifiableProperty(prop, strategy_dict)) {
                    return true;
                }
            }
        }
        return false;
    }

    /// <summary>
    /// Checks every strategy's property list, so a property counts if any strategy names it.
    /// </summary>
    private static bool IsModifiableProperty(string property, Dictionary<string, List<string>> strategy_dict) {
        foreach (KeyValuePair<string, List<string>> kp in strategy_dict) {
            if (kp.Value.Contains(property)) {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Returns the first strategy in dictionary order whose list contains the property, or null.
    /// </summary>
    private static string GetTargetStrategy(string property) {
        foreach (KeyValuePair<string, List<string>> kp in strategy_dict) {
            string strategy = kp.Key;
            List<string> property_list = kp.Value;
            if (property_list.Contains(property)) {
                return strategy;
            }
        }
        return null;
    }

    /// <summary>
    /// Uses the given strategy when it is a strategy_dict key. Otherwise, as with "any", it draws
    /// one from the location's possible strategies and returns null when there are none. A property
    /// is then drawn at random from that strategy's list.
    /// </summary>
    public static string GetTargetProperty(Task _t, string modification_strategy) {

        if (!strategy_dict.ContainsKey(modification_strategy)) {
            // pick one from the list

            List<string> modifications = ZafehouseScript_Task_Modify.GetPossibleStrategies(ZafehouseScript_Task_Modify.GetModifiableItems(_t.Location));

            if (modifications.Count == 0 || modifications == null) { return null; }

            modification_strategy = modifications[GameManager.Random.Next(0, modifications.Count - 1)];

        }

        List<string> modifiable_properties = strategy_dict[modification_strategy];

        string target_property = modifiable_properties[GameManager.Random.Next(0, modifiable_properties.Count - 1)];

        return target_property;

    }

    /// <summary>
    /// Appends the furniture name under the survivor's name in a location-level log, creating the
    /// log and the entry on first use.
    /// </summary>
    private static void AddScrapJob(Task _t, string s_name, string furniture) {

        if (!_t.Location.CustomValues.ContainsKey("modification_scrap_tracker")) {
            _t.Location.CustomValues.Add("modification_scrap_tracker", new Dictionary<string, List<string>>());
        }

        Dictionary<string, List<string>> tracker = (Dictionary<string, List<string>>)_t.Location.CustomValues["modification_scrap_tracker"];

        if (!tracker.ContainsKey(s_name)) {
            tracker.Add(s_name, new List<string>());
        }

        tracker[s_name].Add(furniture);

    }

    /// <summary>
    /// Builds one sentence from the scrap log, with survivor names joined by GetStringSeq and all
    /// furniture names joined after them. Example: two survivors scrapping a table, then a chair
    /// and a desk, give "X and Y turned a table, chair and desk into scrap."
    /// </summary>
    private static string GetScrapJobs(Task _t) {

        if (!_t.Location.CustomValues.ContainsKey("modification_scrap_tracker")) { return null; }

        Dictionary<string, List<string>> tracker = (Dictionary<string, List<string>>)_t.Location.CustomValues["modification_scrap_tracker"];

        if (tracker.Count == 0) { return null; }

        List<string> names = new List<string>();
        foreach (string s in tracker.Keys) {
            names.Add(s);
        }

        List<string> furniture = new List<string>();
        foreach (string n in names) {
            foreach (string f in tracker[n]) {
                furniture.Add(f);
            }
        }

        string furniture_list = GetStringSeq(names);

        string scrap_text = furniture_list + " turned a " + GetStringSeq(furniture).ToLower() + " into scrap.";

        return scrap_text;
    }

    /// <summary>
    /// Maps a 0–1 fraction to a milestone using strict thresholds. Exactly 0 is
    /// struggling_to_start, while values above 0 up to 0.1 stay none.
    /// </summary>
    private static void SetMilestone(Task _t, Survivor s, float progress) {
        modify_progress prog = modify_progress.none;

        if (progress > 0.9f) {
            prog = modify_progress.almost;
        } else if (progress > 0.75f) {
            prog = modify_progress.getting_there;
        } else if (progress > 0.5f) {
            prog = modify_progress.halfway;
        } else if (progress > 0.3f) {
            prog = modify_progress.slow_progress;
        } else if (progress > 0.1f) {
            prog = modify_progress.getting_started;
        } else if (progress == 0) {
            prog = modify_progress.struggling_to_start;
        }

        s.SetCustomTaskValue(_t, "!modify_progress", prog);
    }

    private static void SetLastReport(Task _t, Survivor s, modify_progress report) {
        s.SetCustomTaskValue(_t, "!modify_progress_last_report", report);
    }

    /// <summary>
    /// Removes the milestone, the last report and the quiet-turn counter, so the next augment
    /// starts reporting from scratch.
    /// </summary>
    private static void ClearLastReportsAndMilestones(Task _t, Survivor s) {
        if (s.CustomTaskValueExists(_t, "!modify_progress")) {
            s.CustomValues.Remove("!modify_progress");
        }

        if (s.CustomTaskValueExists(_t, "!modify_progress_last_report")) {
            s.CustomValues.Remove("!modify_progress_last_report");
        }

        if (s.CustomTaskValueExists(_t, "!struggle_factor")) {
            s.CustomValues.Remove("!struggle_factor");
        }
    }

    /// <summary>
    /// Returns the current milestone only when it differs from the last one reported, recording it
    /// as reported. Otherwise it returns none, so each milestone is announced once.
    /// </summary>
    private static modify_progress LatestProgressReport(Task _t, Survivor s) {

        modify_progress current_progress = modify_progress.none;
        if (s.CustomTaskValueExists(_t, "!modify_progress")) {
            current_progress = s.GetCustomTaskValue<modify_progress>(_t, "!modify_progress", modify_progress.none);
        }

        modify_progress last_report = modify_progress.none;
        if (s.CustomTaskValueExists(_t, "!modify_progress_last_report")) {
            last_report = s.GetCustomTaskValue<modify_progress>(_t, "!modify_progress_last_report", modify_progress.none);
        }

        if (current_progress == modify_progress.none || current_progress == last_report) {
            return modify_progress.none;
        } else if (current_progress != last_report) {
            SetLastReport(_t, s, current_progress);
            return current_progress;
        } else {
            return modify_progress.none;
        }
    }

    /// <summary>
    /// Returns a progress line for a survivor with a claimed item, except on the turn the item was
    /// claimed. It returns a milestone sentence when a new milestone is reached. When nothing
    /// changed, it returns a stall notice every third quiet turn: the counter goes 0 to 1 to 2, and
    /// at 2 it emits the notice and resets.
    /// </summary>
    private static string GetProgressReport(Task _t, Survivor s) {

        if (!s.CustomTaskValueExists(_t, "!augment_item")) {
            return null;
        }
        if (s.GetCustomTaskValue<Item>(_t, "!augment_item", null) == null) {
            return null;
        }

        if (s.GetCustomTaskValue<bool>(_t, "!just_started", false)) {
            return null;
        }

        string item_name = s.GetCustomTaskValue<Item>(_t, "!augment_item", null).Name.ToLower();

        Dictionary<modify_progress, string> progress_report = new Dictionary<modify_progress, string>() {
            {modify_progress.almost, "has almost finished modifying the " + item_name + ". "},
            {modify_progress.getting_there, "is making good progress on the modifications to the " + item_name + ". " },
            {modify_progress.halfway, "is halfway through modifying the " + item_name + ". "},
            {modify_progress.slow_progress, "has made some progress on the modifications to the " + item_name + ". "},
            {modify_progress.getting_started, "has barely made any progress on the modifications to the " + item_name + ". "},
            {modify_progress.struggling_to_start, "is still getting started on the " + item_name + ". "}
        };

        modify_progress latest_progress = LatestProgressReport(_t, s);

        if (latest_progress == modify_progress.none) {
            
            string progress_report_entry = null;
            int struggle_factor = s.GetCustomTaskValue<int>(_t, "!struggle_factor", 0);

            if (struggle_factor == 2) {
                progress_report_entry = "It's been a couple of hours since " + s.Name + " made progress on the modifications to the " + item_name + ". ";
                s.SetCustomTaskValue(_t, "!struggle_factor", 0);
            } else {
                s.SetCustomTaskValue(_t, "!struggle_factor", struggle_factor + 1);
            }

            return progress_report_entry;

        } else {
            if (progress_report.ContainsKey(latest_progress)) {
                return s.Name + " " + progress_report[latest_progress];
            } else {
                // Falls back to the enum name for a milestone without a phrase in the table above.
                return latest_progress.ToString();
            }

        }
    }

}
