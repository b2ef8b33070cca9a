/*
 * Runs a search task that turns hidden and concealed items at a location into obvious, found
 * items. The conditions check fetches the shared tracker and allows the task only while the
 * selected, investigated location still has unfound items. Each simulation tick keeps survivors in
 * one room until it is empty, ranks its items by the chosen strategy and rolls a challenge per
 * item. Finds are gathered per room, written to the diary and cleared in the same tick. Turn ticks
 * write one-off progress notes and release survivors once every room is searched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager.Location;
using static Tortevik.LocationManager;
using static Tortevik.TaskManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.MapManager;

class ZafehouseScript_Task_SearchRooms
{
    /// <summary>
    /// One static tracker for all tasks using this script; it is assigned only in the conditions
    /// check, so that check must run before a simulation tick increments it.
    /// </summary>
    static TaskTracker tracker;

    static string tracker_key_items_found = "Items found";

    /// <summary>
    /// Keys seeded with an increment of zero in the conditions check, so they exist on the tracker
    /// before any items are counted.
    /// </summary>
    static string[] initial_tracker_variables = { tracker_key_items_found };

    /// <summary>
    /// Maps item types to the strategy codes stored by the option populator; ammunition counts as
    /// "weapons", so an ammo item is a focus item under the weapons strategy.
    /// </summary>
    static Dictionary<ItemManager.Item.GameItemTypes, string> strategy_dictionary = new Dictionary<ItemManager.Item.GameItemTypes, string>()
    {
        { ItemManager.Item.GameItemTypes.Weapon, "weapons" },
        { ItemManager.Item.GameItemTypes.Ammunition, "weapons" }, 
        { ItemManager.Item.GameItemTypes.Medicine, "meds" },
        { ItemManager.Item.GameItemTypes.Food, "food" },
        { ItemManager.Item.GameItemTypes.Tool, "tools" }
    };

    /// <summary>
    /// Location types whose searches get a bonus when any survivor at the location has one of the
    /// listed occupations.
    /// </summary>
    static Dictionary<LocationManager.LocationTypes, List<string>> special_occupation_bonuses = new Dictionary<LocationManager.LocationTypes, List<string>>()
    {
        { LocationManager.LocationTypes.School, new List<string>() { "Librarian" } },
        { LocationManager.LocationTypes.Store, new List<string>() { "Chef" } },
        { LocationManager.LocationTypes.PoliceStation, new List<string>() { "Police officer" } },
        { LocationManager.LocationTypes.Bar, new List<string>() { "Bartender" } },
        { LocationManager.LocationTypes.Hospital, new List<string>() { "Surgeon" } }
    };

    /// <summary>
    /// Occupations matched against an item's primary type only, giving a per-item bonus to the
    /// survivor searching it.
    /// </summary>
    static Dictionary<string, List<ItemManager.Item.GameItemTypes>> occupation_focus_items = new Dictionary<string, List<ItemManager.Item.GameItemTypes>>()
    {
        { "Chef", new List<ItemManager.Item.GameItemTypes>() { ItemManager.Item.GameItemTypes.Food } },
        { "Surgeon", new List<ItemManager.Item.GameItemTypes>() { ItemManager.Item.GameItemTypes.Medicine } },
        { "Mechanic", new List<ItemManager.Item.GameItemTypes>() { ItemManager.Item.GameItemTypes.Tool } },
        { "Carpenter", new List<ItemManager.Item.GameItemTypes>() { ItemManager.Item.GameItemTypes.Tool } },
        { "Engineer", new List<ItemManager.Item.GameItemTypes>() { ItemManager.Item.GameItemTypes.Tool } }     
    }; 

    public static void Task_SearchRooms_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        // With an interval of 30, the experience share in the simulation tick works out to 0.5.
        tickInterval = 30;

        personalityRequirements = new SurvivorPersonality(
            SurvivorPersonality.RIASECPriority.High, // REALISTIC
            SurvivorPersonality.RIASECPriority.Low, // INVESTIGATIVE
            SurvivorPersonality.RIASECPriority.Low, // ARTISTIC
            SurvivorPersonality.RIASECPriority.Low, // SOCIAL
            SurvivorPersonality.RIASECPriority.Medium, // ENTERPRISING
            SurvivorPersonality.RIASECPriority.None); // CONVENTIONAL 


        // used for eligiblity
        statisticsRequirements = new Survivor.SurvivorStatistics(-1, 2, 1, -1);

        isIdleTask = false;

        // Conditions are rechecked on every evaluation, so the task stops being available as soon
        // as the last hidden item at the location is found.
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
        extraParameters.Add("ConditionsText", "Requires a location with rooms that have not been completely searched. ");
        extraParameters.Add("Gerund", "Searching the location");
        extraParameters.Add("AlwaysCheckConditions", true);
    }

    public static bool Task_SearchRooms_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        // The tracker fetched here is the one the simulation tick later adds found-item counts to.
        tracker = Trackers.GetTaskTracker(_t);

        for (int i = 0; i < initial_tracker_variables.Length; i++)
        {
            tracker.IncrementTaskVariable(initial_tracker_variables[i], 0);
        }

        // The check reads the game's selected location, not the task's own location, and only an
        // investigated location can qualify.
        if (Tortevik.GameState.Locations.SelectedLocation.DiscoveryState == DiscoveryStates.Investigated )
        {
            foreach (Room room in Tortevik.GameState.Locations.SelectedLocation.Rooms)
            {
                foreach (Item item in room.Items)
                {
                    // Any item still hidden or concealed in any room is enough to keep the task
                    // available.
                    if (item.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Obvious)
                    {
                        return true;
                    }
                }
            }
        }

        return false;
    }


    public static string Task_SearchRooms_Status(ref Tortevik.TaskManager.Task _t)
    {
        // The placeholder is filled from the dynamic variable registered under the tag
        // "search_strategy".
        return "Search location for %search_strategy%.";
    }

    public static void Task_SearchRooms_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
        tag = "search_strategy";
        // The default code "anything" matches no entry in the strategy map, so no item gets a
        // focus bonus and every item gets the same priority.
        defaultValue = "anything useful";
        defaultObject = "anything";
        populator = new Task.DynamicOptionPopulator(DynamicVariablePopulator);
        handler = new Task.DynamicOption(DynamicVariableHandler);
    }

    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options)
    {
        // Keys are the labels shown to the player; values are the codes stored as the variable's
        // object and compared in the strategy map and the priority scoring.
        options.Add("anything useful", "anything");
        options.Add("weapons and ammo", "weapons");
        options.Add("medical supplies", "meds");
        options.Add("food and ingredients", "food");
        options.Add("tools and scrap", "tools");
    }

    public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue)
    {
        string choice = (string)data;

        // Turns a stored code back into its display label, the reverse of the populator; a code
        // not listed here is shown unchanged.
        if (choice == "weapons") { choice = "weapons and ammo"; }
        else if (choice == "meds") { choice = "medical supplies"; }
        else if (choice == "food") { choice = "food and ingredients"; }
        else if (choice == "tools") { choice = "tools and scrap"; }
        else if (choice == "anything") { choice = "anything useful"; }

        newValue = choice;

        return;
    }

    public static void Task_SearchRooms_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
        // get all items
        ItemCollection all_items = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Hidden);
        // The combined hidden and concealed list is used only in the debug log line below.
        all_items.AddRange(_t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Concealed));

        // Three progress flags live on the location, so they persist between turns and across
        // searches of the same place.
        if (!_t.Location.CustomValues.ContainsKey("reported"))
        {
            SetReported(_t);
        }
        int[] reported = (int[])_t.Location.CustomValues["reported"];

        Survivor priority_survivor = new Survivor();
        string label = null;
        if (_t.AssignedSurvivors.Count == 0) { priority_survivor = null; }
        else
        {
            // The survivor first after sorting by effectiveness is the one quoted when the message
            // is attributed to a person.
            priority_survivor = _t.AssignedSurvivors.SortBy(SurvivorCollection.SortMethods.Effectiveness, _t)[0];
            HelperFunctions.OutputShowerCountEntry(priority_survivor, _t.Location);

            label = priority_survivor.Name + " says ";
        }


        // get all items for percentage
        int count_items_total = _t.Location.GetAllItems().Count;
        float percent_unsearched = 0;

        ScoreCollection<Room> unsearched_rooms = GetUnsearchedRooms(_t);

        if( unsearched_rooms != null )
        {
            // Ratio of rooms still holding unfound items to all rooms; 10 rooms with 6 unsearched
            // gives 0.6, which falls in the "a quarter of the" band. A null result means none are
            // left, so the ratio stays 0 and the "all" branch is taken.
            percent_unsearched = (float)unsearched_rooms.Count / (float)_t.Location.Rooms.Count;
        }
        

        string stem = "have now been searched. ";
        string loc_fragment = "";
        string room_fragment = "in the " + _t.Location.Name.ToLower() + " ";
        string message = "";

        bool useCommentArray_FullyExplored = false;

        DebugManager.Log.Write(count_items_total + " | " + all_items.Count + " | " + percent_unsearched, false);

        // The quarter and half notes share flag 0, so only whichever band is reached first is
        // written; flag 1 covers "almost all" and flag 2 the finished state.
        if (percent_unsearched <= 0.75f && percent_unsearched > 0.5f && reported[0] == 0)
        {
            loc_fragment = "a quarter of the";
            reported[0] = 1;
            useCommentArray_FullyExplored = true;
        }
        else if (percent_unsearched <= 0.5f && percent_unsearched > 0.25f && reported[0] == 0)
        {
            loc_fragment = "half the"; 
            reported[0] = 1;
            useCommentArray_FullyExplored = true;
        }      
        else if (percent_unsearched <= 0.25f && percent_unsearched > 0f && reported[1] == 0)
        {
            loc_fragment = "almost all";
            reported[1] = 1;
            useCommentArray_FullyExplored = true;
        }
        else if (percent_unsearched == 0 )
        {
            // The "all" branch has no flag guard, so it is taken on every turn once nothing is
            // left unsearched.
            loc_fragment = "all";
            reported[2] = 1;
            useCommentArray_FullyExplored = true;
        }

        // Outside every band, for example above 0.75 unsearched, the fragment stays bare and no
        // diary entry is written.
        loc_fragment += " rooms ";



        // Next(0, 100) > 50 holds for 49 of the 100 values, so the impersonal phrasing is used
        // about half the time and always when nobody is assigned.
        if (GameManager.Random.Next(0, 100) > 50 || priority_survivor == null)
        {
            var fc = loc_fragment.ToCharArray();
            // Upper-cases only the first letter, giving for example "Half the rooms in the store
            // have now been searched."
            fc[0] = Convert.ToChar(fc[0].ToString().ToUpper());
            loc_fragment = new string(fc);

            message = loc_fragment + room_fragment + stem;
        }
        else
        {
            message = label + loc_fragment + stem;
        }   

        

        // output
        if (useCommentArray_FullyExplored && reported[2] == 0)
        {
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(message, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow));
        }
        else if (useCommentArray_FullyExplored && reported[2] == 1)
        {
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(message, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow));
            _t.AssignedSurvivors.Clear();
        }

        
        // kick count
        _t.CustomValues["!last_tick"] = 0;

        // relationships
        var entryBuilder = new EntryBuilder(_t.Location);
        entryBuilder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        entryBuilder.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow);
    }

    public static bool Task_SearchRooms_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        // Rescue item and factory discovery are tried each tick before any room search,
        // independent of the search rolls.
        RescueItemHelpers.TryDiscoverItemAtLocation(_t.Location, _t.AssignedSurvivors);
        FactoryManager.tryToDiscoverFactoryAtLocation(_t.Location, _t.AssignedSurvivors, true);

        // Tools are reassigned every tick, so each survivor carries the tool with the best search
        // bonus before their rolls.
        AssignTools(_t, "SearchBonus");

        float base_challenge = 65f;


        float visibility_penalty = 1.5f;

        int count = 0; 
        int fail = 0;

        // base the search on the strategy or just give up and take anything
        string search_strategy = _t.GetDynamicVariableObject<string>("search_strategy");


        // Iterates a copy so a survivor can be removed from the task inside the loop without
        // breaking the enumeration.
        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            // noise. oh noes!
            _t.Location.MakeNoise(Loudness.Medium, true);


            // the matching routine is simple - as soon as a priority item is found, that becomes the room to search.
            ItemCollection unfound_room_items = new ItemCollection();

            // All survivors in one tick work the same stored room; it changes only once it has no
            // unfound items left.
            Room current_room = SetRoom(_t); 
            if (current_room != null)
            {
                unfound_room_items = GetUnfoundRoomItems(_t, current_room); 
            } else
            {
                // With no unsearched room the survivor is dropped from the task, and the empty
                // item collection means no rolls are made for them.
                _t.AssignedSurvivors.Remove(s);
            }

            
            // search the unfound items in a room in order of priority
            // they are allocated a priority score depending on what they are.
            foreach (Item item in GetPrioritisedItems(search_strategy, unfound_room_items).ToList())
            {
                DebugHelper dh = new DebugHelper("Search result", 30);
                if(current_room != null)
                {
                    dh.Add("Room", current_room.Name);
                }
                dh.Add("Item name", item.Name);


                // A fresh calculator per item, so modifiers from one item never carry into the
                // next roll.
                TaskCalculator calc = new TaskCalculator(_t, base_challenge, 95f, 1f);

                // if options exist
                float bonus = CheckLocationBonuses(_t);
                // The location bonus helper returns -1 when no occupation matches, which this
                // check ignores.
                if (bonus > 0f) 
                {
                    calc.AddCustomModifier("Location bonus", bonus);
                }


                // based on search strategy
                bool focus = FocusItem(search_strategy, item);
                if (focus) 
                { 
                    calc.AddCustomModifier("Search strategy bonus (" + item.Name.ToLower() + ") ", 0.5f);
                }

                // occupation
                bool occ = CheckOccupation(s, item);
                if (occ) 
                { 
                    calc.AddCustomModifier("Occupation bonus (" + item.Name.ToLower() + ") ", 0.75f);
                }

                calc.AddSurvivorEffectivenessBonus(s, 0f);
                calc.AddSurvivorToolBonus(s, "SearchBonus", 1f);

                calc.AddCorpseToRoomRatioModifier(3f);
                calc.AddRelationshipPenalty(0.5f);
                

                // Concealed items get no visibility modifier; only hidden ones get the 1.5
                // modifier.
                if (item.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Hidden)
                {
                    calc.AddCustomModifier("Hidden item penalty", visibility_penalty);
                }



                // roll the dice for that item
                if (calc.Roll())
                {
                    // Making the item obvious takes it out of every later unfound-item query, so
                    // it is neither searched nor counted again.
                    item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious;

                    // mark item discovery
                    item.MarkAsFound(_t.Location);

                    if (item.SpecialUse == "Vehicle part") { InterfaceManager.AddBookOilStain(); }

                    // add the item to today's items found report
                    AddItemForReport(_t, item, current_room);

                    // Removes the item from the collection, not from the room; the prioritised
                    // list being looped over is a separate copy.
                    unfound_room_items.Remove(item);
                    count++;
                }
                else
                {
                    fail++;
                }

                
                

                dh.Add(calc.GetChallengeResultSummary());
                dh.OutputToDebugger();

            } // unfound room items
        }  // survivors


        // experience share per tick, depending on success vs fail
        float per = 1f / (60 / _t.TickInterval);
        if (count > fail)
        {
            _t.AssignedSurvivors.ApplyPositiveExperience(per, _t);
            DebugManager.Log.Write("POSITIVE SEARCH ADJ: " + count+ " / " + fail, false);
        }
        else if( fail > count )
        {
            _t.AssignedSurvivors.ApplyNegativeExperience(per, _t);
            DebugManager.Log.Write("NEGATIVE SEARCH ADJ: " + count + " / " + fail, false);
        }

        // for reporting
        string items_found = GetItemsForReport(_t);
        if (items_found != null)
        {
            string label = null;

            var sorted_survivors = _t.AssignedSurvivors.SortBy(SurvivorCollection.SortMethods.Effectiveness, _t);

            // Two or fewer remaining survivors are credited by name; larger groups report as "We
            // found".
            if (sorted_survivors.Count <= 2)
            {
                SurvivorCollection items_survivor = new SurvivorCollection();
                items_survivor.AddRange(sorted_survivors.ToList().GetRange(0, sorted_survivors.Count));

                label += items_survivor.ToString() + " found " + items_found + ". ";
            } else
            {
                label += "We found " + items_found + ". ";
            }

            
            // Clearing the store after reporting means each diary entry lists only items found
            // during this tick.
            _t.Location.CustomValues.Remove("just_found");

            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(label, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow));
        }

        // Adds this tick's successful finds, summed over every survivor, to the shared tracker.
        tracker.IncrementTaskVariable(tracker_key_items_found, count);

        return false;
    }

    public static void Task_SearchRooms_OnFirstRun(ref Tortevik.TaskManager.Task _t)
    {
    }


    /* Function Declarations */

    static void SetReported(Task _t)
    {
        // Fresh flags for the quarter/half, almost-all and all progress notes; calling this again
        // resets all three.
        var a = new int[3] { 0, 0, 0 };

        if (!_t.Location.CustomValues.ContainsKey("reported"))
        {
            _t.Location.CustomValues.Add("reported", a);
        }
        else
        {
            _t.Location.CustomValues["reported"] = a;
        }
    }

    static void AddItemForReport(Task _t, Item item, Room room)
    {
        if (!_t.Location.CustomValues.ContainsKey("just_found"))
        {
            _t.Location.CustomValues.Add("just_found", new Dictionary<Room, ItemCollection>());
        }

        Dictionary<Room, ItemCollection> just_found = (Dictionary<Room, ItemCollection>)_t.Location.CustomValues["just_found"];

        // Items are grouped by the room they were found in, so the report can say where each batch
        // came from.
        if (!just_found.ContainsKey(room)) { just_found[room] = new ItemCollection(); }

        just_found[room].Add(item);

        _t.Location.CustomValues["just_found"] = just_found;
    }

    /// <summary>
    /// Records each room name once in a list stored on the location, however many items were found
    /// there.
    /// </summary>
    static void AddRoomsFound(Task _t, Room room)
    {
        if (!_t.Location.CustomValues.ContainsKey("rooms_items_found_in"))
        {
            _t.Location.CustomValues.Add("rooms_items_found_in", new List<string>());
        }

        List<string> rooms = (List<string>)_t.Location.CustomValues["rooms_items_found_in"];
        if (!rooms.Contains(room.Name))
        {
            rooms.Add(room.Name);
        }

        _t.Location.CustomValues["rooms_items_found_in"] = rooms;
    }

    static string GetItemsForReport(Task _t)
    {
        string message = null;

        // No store means nothing was found since the last report, so the caller writes no diary
        // entry.
        if (!_t.Location.CustomValues.ContainsKey("just_found"))
        {
            return null;
        }

        Dictionary<Room, ItemCollection> just_found = (Dictionary<Room, ItemCollection>)_t.Location.CustomValues["just_found"];

        List<string> messages = new List<string>();

        foreach (KeyValuePair<Room, ItemCollection> pair in just_found)
        {
            // Builds one phrase per room, such as the grouped item text followed by "in the
            // kitchen", all in lower case.
            messages.Add(pair.Value.ToGroupedString().ToLower() + " in the " + pair.Key.Name.ToLower());
        }

        if (messages.Count > 0)
        {
            message += HelperFunctions.GetStringSeq(messages);
        }

        return message;
    }

    static void AssignTools(Task _t, string tool_property)
    {
        // give each survivor the tool with the best value for the property
        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            s.AssignItemWithBestProperty(_t, Item.GameItemTypes.Tool, tool_property);
        }
    }

    /// <summary>
    /// Scores each room with unfound items at 1 per item matching the strategy and 0.1 per other
    /// item; 2 matching and 3 other items give 2.3. Returns null rather than an empty collection
    /// when no room qualifies.
    /// </summary>
    static ScoreCollection<Room> GetUnsearchedRooms(Task _t)
    {
        var search_strategy = _t.GetDynamicVariableObject<string>("search_strategy");

        ScoreCollection<Room> unsearched_rooms = new ScoreCollection<Room>();

        // sort rooms by key terms
        foreach (Room room in _t.Location.Rooms)
        {
            ItemCollection unfound = GetUnfoundRoomItems(_t, room);

            if (unfound.Count > 0)
            {
                float score = 0f;

                // is there a search strategy 
                foreach (Item item in unfound)
                {
                    if (FocusItem(search_strategy, item))
                    {
                        score += 1f;
                    }
                    else
                    {
                        score += 0.1f;
                    }
                }

                unsearched_rooms.Add(room, score);
            }
        }

        if (unsearched_rooms.Count > 0 )
        {
            return unsearched_rooms;
        }

        return null;
    }


    static ItemCollection GetUnfoundRoomItems(Task _t, Room room)
    {
        // get all unfound items
        ItemCollection unfound_room_items = new ItemCollection();
        if (room != null)
        {
            foreach (Item item in room.Items)
            {
                if (item.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Obvious)
                {
                    // Any item not yet obvious counts as unfound, whether hidden or concealed.
                    unfound_room_items.DumbAdd(item);
                }
            }
        }

        return unfound_room_items;
    }

    static Room SetRoom(Task _t)
    {
        Room target = null;

        ScoreCollection<Room> unsearched_rooms = GetUnsearchedRooms(_t);
        if(unsearched_rooms != null)
        {
            // The first entry of the scored rooms becomes the candidate, but it replaces the
            // stored room only when that room has been emptied.
            target = unsearched_rooms[0];
        } else
        {
            return null;
        }
        


        if (!_t.CustomValues.ContainsKey("!current_room"))
        {
            _t.CustomValues.Add("!current_room", target);
        }
        else
        {
            // need to update the room if the room is empty
            Room current = (Room)_t.CustomValues["!current_room"];
            if (GetUnfoundRoomItems(_t, current).Count == 0)
            {
                _t.CustomValues["!current_room"] = target;
            }
        }

        // Returns the stored room even when it differs from the candidate, so survivors finish one
        // room before moving on.
        return (Room)_t.CustomValues["!current_room"];
    }

    static bool FocusItem(string search_strategy, Item item)
    {
        foreach (Item.GameItemTypes type in item.ItemTypes)
        {
            // An item is a focus item when any of its types maps to the chosen strategy code.
            if (strategy_dictionary.ContainsKey(type) && strategy_dictionary[type] == search_strategy) { return true; }
        }

        return false;
    }

    static ScoreCollection<Item> GetPrioritisedItems(string search_strategy, ItemCollection unfound_items)
    {
        // sort the remaining items in the room
        ScoreCollection<Item> sorted_unfound_items = new ScoreCollection<Item>();

        foreach (Item item in unfound_items.ToList())
        {
            if (search_strategy == "weapons")
            {
                // Under the weapons strategy a weapon scores 2; any other item falls to the 0.5
                // fallback below.
                if (item.ItemTypes.Contains(Item.GameItemTypes.Weapon)) { sorted_unfound_items.Add(item, 2f); }
                else if (item.ItemTypes.Contains(Item.GameItemTypes.Weapon)) { sorted_unfound_items.Add(item, 1f); }
            }
            else if (search_strategy == "meds" && item.ItemTypes.Contains(Item.GameItemTypes.Medicine))
            {
                sorted_unfound_items.Add(item, 2f);
            }
            else if (search_strategy == "food" && item.ItemTypes.Contains(Item.GameItemTypes.Food))
            {
                sorted_unfound_items.Add(item, 2f);
            }
            else if (search_strategy == "tools" && (item.ItemTypes.Contains(Item.GameItemTypes.Tool) || item.ItemTypes.Contains(Item.GameItemTypes.Scrap)))
            {
                sorted_unfound_items.Add(item, 2f);
            }


            // Every item not yet scored gets 0.5, so each unfound item appears exactly once in the
            // result.
            if (!sorted_unfound_items.Contains(item))
            {
                sorted_unfound_items.Add(item, 0.5f);
            }
        }

        return sorted_unfound_items;
    }

    static float CheckLocationBonuses(Task _t)
    {
        if (special_occupation_bonuses.ContainsKey(_t.Location.LocationType))
        {
            // Checks every survivor at the location, not only those assigned to this task.
            foreach (Survivor s in _t.Location.Survivors)
            {
                if (special_occupation_bonuses[_t.Location.LocationType].Contains(s.Occupation.Name))
                {
                    return 0.75f;
                }
            }
        }

        return -1f;
    }

    static bool CheckOccupation(Survivor s, Item item)
    {
        // Occupations missing from the map never grant a bonus.
        if (occupation_focus_items.ContainsKey(s.Occupation.Name))
        {
            if (occupation_focus_items[s.Occupation.Name].Contains(item.PrimaryItemType))
            {
                return true;
            }
        }

        return false;
    }
}
