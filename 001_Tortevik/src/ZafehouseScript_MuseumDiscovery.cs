/*
 * Runs a chance, each hour, that survivors at a museum find a crate of items from an item set. The
 * first accessible museum with survivors and no zombies is checked; the chance rises steeply with
 * the museum's total stay time and can be raised by search tasks there. On success a picture entry
 * and a text diary entry are written, the set's items are added to the museum, and a discovery
 * count in GameState.Globals is raised. Once that count reaches maxDiscoveries, or no item sets
 * remain, triggers do nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.DiaryManager;
using static Tortevik.DiaryManager.DiaryEntry;
using static Tortevik.GameManager;
using static Tortevik.TaskManager;

public class ZafehouseScript_MuseumDiscovery
{
    /// <summary>
    /// With a limit of 1, at most one discovery happens per game.
    /// </summary>
    private static int maxDiscoveries = 1;
    private static string discoveryCountKey = "museum_discovery_count"; 

    /// <summary>
    /// Stay time, in hours, at which the probability reaches 1; past it the probability exceeds 1
    /// and every roll succeeds.
    /// </summary>
    private static int maxHoursSpentAtMuseum = 72;
    private static bool probabilityApproachesOne = true;
    /// <summary>
    /// Exponent of the probability curve; a high value keeps the chance near zero until the stay
    /// nears maxHoursSpentAtMuseum.
    /// </summary>
    private static double powerCurve = 7.0;

    private static List<LocationTypes> discoveryLocTypes = new List<LocationTypes>() { LocationTypes.Museum };
    private static float baseProbability = 0.01f;
    private static bool searchBoost = true;
    private static List<string> searchTasks = new List<string>() { "SearchRooms", "Explore"};

    public static void PeriodicEvent_MuseumDiscovery_Initialise(ref DateTime first_trigger_date)
    {
        // Seeds the discovery count with 0 only when it is absent, so a saved count survives; the
        // first run is 30 minutes after the given date.
        if (!GameState.Globals.ContainsKey(discoveryCountKey))
                GameState.Globals[discoveryCountKey, null] = 0;
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_MuseumDiscovery_OnTrigger(ref DateTime next_trigger_date)
    {
        next_trigger_date = next_trigger_date.AddMinutes(60);

        ItemSetHelper.KeyCheck();
        // Stops before any lookup once the discovery limit is reached or ItemSetHelper reports no
        // sets left.
        if (GetDiscoveryCountKey() >= ZafehouseScript_MuseumDiscovery.maxDiscoveries || ItemSetHelper.ItemSetsRemaining() == 0)
            return;
        
        // Only the first matching museum is considered on each trigger, even if several qualify.
        var discLocation = GameState.Locations.AllLocations
            .Where(loc =>
                loc != null &&
                ZafehouseScript_MuseumDiscovery.discoveryLocTypes.Contains(loc.LocationType) &&
                !loc.Inaccessible &&
                loc.Survivors.Count() > 0 &&
                loc.GetZombieCount() == 0)
            .FirstOrDefault();
        if (discLocation == null) return;

        float probability = ZafehouseScript_MuseumDiscovery.baseProbability;
        // Probability becomes (stay hours / 72)^7, replacing the base value: 36 hours gives 0.5^7,
        // about 0.0078; 60 hours gives about 0.279; 72 hours gives 1.
        if (ZafehouseScript_MuseumDiscovery.probabilityApproachesOne)
            probability = (float)Math.Pow((double)(discLocation.TotalStayDuration / 60f), ZafehouseScript_MuseumDiscovery.powerCurve) /
              (float)Math.Pow((double)ZafehouseScript_MuseumDiscovery.maxHoursSpentAtMuseum, ZafehouseScript_MuseumDiscovery.powerCurve);

        // A random survivor present is the finder unless the search boost picks someone else
        // below.
        var searchingSurvivor = discLocation.Survivors.Random();

        if (ZafehouseScript_MuseumDiscovery.searchBoost)
        {
            //Is the best searcher at that museum a specific searcher?
            var bestSearchers = discLocation.ActiveTasks
                .Where(t => ZafehouseScript_MuseumDiscovery.searchTasks.Contains(t.Name));
            // Picks the survivor with the highest effectiveness across all SearchRooms and Explore
            // tasks at the museum.
            var bestSearcher = bestSearchers
                .SelectMany(t => t.AssignedSurvivors, (t, s) => new { t, s })
                .OrderByDescending(c => TaskManager.CalculateSurvivorEffectivenessForTask(c.t, c.s))
                .Select((c) => c.s)
                .FirstOrDefault();
            if (bestSearcher != null)
                searchingSurvivor = bestSearcher;
            
            //Are survivors assigned to a searching task? If so, up the probability
            float ownerEffectiveness = bestSearchers
                .Select(t => t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(t))
                .DefaultIfEmpty(1f)
                .Average();
            // With no search tasks the average defaults to 1, and Math.Max keeps the multiplier at
            // least 1, so the boost never lowers the chance; an average of 2.0 doubles 0.0078 to
            // about 0.0156.
            probability *= Math.Max(1, ownerEffectiveness);
        }

        // The picture entry goes in first, then the text entry naming the finder, the set
        // description and its items.
        if (Tortevik.GameManager.Random.NextDouble() < probability) 
        {
            //Discovery event starts here
            //We add a diary entry with an exciting story, and the items they find.
            AddEntry(discLocation, "museum_discovery.jpg", DX9Renderer.ShaderEffect.Polaroid, "");
            var entry = new EntryBuilder(discLocation);

            var itemSet = ItemSetHelper.DiscoverItemSet();
            var items = itemSet.items;
            entry.AddString(searchingSurvivor.Name + " found an old crate with artifacts for an upcoming exhibit on " + itemSet.description + ". There are a few items in good condition: " + items.ToGroupedString().ToLower() + ". ");
            entry.WriteToDiary(DiaryEntryPriorities.None);

            //The items are added to the museum.
            items.ToList().ForEach(i => discLocation.AddItem(i));
            // Counting the discovery here is what makes the limit check at the top stop later
            // triggers.
            IncrementDiscoveryCount();
        }    
    }
    //This is so that we can have more than one museum discovery before we run out
    private static int GetDiscoveryCountKey()
    {
        // Returns the discovery count, not a key, storing 0 first when the key is missing.
        if (!GameState.Globals.ContainsKey(ZafehouseScript_MuseumDiscovery.discoveryCountKey))
                GameState.Globals[ZafehouseScript_MuseumDiscovery.discoveryCountKey, null] = 0;
        return (int)GameState.Globals[ZafehouseScript_MuseumDiscovery.discoveryCountKey, null];
    }

    private static void IncrementDiscoveryCount()
    {
        if (!GameState.Globals.ContainsKey(ZafehouseScript_MuseumDiscovery.discoveryCountKey))
                GameState.Globals[ZafehouseScript_MuseumDiscovery.discoveryCountKey, null] = 0;
        // Globals holds the count as a boxed object, so it is read, cast to int, raised by one and
        // stored back.
        GameState.Globals[ZafehouseScript_MuseumDiscovery.discoveryCountKey, null] =
            (int)GameState.Globals[ZafehouseScript_MuseumDiscovery.discoveryCountKey, null] + 1;
    }

    //Debugging aids

    public static void DebugForce24Hour()
    {
        // Shortens the full-probability stay to 24 hours, so for example 12 hours of stay gives
        // 0.5^7 instead of (12/72)^7.
        ZafehouseScript_MuseumDiscovery.maxHoursSpentAtMuseum = 24;
    }
}
