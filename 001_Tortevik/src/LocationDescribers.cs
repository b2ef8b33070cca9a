/*
 * Builds the prose paragraph shown when survivors reach a location. It covers the building's size,
 * its counts of rooms, doors and windows, whether the place ranks among the first five locations
 * for certain item types, and a closing remark chosen by location type. LocationDescriber is the
 * entry point and calls the private helpers, each of which reads the Location and returns a phrase
 * or a list. GetHotspots also scans every location in GameState so it can rank this one against
 * the rest. None of the helpers change game state.
 */
using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.GameManager.Collections;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;

public class LocationDescribers
{


    /// <summary>
    /// Appends every sentence to a string that starts as null; C# string concatenation treats null
    /// as empty. arrivingSurvivors must hold at least one survivor, because element 0 supplies the
    /// name and pronouns used in the closing remark.
    /// </summary>
    public static string LocationDescriber(Location loc, SurvivorCollection arrivingSurvivors)
    {
        string theString = null;

        var location_name = loc.Name.ToLower() + " at " + loc.Address;

        // get number of rooms, doors and windows
        var roomsAsString = HelperFunctions.NounToPluralWithCount(loc.Rooms.Count, "room", "rooms");
        // The result always has two lists: index 0 holds entrances that are not windows and index
        // 1 holds windows.
        var entriesAndWindows = LocationDescribers.GetDoorsAndWindows(loc);
        var doorsAsString = HelperFunctions.NounToPluralWithCount(entriesAndWindows[0].Count, "door", "doors");
        var windowsAsString = HelperFunctions.NounToPluralWithCount(entriesAndWindows[1].Count, "window", "windows");


        // The size depends on the number of rooms
        var sizeAsString = LocationDescribers.GetLocationSize(loc);

        // Size and number of furniture
        var furnitureAsString = LocationDescribers.GetFurnitureString(loc);

        // Level of accessibility
        var accessibilityAsString = LocationDescribers.GetAccessibility(loc);

        // List the member rooms that have items remaining. ie. cupboard, attic, storage closet
        var memberRooms = LocationDescribers.GetValuableRooms(loc);

        var hotspots = GetHotspots(loc);

        // For example, a hospital rated "small" with three rooms gives "The hospital at <address>
        // is a small building with around 3 rooms. ", assuming the helper formats the count before
        // the noun.
        theString += "The " + location_name + " is a "+sizeAsString+" building with around "+roomsAsString.ToLower()+". ";

        theString += "It has " + doorsAsString.ToLower();
        if (windowsAsString != null)
        {
            theString += " and " + windowsAsString.ToLower();
        }
        theString += " leading in from the outside. ";

        // GetHotspots returns null when the location ranks in no category, so the cache sentence
        // is left out.
        if (hotspots != null)
        {
            theString += "This place should contain a cache of "+hotspots+". ";
        }


      
        // Only the first arriving survivor is quoted, however many arrive together.
        var locationArriver = arrivingSurvivors[0];
        // Location types with no case here add no closing remark, and the description ends after
        // the entrance or cache sentence.
        switch (loc.LocationType)
        {
            
            case LocationManager.LocationTypes.Church:
                theString += "\n\n" + locationArriver.Name + " says this place makes " + locationArriver.HimHer().ToLower() + " feel calm. ";
                break;
            
            case LocationTypes.Store:
                theString += "\n\n" + locationArriver.Name + " says it might be an easy place to defend. ";
                break;

            case LocationTypes.Factory:
                theString += "\n\n" + locationArriver.Name + " says it might be a good place to modify equipment. ";
                break;

            case LocationManager.LocationTypes.Hospital:
                theString += "\n\nTreating our injuries will probably be easier here. ";
                break;

            case LocationManager.LocationTypes.Hotel:
                theString += "\n\n" + locationArriver.Name + " says " + locationArriver.HeShe().ToLower() + "'s looking forward to a good rest. ";
                break;

            case LocationManager.LocationTypes.Library:
                theString += "\n\nHopefully there are some good books lying around that we can study. ";
                break;
                
            case LocationManager.LocationTypes.Prison:
                    theString += "\n\nThis place should be easy to defend - those guard towers will make sniping more effective. ";
                    break;

            case LocationManager.LocationTypes.School:
                theString += "\n\n" + locationArriver.Name + " says " + locationArriver.HeShe().ToLower() + " heard someone laughing. " + locationArriver.HeShe() + " must be hearing things. ";
                break;

            case LocationManager.LocationTypes.University:
            
                theString += "\n\nJust being here will probably make us smarter, while the gymnasium and swimming pool will be good places to exercise. ";
                break;

            case LocationManager.LocationTypes.Diner:
                theString += "\n\n" + locationArriver.Name + " is looking forward to preparing a hearty meal. ";
                break;


        }

        return theString;
    }

    /// <summary>
    /// Tallies per-type item counts for every location in the game, not only loc, and stores them
    /// in one ScoreCollection per category. Every location is added to every collection, even with
    /// a count of zero. loc is named for a category when it appears among the first five entries of
    /// that collection's ToList result.
    /// </summary>
    private static string GetHotspots(Location loc)
    {
    
        // create scorecollecctions
        // if loc in top 5 loc with most required items, add to hotspot string
        var medLocs = new ScoreCollection<Location>();
        var toolLocs = new ScoreCollection<Location>();
        var weaponsLocs = new ScoreCollection<Location>();
        
        foreach (var l in GameState.Locations.AllLocations)
        {
            int tool = 0;
            int weapons = 0;
            int med = 0;
            foreach (var i in l.GetAllItems())
            {
                if (i.PrimaryItemType == Item.GameItemTypes.Medicine)
                {
                    med++;
                }
                else if (i.PrimaryItemType == Item.GameItemTypes.Weapon)
                {
                    tool++;
                }
                else if (i.PrimaryItemType == Item.GameItemTypes.Weapon)
                {
                    weapons++;
                }
            }
            
            toolLocs.Add(l, tool);
            weaponsLocs.Add(l, weapons);
            medLocs.Add(l, med);
        }

        {
            var types = new List<string>();
            // List.GetRange(0, 5) throws ArgumentException if the game has fewer than five
            // locations, so this needs at least five.
            if (medLocs.ToList().GetRange(0,5).Contains(loc))
                types.Add("medical supplies");
            
            if (toolLocs.ToList().GetRange(0,5).Contains(loc))
                types.Add("tools");
        
            if (weaponsLocs.ToList().GetRange(0,5).Contains(loc))
                types.Add("weapons");
        
            // A null result tells LocationDescriber to skip the cache sentence, rather than
            // printing an empty list.
            if (types.Count == 0)
                return null;
            return types.GetStringSeq(0);
        }
    }
    
    /// <summary>
    /// Counts, per room, the items whose visibility is anything other than Obvious. Rooms with none
    /// are left out, and null is returned when no room qualifies. Otherwise the lowercased room
    /// names are passed to GetStringSeq, with an argument that depends on whether one name or
    /// several remain.
    /// </summary>
    private static string GetValuableRooms(Location loc)
    {
        var valuable_rooms = new ScoreCollection<Location.Room>();
        foreach (var r in loc.Rooms)
        {
            var count = 0;
            foreach (var i in r.Items)
            {
                if (i.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Obvious) count++;
            }
            if (count > 0)
            {
                valuable_rooms.Add(r, count);
            }
        }

        if (valuable_rooms.Count == 0) return null;

        var room_names = new List<string>();
        {
            foreach (var r in valuable_rooms)
            {
                room_names.Add(r.Name.ToLower());
            }

            if (room_names.Count < 2)
            {
                return room_names.GetStringSeq(room_names.Count);
            }
            return room_names.GetStringSeq(1);
        }
    }

    /// <summary>
    /// Divides the furniture item count by the location's entrance count using float division, then
    /// buckets the ratio: under 3 is small, under 5 moderate, under 10 large, otherwise very large.
    /// For example, 12 pieces over 4 entrances gives 3.0, which is moderate. With zero entrances,
    /// float division yields infinity or NaN; every comparison then fails and the result is "very
    /// large".
    /// </summary>
    private static string GetFurnitureString(Location loc)
    {
        var no_furniture = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Furniture).Count;
        var rooms = loc.Entrances.Count;
        var fPerR = ((float)no_furniture / (float)rooms);
        string furnitureClass = null;
        if (fPerR < 3)
            furnitureClass = "small";
        else if (fPerR < 5)
            furnitureClass = "moderate";
        else if (fPerR < 10)
            furnitureClass = "large";

        else
        {
            furnitureClass = "very large";
        }
        return furnitureClass;
        
    }

    /// <summary>
    /// Splits the entrances by IsWindow, keeping each entrance's order within its list.
    /// </summary>
    private static List<List<Location.Entrance>> GetDoorsAndWindows(Location loc)
    {
        var entries = new List<Location.Entrance>();
        var windows = new List<Location.Entrance>();

        foreach (var e in loc.Entrances)
        {
            if (e.IsWindow)
            {
                windows.Add(e);
            }
            else
            {
                entries.Add(e);
            }
        }
        {
            var entriesAndWindows = new List<List<Location.Entrance>>();
            entriesAndWindows.Add(entries);
            entriesAndWindows.Add(windows);
            return entriesAndWindows;
        }
    }
    
    /// <summary>
    /// Maps each entrance's accessibility to a rank from 1 (very easy) to 5 (very hard), averages
    /// the ranks, and rounds up with Math.Ceiling before mapping back to a phrase. For example,
    /// Easy, Hard and Hard give 2+4+4 = 10, and 10/3 = 3.33 rounds up to 4, which is "difficult".
    /// Rounding up moves any fractional average toward the harder phrase. The location needs at
    /// least one entrance for the average to be a real number.
    /// </summary>
    private static string GetAccessibility(Location loc)
    {
        var ranking = new Dictionary<Location.Entry.EntryAccessibilities, int>
        {
            { Location.Entry.EntryAccessibilities.VeryHard, 5 },
            { Location.Entry.EntryAccessibilities.Hard, 4 },
            { Location.Entry.EntryAccessibilities.Moderate, 3 },
            { Location.Entry.EntryAccessibilities.Easy, 2 },
            { Location.Entry.EntryAccessibilities.VeryEasy, 1 }
        };
        // Keys are taken from ranking so that the two tables stay in step when a rank value
        // changes.
        var rankToString = new Dictionary<int, string>
        {
            { ranking[Location.Entry.EntryAccessibilities.VeryHard], "very difficult" },
            { ranking[Location.Entry.EntryAccessibilities.Hard], "difficult" },
            { ranking[Location.Entry.EntryAccessibilities.Moderate], "slightly difficult" },
            { ranking[Location.Entry.EntryAccessibilities.Easy], "easy" },
            { ranking[Location.Entry.EntryAccessibilities.VeryEasy], "very easy" }
        };


        var total_access = 0;
        foreach (var e in loc.Entrances)
        {
            total_access += ranking[e.Accessibility];
        }
        // Because of the ceiling, the average stays within 1 to 5 whenever every entrance has a
        // ranked accessibility, so the lookup below finds a key.
        var avg_access = (int)Math.Ceiling((float)total_access / (float)loc.Entrances.Count);

        var accessString = rankToString[avg_access];

        return accessString;
    }
    
    /// <summary>
    /// Weights rooms by size (Large 4, Medium 2, Small 1) and sums the weights. Totals under 10 are
    /// tiny, under 20 small, under 30 medium-sized, and anything else large. For example, three
    /// large, four medium and two small rooms give 12+8+2 = 22, which is medium-sized. A room size
    /// missing from the table throws KeyNotFoundException.
    /// </summary>
    private static string GetLocationSize(Location loc)
    {
        var rooms = loc.Rooms;
        var sized = new Dictionary<Location.Room.RoomSizes, int>
        {
            { Location.Room.RoomSizes.Large, 4 },
            { Location.Room.RoomSizes.Medium, 2 },
            { Location.Room.RoomSizes.Small, 1 }
        };

        int count = 0;
        foreach (var r in rooms)
        {
            count = count + sized[r.RoomSize];
        }

        string sizeString = null;
        if (count < 10)
        {
            sizeString = "tiny";
        }
        else if (count < 20)
        {
            sizeString = "small";
        }
        else if (count < 30)
        {
            sizeString = "medium-sized";
        }
        else
        {
            sizeString = "large";
        }

        return sizeString;
    }

}
