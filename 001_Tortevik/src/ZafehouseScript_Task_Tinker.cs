/*
 * Runs a tinkering task in which a survivor at a cleared room takes an unmodified tool or weapon
 * and permanently raises, or sometimes cuts, one of its bonus properties. Task_Tinker_Conditions
 * gates the task and refreshes the room's counts of items that can be tinkered with.
 * Task_Tinker_OnSimulationTick adds progress for each survivor on successful rolls.
 * Task_Tinker_OnTurnTick finishes any survivor who reaches 100: it picks an item, applies the
 * change, writes a diary entry and releases them. State lives in the survivor's custom task values
 * ("!augment_item", "!augment_progress", "!remove"), in the location's CustomValues and in the
 * static tracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;

class ZafehouseScript_Task_Tinker
{

    /// <summary>
    /// Shared by every tinker task. It is set in Task_Tinker_Conditions and later read by
    /// Augment_Finalise, so the conditions check must run before finalising, as
    /// Task_Tinker_OnTurnTick ensures.
    /// </summary>
    static TaskTracker tracker;

    /// <summary>
    /// Skill groups mapped to the item property names that tinkering may change. Only the lists are
    /// read (through IsModifiableProperty), so a property outside every list is never picked, even
    /// when its value is positive.
    /// </summary>
    static Dictionary<string, List<String>> tinker_property_dict = new Dictionary<string,List<string>>
    {
        {"Spotting", new List<string>{ "SpotBonus" } },
        {"Cleaning", new List<string>{ "CleaningBonus" } },
        {"Searching", new List<string>{ "SearchBonus" } },
        {"Engineering", new List<string>{ "BuildingBonus" } },
        {"Demolition", new List<string>{ "DemolitionBonus" } },
        {"Music", new List<string>{ "MusicBonus" } },
        {"Cooking", new List<string>{ "CookingBonus" } },
        {"Exercising", new List<string>{ "ExerciseBonus" } },
        {"Barricading", new List<string>{ "BarricadingBonus" } },
        {"Close combat", new List<string>{ "AccuracyClose", "DamageClose" } },
        {"Assault", new List<string>{ "AccuracyNear", "DamageNear" } },
        {"Sniping", new List<string>{ "AccuracyFar", "DamageFar" } },
        {"Defense", new List<string>{ "RangedProtectionBonus", "MeleeProtectionBonus" } },
        {"Condition", new List<string>{ "ConditionBonus" } }
    };

    /// <summary>
    /// Fills the task definition through its ref parameters.
    /// </summary>
    public static void Task_Tinker_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 15;

        personalityRequirements = new SurvivorPersonality(

            SurvivorPersonality.RIASECPriority.Low,
            SurvivorPersonality.RIASECPriority.None,
            SurvivorPersonality.RIASECPriority.High,
            SurvivorPersonality.RIASECPriority.High,
            SurvivorPersonality.RIASECPriority.Medium,
            SurvivorPersonality.RIASECPriority.High
        );

        statisticsRequirements = new Survivor.SurvivorStatistics(

            -1,
            2,
            1,
            -1
        );

        isIdleTask = true;

        // Dictionary.Add throws if either key is already present, so extraParameters must arrive
        // without them.
        extraParameters.Add("Gerund", "Tinkering");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Moderate);

    }

    /// <summary>
    /// Counts the obvious, unmodified weapons and tools in the task's room that have at least one
    /// positive, listed property. It stores the counts under "weapons" and "tools" in the
    /// location's CustomValues, where Task_Tinker_Conditions reads them straight back.
    /// </summary>
    private static void ConfigureTaskVariables(ref Task _t)
    {
        ItemCollection weapon_ic_aggregate = new ItemCollection();
        foreach (Item item in _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Item.GameItemTypes.Weapon, true))
        {
            // GetRandomAugmentableProperty shuffles, but whether it returns null does not depend
            // on the order, so this is a fixed yes/no test for a property that can be changed.
            if (item.Modified == false && GetRandomAugmentableProperty(item) != null)
            {
                weapon_ic_aggregate.Add(item);
            }
        }

        ItemCollection tool_ic_aggregate = new ItemCollection();
        foreach (Item item in _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Item.GameItemTypes.Tool, false))
        {
            if (item.Modified == false && GetRandomAugmentableProperty(item) != null)
            {
                tool_ic_aggregate.Add(item);
            }
        }

        int weapons = weapon_ic_aggregate.Count;
        int tools = tool_ic_aggregate.Count;

        // Adds the key on first use and overwrites it afterwards, so the count always reflects the
        // latest scan.
        if (!_t.Location.CustomValues.ContainsKey("weapons"))
        {
            _t.Location.CustomValues.Add("weapons", weapons);
        }
        else
        {
            _t.Location.CustomValues["weapons"] = weapons;
        }

        if (!_t.Location.CustomValues.ContainsKey("tools"))
        {
            _t.Location.CustomValues.Add("tools", tools);
        }
        else
        {
            _t.Location.CustomValues["tools"] = tools;
        }

    }


    public static bool Task_Tinker_Conditions(ref Task _t)
    {
        // if there are no weapons or tools to tinker on, do not assign

        if (_t.Location != null)
        {
            // Only the first active task named "Tinker" is checked, and that may be this task
            // itself. If it already has two or more survivors, the task is refused. Otherwise the
            // loop stops at that task.
            foreach (Task t in _t.Location.ActiveTasks)
            {
                if (t.Name == "Tinker")
                {
                    if (t.AssignedSurvivors.Count > 1)
                    {
                        return false;
                    }
                    else
                    {
                        break;
                    }
                }
            }
        }

        // Each call rescans the room, so items taken or modified since the last tick drop out of
        // the counts.
        tracker = Trackers.GetTaskTracker(_t);
        ConfigureTaskVariables(ref _t);

        int weapons = (int)_t.Location.CustomValues["weapons"];
        int tools = (int)_t.Location.CustomValues["tools"];

        // perform the cleared, no zombies in the room check
        if (_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated && _t.Location.GetZombieCount() == 0)
        {
            // Requires an investigated room with no zombies and at least one candidate item. For
            // example, 0 weapons and 2 tools passes, but 0 and 0 does not.
            if (weapons > 0 || tools > 0)
            {
                return true;
            }
        }

        return false;
    }

    public static string Task_Tinker_Status(ref Task _t)
    {
        return "Tinker.";
    }

    /// <summary>
    /// Handles completion for each turn. The survivor list is copied with ToList because survivors
    /// are removed from it during the loop.
    /// </summary>
    public static void Task_Tinker_OnTurnTick(ref Task _t)
    {

        // When the task no longer qualifies, every survivor is released at once and the loop below
        // has nothing to visit.
        if (!Task_Tinker_Conditions(ref _t))
        {
            _t.AssignedSurvivors.Clear();
        }

        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            if (s.Dead)
            {
                continue;
            }

            // Survivors flagged with "!remove" leave the task without finishing.
            // Augment_Initialise resets this flag to false when it picks an item.
            if (s.GetCustomTaskValue(_t, "!remove", false) == true)
            {
                _t.AssignedSurvivors.Remove(s);
                continue;
            }
            // Augment_Initialise is only reached once progress hits 100, thanks to short-circuit
            // evaluation. So the item is chosen at completion, not when work starts. If no item is
            // found, Augment_Initialise has already removed the survivor and this branch is
            // skipped.
            if (s.GetCustomTaskValue(_t, "!augment_progress", 0) >= 100 && Augment_Initialise(_t, s) == true)
            {
                // The item's name is read before Augment_Finalise renames it, so the diary names
                // the unmodified item.
                string prop = s.GetCustomTaskValue(_t, "!augment_item", (Item)null).Name;
                float buildingBonus = 0f;
                foreach (Item item in s.Items.GetItemsOfType(Item.GameItemTypes.Tool, false))
                {
                    Item.ToolProperties tp = item.GetProperty<Item.ToolProperties>();
                    buildingBonus += tp.BuildingBonus;
                }
                string[] finalise_data = Augment_Finalise(_t, s);
                // A missing property becomes a placeholder. GetModifiedPropertyAsString does not
                // recognise it and turns it into "something" in the diary text.
                if (finalise_data[0] == null)
                {
                    finalise_data[0] = "<<<PROPERTY NOT FOUND>>>";
                }

                string diaryEntry = s.Name + " has tinkered with a " + prop.ToLower() + ". ";
                string after = finalise_data[1];

                // Anything other than "better" is reported as the worse outcome.
                if (after == "better")
                {
                    diaryEntry += s.HeShe() + " hopes it will be better at " + GetModifiedPropertyAsString(finalise_data[0]).ToLower() + ". ";
                }
                else
                {
                    diaryEntry += "Unfortunately, " + s.HeShe().ToLower() + " made it less effective at " + GetModifiedPropertyAsString(finalise_data[0]).ToLower() + ". ";
                }

                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(diaryEntry, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));

                // A finished survivor leaves the task, so each assignment changes at most one
                // item.
                _t.AssignedSurvivors.Remove(s);

            }

        }

    }

    /// <summary>
    /// Rolls once for each assigned survivor and builds progress in the survivor's
    /// "!augment_progress" value.
    /// </summary>
    public static bool Task_Tinker_OnSimulationTick(ref Task _t)
    {
        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            // A room in a factory adds a custom modifier of 0.5. The effect of the constructor
            // arguments and of the corpse modifier depends on TaskCalculator.
            TaskCalculator tc = new TaskCalculator(_t, 50, 95, 1f);
            tc.AddCorpseToRoomRatioModifier(2.5f);
            if (_t.Location.LocationType == LocationManager.LocationTypes.Factory)
            {
                tc.AddCustomModifier("In a factory", 0.5f);
            }
            tc.AddSurvivorEffectivenessBonus(s, 0);
            bool roll = tc.Roll();

            // Progress stops rising once it reaches 100 but can overshoot. For example, 95 plus a
            // gain of 10 gives 105, which still meets the check in OnTurnTick.
            if (roll && s.GetCustomTaskValue(_t, "!augment_progress", 0) < 100)
            {
                int j = s.GetCustomTaskValue(_t, "!augment_progress", 0);
                // Each success adds 5 times the effectiveness rounded up, and never less than 5.
                // Effectiveness 0.4 gives 5, 1.3 gives 10 and 2.0 gives 10. At an effectiveness of
                // 1 or below, a survivor needs 20 successful rolls.
                j += 5 * (int)Math.Max(1, Math.Ceiling(TaskManager.CalculateSurvivorEffectivenessForTask(_t, s)));
                s.SetCustomTaskValue(_t, "!augment_progress", j);
            }

            DebugManager.Log.Write(s.Name + "'s tinker progress: " + s.GetCustomTaskValue(_t, "!augment_progress", 0), false);
        }
        return false;
    }

    public static void Task_Tinker_OnFirstRun(ref Task _t)
    {
    }

    /// <summary>
    /// Ensures the survivor has an item to tinker with and returns whether one is held. If one was
    /// stored earlier, the survivor keeps it.
    /// </summary>
    static bool Augment_Initialise(Task _t, Survivor s)
    {
        bool finished = false;

        if (!s.CustomTaskValueExists(_t, "!augment_item"))
        {

            // select a tool or weapon to tinker with
            ItemCollection ic_aggregate = new ItemCollection();
            ic_aggregate.AddRange(_t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Tool, false).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious));
            ic_aggregate.AddRange(_t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Weapon, false).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious));
            // Shuffling before the first-match scan means a random eligible tool or weapon is
            // taken, not always the first one listed.
            GameManager.Functions.ShuffleList(ref ic_aggregate);

            foreach (Item item in ic_aggregate)
            {
                // The same test as in ConfigureTaskVariables, so a room counted as having
                // candidates normally yields an item here.
                if (item != null && GetRandomAugmentableProperty(item) != null && item.Modified == false)
                {
                    s.SetCustomTaskValue(_t, "!augment_item", item);
                    // The item moves from the room into the survivor's task items, so other
                    // tinkerers and later scans of the room cannot pick it. Progress is reset to 0
                    // here, but finalising follows in the same turn tick.
                    s.Items.AddTaskItem(item, _t);
                    _t.Location.RemoveItem(item);
                    s.SetCustomTaskValue(_t, "!remove", false);
                    s.SetCustomTaskValue(_t, "!augment_progress", 0);
                    finished = true;
                    break;
                }
                else
                {
                    finished = false;
                }
            }
        }
        else
        {
            finished = true;
        }

        // With no candidate, the survivor is dropped and a message is queued in the location's
        // initialisation list for GetInitialisationString.
        if (!finished)
        {
            DebugManager.Log.Write("Removing " + s.Name, false);
            AddToInitialisationString(_t, s.Name + " felt like tinkering but could not find anything to tinker with");
            _t.AssignedSurvivors.Remove(s);
        }

        return finished;
    }

    /// <summary>
    /// Applies the change to the stored item and returns two entries: the property that changed,
    /// which may be null, and "better" or "worse". It also renames the item, marks it Modified and
    /// takes it back from the survivor.
    /// </summary>
    static string[] Augment_Finalise(Task _t, Survivor s)
    {
        Item item = s.GetCustomTaskValue(_t, "!augment_item", (Item)null);
        ValueList<string, int> vl = GetValueList(item);
        string affected = GetRandomAugmentableProperty(item);
        bool better = true;
        int lucky_bonus = 0;
        float blunder_multiplier = 1f;
        int max_modifier = 70;
        int final_benefit = 0;

        // A draw of 0 is a blunder. With System.Random's exclusive upper bound, that is one draw
        // in nine.
        if (GameManager.Random.Next(0, 9) == 0)
        {
            better = false;

            float blunder_cap = 0.5f;

            // The multiplier ranges from 0 to 0.99 and is capped at 0.5, so a blunder keeps at
            // most half the value, rounded up. A draw of 12 gives 0.12, so a value of 10 becomes
            // ceil(1.2) = 2. A draw of 73 gives 0.5, so 10 becomes 5.
            blunder_multiplier = Math.Min(GameManager.Random.Next(0, 100) / 100f, blunder_cap);

        }
        else
        {
            // The lucky bonus is a draw of 20 to 39 scaled by effectiveness and rounded up, with a
            // minimum of 1. Only final_benefit, which is passed to the name prefix, is capped at
            // 70. The bonus added to the property is not capped.
            lucky_bonus = Math.Max(1, (int)Math.Ceiling(GameManager.Random.Next(20, 40) * TaskManager.CalculateSurvivorEffectivenessForTask(_t, s)));
            final_benefit += Math.Min(lucky_bonus, max_modifier);
        }

        DebugManager.Log.Write("Bonuses: " + lucky_bonus + " Final_benefit: " + final_benefit + " Prop: " + affected, false);

        // Do the buffing or nerfing
        for (int i = 0; i < vl.Count; i++)
        {
            // Only entries named by the chosen property change. Every other value is written back
            // as it was.
            if (vl.Keys[i] == affected)
            {
                if (better == true)
                {
                    // An improvement adds half the value, rounded up, plus the lucky bonus. For
                    // example, a value of 10 with a bonus of 36 gives 10 + 5 + 36 = 51.
                    int wildcard = (int)Math.Ceiling(0.5 * vl[i]);
                    vl[i] = vl[i] + wildcard + lucky_bonus;
                }
                else
                {
                    vl[i] = (int)Math.Ceiling(vl[i] * blunder_multiplier);
                }
            }
        }

        SetValueList(item, vl);

        // Announce modification
        string name_prefix = HelperFunctions.GetModifiedItemPrefix(item, affected, final_benefit, max_modifier, better);

        // The prefix goes in front of the lower-cased name, and the diary uses the lower-cased
        // name it read before this step.
        item.Name = name_prefix + " " + item.Name.ToLower();
        item.PluralName = name_prefix + " " + item.PluralName.ToLower();
        // Setting Modified stops the item from being counted or chosen again by
        // ConfigureTaskVariables and Augment_Initialise.
        item.Modified = true;
        s.Items.RemoveTaskItem(item);

        if (affected == null)
        {
            DebugManager.Log.Write("Null property found: " + item.Name + " | " + s.Name, false);
        }

        string better_str = "better";
        if (!better)
        {
            better_str = "worse";
        }

        // Improvements are tallied by the item's new name, and blunders under one shared counter.
        if (better)
        {
            tracker.IncrementTaskVariable("Tinkered: " + item.Name, 1);
        }
        else
        {
            tracker.IncrementTaskVariable("Dud items", 1);
        }

        string[] return_arr = new string[] { affected, better_str };

        return return_arr;
    }

    /// <summary>
    /// For each assigned survivor, builds a collection holding that survivor's chosen item and
    /// passes it to AssignItemWithBestProperty, along with the tool property to rank by.
    /// </summary>
    static void AssignTools(Task _t, string tool_property)
    {
        foreach (Survivor s in _t.AssignedSurvivors)
        {
            ItemCollection ic = new ItemCollection();
            ic.Add(s.GetCustomTaskValue(_t, "!augment_item", (Item)null));
            s.AssignItemWithBestProperty(_t, Item.GameItemTypes.Tool, tool_property, ic);
        }
    }

    /// <summary>
    /// Returns the room's obvious scrap if its total utility reaches required_scrap, and an empty
    /// collection otherwise. Items with zero utility are always dropped from the result.
    /// </summary>
    static ItemCollection GatherScrap(Task _t, int required_scrap)
    {
        ItemCollection scrap = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Scrap, false).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

        int amount_of_scrap_found = 0;

        foreach (Item item in scrap.ToList())
        {
            Item.ScrapProperties sp = item.GetProperty<Item.ScrapProperties>();

            // Utilities 3, 0 and 4 with a requirement of 6 drop the zero item and total 7, so the
            // two remaining items are returned. With a requirement of 8, the collection is
            // cleared.
            if (sp.Utility == 0)
            {
                scrap.Remove(item);
                continue;
            }

            // Items with negative utility stay in the collection but add nothing to the total.
            if (sp.Utility > 0)
            {
                amount_of_scrap_found += sp.Utility;
            }
        }

        // A requirement of 0 or less always passes, even with no scrap, and then returns an empty
        // collection.
        if (amount_of_scrap_found >= required_scrap)
        {
            return scrap;
        }

        scrap.Clear();
        return scrap;
    }

    /// <summary>
    /// Returns the name of one property with a positive value that is listed in
    /// tinker_property_dict, picked at random by shuffling, or null if there is none.
    /// </summary>
    static string GetRandomAugmentableProperty(Item item)
    {
        ValueList<string, int> vl = GetValueList(item);

        GameManager.Functions.ShuffleList(ref vl);

        for (int i = 0; i < vl.Count; i++)
        {
            // The first match after the shuffle wins, so each qualifying property has a chance of
            // being picked.
            if (vl[i] > 0 && IsModifiableProperty(vl.Keys[i]))
            {
                return vl.Keys[i];
            }
        }

        return null;
    }

    /// <summary>
    /// Scans every list in tinker_property_dict. The skill group it belongs to does not matter.
    /// </summary>
    static bool IsModifiableProperty(string property)
    {
        foreach (KeyValuePair<string, List<string>> kvp in tinker_property_dict)
        {
            if (kvp.Value.Contains(property))
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Chooses the property set by the item's primary type. A primary type other than weapon or
    /// tool gives an empty list, so such items never have an augmentable property.
    /// </summary>
    static ValueList<string, int> GetValueList(Item item)
    {
        ValueList<string, int> vl = new ValueList<string, int>();

        if (item.PrimaryItemType == Item.GameItemTypes.Weapon)
        {
            Item.WeaponProperties wp = item.GetProperty<Item.WeaponProperties>();
            vl = wp.GetAllPropertyValues();
        }
        else if (item.PrimaryItemType == Item.GameItemTypes.Tool)
        {
            Item.ToolProperties tp = item.GetProperty<Item.ToolProperties>();
            vl = tp.GetAllPropertyValues();
        }

        return vl;
    }

    /// <summary>
    /// Writes values back by primary type, matching GetValueList. Other types are left untouched.
    /// </summary>
    static void SetValueList(Item item, ValueList<string, int> valueList)
    {
        if (item.PrimaryItemType == Item.GameItemTypes.Tool)
        {
            Item.ToolProperties tp = item.GetProperty<Item.ToolProperties>();
            tp.SetAllPropertyValues(valueList);
        }
        else if (item.PrimaryItemType == Item.GameItemTypes.Weapon)
        {
            Item.WeaponProperties wp = item.GetProperty<Item.WeaponProperties>();
            wp.SetAllPropertyValues(valueList);
        }
    }

    /// <summary>
    /// Creates the list stored under "tinker_task_initialisation_string" on first use, then appends
    /// to it. Messages build up until GetInitialisationString takes them.
    /// </summary>
    static void AddToInitialisationString(Task _t, string entry)
    {
        if (!_t.Location.CustomValues.ContainsKey("tinker_task_initialisation_string"))
        {
            _t.Location.CustomValues.Add("tinker_task_initialisation_string", new List<string>());
        }

        ((List<string>)_t.Location.CustomValues["tinker_task_initialisation_string"]).Add(entry);
    }

    /// <summary>
    /// Returns the queued messages joined into one sentence and removes the key, so each message is
    /// reported once. It returns null when nothing is queued. An empty list stays stored.
    /// </summary>
    static string GetInitialisationString(Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("tinker_task_initialisation_string"))
        {
            List<string> ini_strs = (List<string>)_t.Location.CustomValues["tinker_task_initialisation_string"];
            if (ini_strs.Count > 0)
            {
                _t.Location.CustomValues.Remove("tinker_task_initialisation_string");
                return GetStringSeq(ini_strs);
            }
        }
        return null;
    }

    /// <summary>
    /// Turns a property name into a phrase for the diary. Accuracy and damage properties of the
    /// same range share a phrase, and unknown names give "something".
    /// </summary>
    public static string GetModifiedPropertyAsString(string prop)
    {
        Dictionary<string, string> string_transforms = new Dictionary<string, string>
        {
            {"SpotBonus",                   "spotting zombies"},
            {"CleaningBonus",               "cleaning up corpses"},
            {"SearchBonus",                 "searching locations"},
            {"BuildingBonus",               "modifying items and making devices"},
            {"DemolitionBonus",             "turning furniture into barricades and scrap"},
            {"CookingBonus",                "preparing meals"},
            {"BarricadingBonus",            "building barricades"},
            {"MusicBonus",                  "playing music"},
            {"ExerciseBonus",               "exercising"},
            {"AccuracyFar",                 "shooting over a long distance"},
            {"DamageFar",                   "shooting over a long distance"},
            {"AccuracyNear",                "assaulting and breaching locations"},
            {"DamageNear",                  "assaulting and breaching locations"},
            {"AccuracyClose",               "close quarters combat"},
            {"DamageClose",                 "close quarters combat"},
            {"RangedProtectionBonus",       "protecting against ranged weapon attacks"},
            {"MeleeProtectionBonus",        "protecting against melee attacks"},
            {"ConditionBonus",              "withstanding attacks"}
        };

        if (string_transforms.ContainsKey(prop))
        {
            return string_transforms[prop];
        }
        return "something";
    }

    /// <summary>
    /// Joins strings into an English list: ["a","b","c"] gives "a, b and c", ["a"] gives "a" and an
    /// empty list gives "". A positive num keeps only the first num entries.
    /// </summary>
    public static string GetStringSeq(List<string> str_list, int num = 0)
    {
        // Display a maximum of num results
        if (num > 0 && num < str_list.Count)
        {
            // GetRange returns a new list, so only when truncated are the caller's strings left
            // unchanged. Otherwise the separators below are added to the caller's list entries.
            str_list = str_list.GetRange(0, num);
        }

        // Adds and and ', ' in between each string, excluding the last
        for (int i = 0; i < str_list.Count; i++)
        {
            // The second to last entry gets " and ", earlier ones get ", " and the last entry gets
            // nothing.
            if (i == str_list.Count - 2)
            {
                str_list[i] += " and ";
            }
            else if (i < str_list.Count - 2)
            {
                str_list[i] += ", ";
            }
        }

        // Concatenates all the strings into one long string
        string s = "";
        foreach (string str in str_list)
        {
            s += str;
        }

        return s;

    }

}
