/*
 * Tracks which map locations serve as supply factories for food, medicine and ammo, whether the
 * player has found them, and how much food each food factory has stored. All of this state lives
 * in GameState.Globals under string keys set by the static constructor, so it travels with the
 * game state; the class itself holds only fixed tables of limits and descriptions. Callers run
 * initialise before the getters and register locations either by type through registerDefaults or
 * one at a time. They then raise and lower food counts, and report a registered location to the
 * diary when it is visited in Survive mode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Tortevik;

public class FactoryManager
{
    [ExposeToEngine]
    public enum ResourceTypes
    {
        FOOD,
        MEDICINE,
        AMMO,
        /// <summary>
        /// NONE has no entry in any table here; outputDiscoveryEntry returns early for it, and the
        /// limit lookups would throw KeyNotFoundException for it.
        /// </summary>
        NONE
    }

    private static Dictionary<ResourceTypes, string> resourcePhotos = new Dictionary<ResourceTypes, string>
    {
        { ResourceTypes.FOOD, "fact_greenhouse" },
        { ResourceTypes.MEDICINE, "fact_medicine" },
        { ResourceTypes.AMMO, "fact_ammo" },
    };

    private static Dictionary<ResourceTypes, string> resourceDescriptions = new Dictionary<ResourceTypes, string>
    {
        { ResourceTypes.FOOD, "a greenhouse filled with food-producing plants. It's not enough to feed a whole group, but it's better than nothing" },
        { ResourceTypes.MEDICINE, "a makeshift medical lab. It will be difficult, but there's enough equipment here to make painkillers and antibiotics" },
        { ResourceTypes.AMMO, "an ammunition reloader and supplies. There's enough material and empty shells to last years" },
    };
    

    private static string factory_manager_initialised;
    private static string factory_locations;
    private static string factory_locations_discovered;
    private static string factory_counters_food;

    /// <summary>
    /// Upper bound per resource, read by getDailyLimit; incResourceCounts uses only the FOOD entry,
    /// 24, as its cap.
    /// </summary>
    private static Dictionary<ResourceTypes, int> resourceLimits;
    /// <summary>
    /// Location types that registerDefaults scans for each resource; FOOD lists Farm twice, so
    /// farms are visited in two passes, and the second pass finds each farm already added or the
    /// FOOD cap of one reached.
    /// </summary>
    private static Dictionary<ResourceTypes, List<LocationManager.LocationTypes>> resourceLocTypes;
    /// <summary>
    /// Maximum number of locations registerLocation accepts per resource: one each for food and
    /// medicine, two for ammo.
    /// </summary>
    private static Dictionary<ResourceTypes, int> locationLimits;


    #region Initialisation

    public static bool isInitialised()
    {
        // Reading before initialise stores false under the key, so the flag exists from the first
        // query on.
        if (!GameState.Globals.ContainsKey(factory_manager_initialised))
            GameState.Globals[factory_manager_initialised] = false;
        return (bool)GameState.Globals[factory_manager_initialised];
    }

    /// <summary>
    /// Fills the Globals key names and the fixed tables once, before any member of the class is
    /// used.
    /// </summary>
    static FactoryManager()
    {
        factory_manager_initialised = "SupplyFactoriesInitialised";
        factory_locations = "SupplyFactoryLocations";
        factory_locations_discovered = "SupplyFactoryLocationsDiscovered";
        factory_counters_food = "SupplyFactoryLocationCountersFood";

        resourceLimits = new Dictionary<ResourceTypes, int>
        {
            { ResourceTypes.FOOD, 24 },
            { ResourceTypes.AMMO, 50 * 10 },
            { ResourceTypes.MEDICINE, 24 },
        };

        resourceLocTypes = new Dictionary<ResourceTypes, List<LocationManager.LocationTypes>>()
        {
            { ResourceTypes.FOOD, new List<LocationManager.LocationTypes>() 
            { 
                LocationManager.LocationTypes.Farm,
                LocationManager.LocationTypes.Farm,
            } },
            { ResourceTypes.MEDICINE, new List<LocationManager.LocationTypes>() 
            { 
                LocationManager.LocationTypes.Hospital,
            } },
            { ResourceTypes.AMMO, new List<LocationManager.LocationTypes>() 
            { 
                LocationManager.LocationTypes.PoliceStation,
            } },
        };

        locationLimits = new Dictionary<ResourceTypes, int>
        {
            { ResourceTypes.FOOD, 1 },
            { ResourceTypes.AMMO, 2 },
            { ResourceTypes.MEDICINE, 1 },
        };
    }

    /// <summary>
    /// Sets the flag before creating storage; each container is made only if absent, so an existing
    /// tracker and discovery list survive.
    /// </summary>
    public static void initialise()
    {
        GameState.Globals[factory_manager_initialised] = true;

        if (!GameState.Globals.ContainsKey(factory_locations))
            GameState.Globals[factory_locations] = new Dictionary<ResourceTypes, List<LocationManager.Location>>();

        // Dictionary.Add throws on a key that is already present, so these three lines expect a
        // location map lacking all three resources, as a freshly created one does.
        getFactoryLocations().Add(ResourceTypes.AMMO, new List<LocationManager.Location>());
        getFactoryLocations().Add(ResourceTypes.FOOD, new List<LocationManager.Location>());
        getFactoryLocations().Add(ResourceTypes.MEDICINE, new List<LocationManager.Location>());

        if (!GameState.Globals.ContainsKey(factory_counters_food))
            GameState.Globals[factory_counters_food] = new Dictionary<LocationManager.Location, int>(); //key = location, value = food supply count
        
        if (!GameState.Globals.ContainsKey(factory_locations_discovered))
            GameState.Globals[factory_locations_discovered] = new List<LocationManager.Location>();
    }

    public static int getDailyLimit(ResourceTypes rType)
    {
        return resourceLimits[rType];
    }

    public static Dictionary<LocationManager.Location, int> getResourceTracker()
    {
        return GameState.Globals.GetValue<Dictionary<LocationManager.Location, int>>(factory_counters_food);
    }

    public static Dictionary<ResourceTypes, List<LocationManager.Location>> getFactoryLocations()
    {
        return GameState.Globals.GetValue<Dictionary<ResourceTypes, List<LocationManager.Location>>>(factory_locations);
    }

    public static List<LocationManager.Location> getDiscoveredFactories()
    {
        return GameState.Globals.GetValue<List<LocationManager.Location>>(factory_locations_discovered);
    }

    /// <summary>
    /// Creates an empty list for a resource on first request; the returned list is the one stored
    /// in Globals, so callers that add to it change the saved state directly.
    /// </summary>
    public static List<LocationManager.Location> getFactoryLocationsOfResource(ResourceTypes rType)
    {
        if (!getFactoryLocations().ContainsKey(rType))
            getFactoryLocations().Add(rType, new List<LocationManager.Location>());
        return getFactoryLocations()[rType];
    }

    //Use this for later games when all locations are accessible:
    public static void registerDefaults()
    {
        // Assigns factories by type from every accessible location; because registerLocation stops
        // at locationLimits, the first matching locations in GetAccessible's order win.
        foreach (KeyValuePair<ResourceTypes, List<LocationManager.LocationTypes>> kvp in resourceLocTypes)
        {
            foreach (LocationManager.LocationTypes locType in kvp.Value)
            {
                foreach (LocationManager.Location loc in GameState.Locations.AllLocations.GetAccessible())
                {
                    if (loc.LocationType.Equals(locType))
                    {
                        registerLocation(loc, kvp.Key, true);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Unlike registerLocation, this skips the per-resource cap and the log line, so a resource can
    /// exceed locationLimits by this route.
    /// </summary>
    public static void forceLocationRegister(LocationManager.Location loc, ResourceTypes rType)
    {
        List<LocationManager.Location> locs = getFactoryLocationsOfResource(rType);
        if (!locs.Contains(loc))
            locs.Add(loc);
        if (rType == ResourceTypes.FOOD)
        {
            setResourceTracker(loc);
        }
    }

    public static void registerLocation(LocationManager.Location loc, ResourceTypes rType, bool registerTracker = true)
    {
        List<LocationManager.Location> locs = getFactoryLocationsOfResource(rType);
        // The cap is checked before the duplicate test, so a location already registered under a
        // full resource returns here without logging.
        if (locs.Count() >= locationLimits[rType])
            return;

        DebugManager.Log.Write("Registering: " + loc.GetNameAndAddress(false) + " for " + rType, false);

        if (!locs.Contains(loc))
            locs.Add(loc);

        // Only food factories keep a stored count; other resources never enter the tracker.
        if (registerTracker && rType == ResourceTypes.FOOD)
        {
            setResourceTracker(loc);
        }
    }

    /// <summary>
    /// Starts a location at zero but leaves an existing count unchanged.
    /// </summary>
    public static void setResourceTracker(LocationManager.Location loc)
    {
        if (!getResourceTracker().ContainsKey(loc))
        {
            getResourceTracker().Add(loc, 0);
        }
    }

    public static int getResourceCount(LocationManager.Location loc)
    {
        // Locations without a tracker entry read as zero rather than throwing.
        if (getResourceTracker().ContainsKey(loc))
        {
            return getResourceTracker()[loc];
        }
        return 0;
    }

    public static void incResourceCounts(int val, bool respectResourceLimit = true)
    {
        // The keys are copied to a list first, so the per-location writes in the overload don't
        // run against an open enumerator of the same dictionary.
        foreach (LocationManager.Location loc in getResourceTracker().Keys.ToList())
        {
            incResourceCounts(loc, val, respectResourceLimit);
        }
    }

    public static void incResourceCounts(LocationManager.Location loc, int val, bool respectResourceLimit = true)
    {
        int tempVal = 0;

        // Locations without a tracker entry are ignored, so only locations passed through
        // setResourceTracker accumulate food.
        if (getResourceTracker().ContainsKey(loc))
        {
            tempVal = getResourceTracker()[loc];

            if (respectResourceLimit)
            {
                // With the limit on, the result is capped at the FOOD limit of 24 for every
                // location: 20 plus 3 gives 23, 20 plus 5 gives 24 instead of 25, and a count
                // already at 30 from an unlimited increase drops to 24 on the next call.
                if (tempVal + val < resourceLimits[ResourceTypes.FOOD])
                {
                    tempVal += val;
                }
                else
                {
                    tempVal = resourceLimits[ResourceTypes.FOOD];
                }
            }
            else
            {
                // Without the limit the count grows past 24 with no bound.
                tempVal += val;
            }

            getResourceTracker()[loc] = tempVal;
        }
    }

    public static void decResourceCount(LocationManager.Location loc, int val)
    {
        if (getResourceTracker().ContainsKey(loc))
        {
            int tempVal = getResourceTracker()[loc];
            tempVal -= val;
            getResourceTracker()[loc] = tempVal.Clamp(0, tempVal);
        }
    }

    public static bool isDiscovered(LocationManager.Location loc)
    {
        // A null location counts as undiscovered.
        if (loc == null) return false;
        if (getDiscoveredFactories().Contains(loc))
            return true;
        return false;
    }

    //This function is a massive kludge.
    public static void tryToDiscoverFactoryAtLocation(LocationManager.Location loc, Tortevik.SurvivorManager.SurvivorCollection reporters, bool outputToDiary = true, string discoveryString = null)
    {
        // Discovery happens only in Survive mode and only once per location; a location not
        // registered for any resource stays undiscovered and can be tried again later.
        if (GameManager.CurrentGameMode == GameManager.GameModes.Survive && !isDiscovered(loc))
        {
            foreach (KeyValuePair<ResourceTypes, List<LocationManager.Location>> kvp in getFactoryLocations())
            {
                // A location listed under more than one resource is added to the discovered list
                // and written to the diary once per resource.
                if (kvp.Value.Contains(loc))
                {
                    getDiscoveredFactories().Add(loc);
                    if (outputToDiary)
                    {
                        outputDiscoveryEntry(kvp.Key, loc, reporters, discoveryString);
                    }
                }
            }
        }
    }

    private static void outputDiscoveryEntry(ResourceTypes rType, LocationManager.Location loc, Tortevik.SurvivorManager.SurvivorCollection reporters, string discoveryString = null)
    {
        if (rType == ResourceTypes.NONE) { return; }

        // The photo is looked up by the enum's name, such as "FOOD", in
        // InterfaceManager.SurviveResourcePhotos, and the photo entry goes into the diary before
        // the text entry.
        Tortevik.DX9Renderer.TexturePlus photo = InterfaceManager.SurviveResourcePhotos[rType.ToString()];
        DiaryManager.AddEntry( new Tortevik.DiaryManager.PhotoDiaryEntry( photo, loc ) );
        StringBuilder outputEntry = new StringBuilder();

        if (discoveryString == null)
        {
            // With no reporters the sentence opens with "We"; otherwise the collection's own
            // string form names them, followed by the resource description.
            outputEntry.Append((reporters.Count == 0 ? "We" : reporters.ToString()) + " discovered ");
            outputEntry.Append(resourceDescriptions[rType] + ". ");
        }
        else
        {
            // A supplied discoveryString replaces the whole sentence, description included.
            outputEntry.Append(discoveryString);
        }

        DiaryManager.AddEntry(loc, outputEntry.ToString());
    }

    public static void outputResourceFactoryVariables()
    {
        // Writes two sections to the debugger: every registered location under its resource, then
        // each food tracker entry with its stored count.
        DebugHelper debug = new DebugHelper("Resource factory summary", 30);
        
        debug.Add("Locations");
        foreach (KeyValuePair<ResourceTypes, List<LocationManager.Location>> kvp in getFactoryLocations())
        {
            foreach (LocationManager.Location loc in kvp.Value)
            {
                debug.Add(kvp.Key.ToString(), loc.GetNameAndAddress(false));
            }
        }

        debug.Add("Stored resources");
        foreach (KeyValuePair<LocationManager.Location, int> kvp in getResourceTracker())
        {
            debug.Add(kvp.Key.GetNameAndAddress(false), kvp.Value.ToString());
        }
        debug.OutputToDebugger();
    }

    #endregion


}
