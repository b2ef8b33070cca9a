/*
 * Builds a text description of a location from its rooms, entrances, furniture, hidden items and
 * item counts, and writes it to the debug log. BuildItemHotspots fills three location score
 * collections with per-location counts of medicine, tools and weapons, and GetHotspots reads the
 * first five entries of each. LocationDescription combines helpers for size, accessibility,
 * furniture level, rooms holding hidden items and hotspots into a paragraph, then adds one line
 * per room. Pluralise and GetStringSeq handle the number and list wording. The periodic trigger
 * rebuilds the hotspot scores first, so hotspot lookups see the latest counts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.LocationManager;
using static Tortevik.DebugManager;

public class ZafehouseScript_LocationDescriber
{
    /// <summary>
    /// Filled by BuildItemHotspots with each location scored by its count of matching items; read
    /// by GetHotspots.
    /// </summary>
    private static ScoreCollection<Location> medicine_hotspots = new ScoreCollection<Location>();
    private static ScoreCollection<Location> tool_hotspots = new ScoreCollection<Location>();
    private static ScoreCollection<Location> weapon_hotspots = new ScoreCollection<Location>();



    // ============================= PeriodicEvent_LocationDescriber_Initialise ======================
    public static void PeriodicEvent_LocationDescriber_Initialise(ref DateTime first_trigger_date)
    {
        // The first run comes two minutes after the given date; later runs come every 1000
        // minutes.
        first_trigger_date = first_trigger_date.AddMinutes(2);
    }
    // ============================= PeriodicEvent_LocationDescriber_OnTrigger ==========================
    public static void PeriodicEvent_LocationDescriber_OnTrigger(ref DateTime next_trigger_date)
    {
        // Runs before anything else on each trigger so hotspot scores match the current items.
        BuildItemHotspots();

        foreach (Location loc in GameState.Locations.AllLocations)
        {
        }

        next_trigger_date = next_trigger_date.AddMinutes(1000);
    }
    // ==================================================================================================
    
    private static string LocationDescription(Location loc)
    {
        string description = loc.Name + " at " + loc.Address;
        string room_count = Pluralise(loc.Rooms.Count, "room", "rooms");
        // Index 0 holds the doors and index 1 the windows, as built by GetDoorsAndWindows.
        List<List<Location.Entrance>> door_window_lists = GetDoorsAndWindows(loc);
        string doors = Pluralise(door_window_lists[0].Count, "door", "doors");
        string windows =  Pluralise(door_window_lists[1].Count, "window", "windows");
        string size = GetLocationSize(loc);
        string furniture = GetFurnitureString(loc);
        string accessibility = GetAccessibility(loc);
        string valuable_rooms = GetValuableRooms(loc);
        string hotspots = GetHotspots(loc);
        Log.Write("\n\n====== LOCATION DESCRIPTION ======", false);
        string text = "The " + description + " is a " + size + " building with around " + room_count + ". ";
        text += "It has " + doors;
        // Pluralise gives null for zero windows, so the " and ..." part is dropped for a location
        // without windows.
        if (windows != null)
            text += " and " + windows;
        text += " leading in from the outside. ";
        bool has_windows;

        text += "The " + loc.Name.ToLower() + " will be " + accessibility + " for zombies to break inside and there is a " + furniture + " amount of furniture available for barricades and scrap. ";

        if (valuable_rooms != null)
            text += "There's probably a bunch items lying around the " + valuable_rooms + ". ";

        if (hotspots != null)
            text += "This place should contain a cache of " + hotspots + ". ";

        // Each room gets its own line with its zombie count, flagged when any window entrance
        // leads into it.
        foreach (Location.Room room in loc.Rooms)
        {
            has_windows = false;
            foreach (Location.Entrance ent in loc.Entrances)
            {
                if (ent.IsWindow && ent.LeadsToRoom == room)
                    has_windows = true;
            }

            text += "\n" + room.Name + ": " + room.Zombies.Count;
            if (has_windows)
                text += " (has windows)";
        }

        // Write to debug log
        Log.Write(text, false);
        return null;
    }

    /// <summary>
    /// For example 1 gives "1 room", 3 gives "3 rooms" and 0 gives null so callers can skip the
    /// phrase.
    /// </summary>
    private static string Pluralise(int number, string singular, string plural)
    {
        // Returns null when there are none
        if (number == 0)
            return null;
        else if (number > 1)
            return number.ToString() + " " + plural;
        else
            return number.ToString() + " " + singular;
    }

    private static string GetHotspots(Location loc)
    {
        List<string> hotspots = new List<string>();
        // Each check looks only at the first five entries in the score collection's list order.
        if (medicine_hotspots.ToList().GetRange(0, 5).Contains(loc))
            hotspots.Add("medical supplies");

        if (tool_hotspots.ToList().GetRange(0, 5).Contains(loc))
            hotspots.Add("tools");

        if (weapon_hotspots.ToList().GetRange(0, 5).Contains(loc))
            hotspots.Add("weapons");

        if (hotspots.Count == 0)
            return null;
        else
            return GetStringSeq(hotspots);
    }

    /// <summary>
    /// Scores each room by how many of its items are not Obvious; rooms with none are left out.
    /// </summary>
    private static string GetValuableRooms(Location loc)
    {
        ScoreCollection<Location.Room> rooms = new ScoreCollection<Location.Room>();

        foreach (Location.Room room in loc.Rooms)
        {
            int hidden_items = 0;
            foreach (Item item in room.Items)
            {
                if (item.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Obvious)
                    hidden_items++;
            }

            if (hidden_items > 0)
                rooms.Add(room, hidden_items);
        }

        string valuable_rooms = null;
        if (rooms.Count == 0)
            return valuable_rooms;

        List<string> room_strings = new List<string>();
        foreach (Location.Room room in rooms)
        {
            room_strings.Add(room.Name.ToLower());
        }

        // With one room its name is used; with two or more only the first entry is named.
        if (room_strings.Count < 2)
            valuable_rooms = GetStringSeq(room_strings, room_strings.Count);
        else
            valuable_rooms = GetStringSeq(room_strings, 1);

        return valuable_rooms;
    }

    private static string GetFurnitureString(Location loc)
    {
        int num_furniture_items = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Furniture).Count;
        int num_doors = loc.Entrances.Count;
        
        // For example 12 furniture items over 4 entrances gives 3, "moderate"; with no entrances,
        // float division gives infinity or NaN, and both fail every test and fall through to "very
        // large".
        float ratio = (float)num_furniture_items / (float)num_doors;
        string furnishing_type = null;

        if (ratio < 3) furnishing_type = "small";
        else if (ratio < 5) furnishing_type = "moderate";
        else if (ratio < 10) furnishing_type = "large";
        else furnishing_type = "very large";

        return furnishing_type;
    }

    private static List<List<Location.Entrance>> GetDoorsAndWindows(Location loc)
    {
        List<Location.Entrance> doors = new List<Location.Entrance>();
        List<Location.Entrance> windows = new List<Location.Entrance>();

        foreach (Location.Entrance entrance in loc.Entrances)
        {
            if (entrance.IsWindow)
                windows.Add(entrance);
            else
                doors.Add(entrance);
        }

        List<List<Location.Entrance>> lists = new List<List<Location.Entrance>>();
        lists.Add(doors);
        lists.Add(windows);
        return lists;
    }

    /// <summary>
    /// Maps each entrance to a score from 1 (very easy) to 5 (very hard) and names the rounded-up
    /// average.
    /// </summary>
    private static string GetAccessibility(Location loc)
    {
        // Accessibilities to integers
        Dictionary<Location.Entry.EntryAccessibilities, int> access_to_int = new Dictionary<Location.Entry.EntryAccessibilities, int>
        { {Location.Entry.EntryAccessibilities.VeryHard, 5},
          {Location.Entry.EntryAccessibilities.Hard, 4},
          {Location.Entry.EntryAccessibilities.Moderate, 3},
          {Location.Entry.EntryAccessibilities.Easy, 2},
          {Location.Entry.EntryAccessibilities.VeryEasy, 1} };

        // Integers to accessibility strings
        Dictionary<int, string> int_to_access = new Dictionary<int, string>
        { {access_to_int[Location.Entry.EntryAccessibilities.VeryHard], "very difficult"},
          {access_to_int[Location.Entry.EntryAccessibilities.Hard], "difficult"},
          {access_to_int[Location.Entry.EntryAccessibilities.Moderate], "slightly difficult"},
          {access_to_int[Location.Entry.EntryAccessibilities.Easy], "easy"},
          {access_to_int[Location.Entry.EntryAccessibilities.VeryEasy], "very easy"} };

        // Average entryway integers
        int total = 0;
        foreach (Location.Entrance entrance in loc.Entrances)
        {
            total += access_to_int[entrance.Accessibility];
        }

        // Rounding up leans toward harder: Hard (4) and VeryEasy (1) give 2.5, which becomes 3,
        // "slightly difficult".
        int average = (int)Math.Ceiling((float)total / (float)loc.Entrances.Count);
        string accessibility = int_to_access[average];

        return accessibility;
    }

    /// <summary>
    /// Joins words as "a, b and c"; a positive num keeps only the first num entries, and an empty
    /// list gives an empty string.
    /// </summary>
    public static string GetStringSeq(List<string> str_list, int num=0)
    {
        if (num > 0)
            str_list = str_list.GetRange(0, num);
        
        for (int i = 0; i < str_list.Count; i++)
        {
            // The second-to-last entry gets " and ", earlier ones ", ", and the last entry none.
            if (i == str_list.Count - 2)
                str_list[i] = str_list[i] + " and ";

            else if (i < str_list.Count - 2)
                str_list[i] = str_list[i] + ", ";
        }

        string str = "";
        foreach (string s in str_list)
        {
            str += s;
        }

        return str;
    }

    private static string GetLocationSize(Location loc)
    {
        List<Location.Room> rooms = loc.Rooms;
        // Large rooms weigh 4, medium 2 and small 1; for example three large and two medium rooms
        // score 16, "small".
        Dictionary<Location.Room.RoomSizes, int> roomsize_score = new Dictionary<Location.Room.RoomSizes, int>
        { {Location.Room.RoomSizes.Large, 4},
          {Location.Room.RoomSizes.Medium, 2},
          {Location.Room.RoomSizes.Small, 1}
        };

        int building_score = 0;
        foreach (Location.Room r in rooms)
        {
            building_score += roomsize_score[r.RoomSize];
        }

        string building_size = null;
        if (building_score < 10) building_size = "tiny";
        else if (building_score < 20) building_size = "small";
        else if (building_score < 30) building_size = "medium-sized";
        else building_size = "large";

        return building_size;
    }

    private static void BuildItemHotspots()
    {
        foreach (Location loc in GameState.Locations.AllLocations)
        {
            int tools = 0;
            int weapons = 0;
            int medicine = 0;

            foreach (Item item in loc.GetAllItems())
            {
                if (item.PrimaryItemType == Item.GameItemTypes.Medicine) medicine++;
                else if (item.PrimaryItemType == Item.GameItemTypes.Tool) tools++;
                else if (item.PrimaryItemType == Item.GameItemTypes.Weapon) weapons++;
            }

            // Each trigger adds every location again with its current counts, including locations
            // with zero items of a kind.
            tool_hotspots.Add(loc, tools);
            weapon_hotspots.Add(loc, weapons);
            medicine_hotspots.Add(loc, medicine);
        }
    }
}
