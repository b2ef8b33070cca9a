/*
 * Gives a survivor with the Mayor occupation a one-time full search of a few preset locations. The
 * lists of known and searched locations live in GameState.Globals under fixed keys, so they
 * persist between triggers. Each hourly OnTrigger picks a mayor at random and finds a location
 * where that mayor is on a search or explore task. If that location is known and not yet searched,
 * its items are all made obvious, it is marked searched, and a diary entry is written. The known
 * list is filled lazily the first time GetKnownMayorLocs finds it empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.DiaryManager;
using static Tortevik.DiaryManager.DiaryEntry;
using static Tortevik.GameManager;
using static Tortevik.ItemManager.Item;
using static Tortevik.TaskManager;

public class ZafehouseScript_MayorEvents
{
    /// <summary>
    /// Upper bound on how many locations the mayor knows; fewer are known if fewer accessible
    /// locations match discoveryLocTypes.
    /// </summary>
    private static int maxLocKnowledge = 5;

    //locations that are known by the mayor - Globals
    private static string knownLocsKey = "locs_known_by_mayor";
    //locations that the mayor has searched - Globals
    private static string searchedLocsKey = "locs_searched_by_mayor";
    private static List<LocationTypes> discoveryLocTypes = new List<LocationTypes>() { LocationTypes.House, LocationTypes.Store,
        LocationTypes.Compound, LocationTypes.Factory, LocationTypes.Diner, LocationTypes.Hospital,
        LocationTypes.PoliceStation, LocationTypes.School, LocationTypes.House,
        LocationTypes.Warehouse, LocationTypes.Farm};

    /// <summary>
    /// Creates both Globals lists if absent, so a loaded game keeps its existing lists, then sets
    /// the first run 30 minutes after the given date.
    /// </summary>
    public static void PeriodicEvent_MayorEvents_Initialise(ref DateTime first_trigger_date)
    {
        if (!GameState.Globals.ContainsKey(knownLocsKey))
            GameState.Globals[knownLocsKey, null] = new List<Location>();
        if (!GameState.Globals.ContainsKey(searchedLocsKey))
            GameState.Globals[searchedLocsKey, null] = new List<Location>();
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_MayorEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        next_trigger_date = next_trigger_date.AddMinutes(60);

        //Try to init locs if this was not done at state initialise
        if (ZafehouseScript_MayorEvents.GetKnownMayorLocs().Count == 0)
            return;

        //If the mayor has visited all of her preferred locations, nothing happens
        if (ZafehouseScript_MayorEvents.GetSearchedLocs().Count ==
            ZafehouseScript_MayorEvents.GetKnownMayorLocs().Count())
            return;

        //randomize the mayors (in case he looks too often), and get the first
        var mayor = GameState.Survivors.AllSurvivors
            .GetSurvivorsOfOccupation("Mayor").ToList()
            .Shuffled().FirstOrDefault();
        // Shuffling before FirstOrDefault picks one mayor at random when several exist; with none,
        // the event does nothing this hour.
        if (mayor == null) 
            return;

        //If the mayor is visiting a place right now,
        //select that location if it exists inside the mayors known locations.
        var location = GameState.Locations.AllLocations.GetAccessible()
            .SelectMany(loc => loc.ActiveTasks, (loc, t) => new { loc, t })
            .Where(c => ((c.t.Name == "SearchRooms" || c.t.Name == "ExploreLocation") && c.t.AssignedSurvivors.Contains(mayor)))
            .Select(c => c.loc)
            .FirstOrDefault();
            
        // Only the first accessible location with a SearchRooms or ExploreLocation task that has
        // the mayor assigned is used; a mayor on other tasks gets nothing.
        if (location == null) 
            return;

        // Checking the searched list here keeps each location to a single bonus search, because it
        // is added to that list below.
        if (ZafehouseScript_MayorEvents.GetKnownMayorLocs().Contains(location) &&
            !ZafehouseScript_MayorEvents.GetSearchedLocs().Contains(location))
        {
            // The discovery attempt is credited to the mayor alone, not to other survivors on the
            // same task.
            SurvivorCollection survivors = new SurvivorCollection();
            survivors.Add(mayor);
            RescueItemHelpers.TryDiscoverItemAtLocation(location, survivors);
            // Every item at the location, found or not, is set to Obvious visibility.
            location.GetAllItems().ToList().ForEach(item => 
                item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious);

            // Once the searched list is as long as the known list, the early return above ends all
            // further work.
            ZafehouseScript_MayorEvents.AddSearchedLoc(location);

            var entry = new EntryBuilder(location);
            entry.AddString(mayor.Name + " has intimate knowledge of the " + location.Name.ToLower() + ". " +
                mayor.HeShe() + " quickly found all concealed and hidden items. The " + location.Name.ToLower() + " is fully searched. ");
            entry.WriteToDiary(DiaryEntryPriorities.None);
        }
    }

    //Assign random accessible locations to the Mayor
    private static void InitialiseLocs()
    {
        // Ordering by a fresh random key per location shuffles the matching locations, and Take
        // keeps at most maxLocKnowledge of them; the result replaces any existing list.
        GameState.Globals[knownLocsKey, null] = 
            GameState.Locations.AllLocations
                .GetAccessible()
                .Where(loc => ZafehouseScript_MayorEvents.discoveryLocTypes.Contains(loc.LocationType))
                .OrderBy(loc => GameManager.Random.NextDouble())
                .Take(maxLocKnowledge)
                .ToList();
    }

    /// <summary>
    /// An empty known list means it has not been filled yet, so it is filled here; if still empty,
    /// OnTrigger returns early.
    /// </summary>
    public static List<Location> GetKnownMayorLocs()
    {
        if (!GameState.Globals.ContainsKey(knownLocsKey))
            GameState.Globals[knownLocsKey, null] = new List<Location>();
        var knownLocs = GameState.Globals.GetValue<List<Location>>(knownLocsKey);
        if (knownLocs.Count() == 0)
            InitialiseLocs();
        // Returns the list held in Globals itself, so changes made through it change the stored
        // state.
        return (List<Location>)GameState.Globals[knownLocsKey, null];
    }

    public static List<Location> GetSearchedLocs()
    {
        if (!GameState.Globals.ContainsKey(searchedLocsKey))
            GameState.Globals[searchedLocsKey, null] = new List<Location>();
        // Creates and stores an empty list when the key is missing, so callers never receive null.
        return (List<Location>)GameState.Globals[searchedLocsKey, null];
    }

    public static void AddSearchedLoc(Location loc)
    {
        if (!GameState.Globals.ContainsKey(searchedLocsKey))
            GameState.Globals[searchedLocsKey, null] = new List<Location>();
        // Appends without a duplicate check; OnTrigger checks Contains before calling this.
        GameState.Globals.GetValue<List<Location>>(searchedLocsKey).Add(loc);
    }

    //Debugging aids

    public static void OutputKnownAndSearched()
    {
        // Writes both lists to the debug log, one location name and address per line.
        Tortevik.DebugManager.Log.Write("==Known mayor locs==");
        foreach (Location loc in ZafehouseScript_MayorEvents.GetKnownMayorLocs())
            Tortevik.DebugManager.Log.Write(loc.GetNameAndAddress());
        Tortevik.DebugManager.Log.Write("==Searched mayor locs==");
        foreach (Location loc in ZafehouseScript_MayorEvents.GetSearchedLocs())
            Tortevik.DebugManager.Log.Write(loc.GetNameAndAddress());
    }
}
