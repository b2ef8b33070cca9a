/*
 * Tracks how far each location's fortifications have been built, as integer levels kept in the
 * shared GameState.Globals table. It also records which fortification photos have already gone
 * into the diary for each location. Every getter first checks that its Globals entry exists and
 * calls initialise if it does not, and a location's level list is created with zeros the first
 * time it is looked up. Enum values double as indices into that list, so the level getters, the
 * complete and incomplete filters and the Has* queries all read the same stored list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;

public class FortificationManager {

    /// <summary>
    /// There is a description for each buildable type but none for NONE, so
    /// GetFortificationTypeDesc(NONE) throws KeyNotFoundException.
    /// </summary>
    private static Dictionary<FortificationManager.FortificationTypes, string> fortificationDescriptions = new Dictionary<FortificationManager.FortificationTypes, string>()
    {
        { FortificationManager.FortificationTypes.WATCHTOWER, "a watchtower. It boosts the range and accuracy of spot reports" },
        { FortificationManager.FortificationTypes.SNIPERNEST, "a sniper's next. Snipers will be quieter and more accurate" },
        { FortificationManager.FortificationTypes.FENCE, "a fence. Zombies will have a hard time reaching the building" }
    };
    private static Dictionary<FortificationManager.FortificationTypes, string> fortificationPhotos = new Dictionary<FortificationManager.FortificationTypes, string>()
    {
        { FortificationManager.FortificationTypes.FENCE, "fortification_fence.jpg" },
        { FortificationManager.FortificationTypes.SNIPERNEST, "fortification_snipernest.jpg" },
        { FortificationManager.FortificationTypes.WATCHTOWER, "fortification_watchtower.jpg" }
    };
    /// <summary>
    /// This is the level at which a fortification counts as finished. Proportions divide by it and
    /// SetFortificationTypeLevel caps at it, but the complete and incomplete filters use the
    /// literals 100 and 0..99 instead of this field.
    /// </summary>
    public static int completedFortLevel = 100;
    /// <summary>
    /// Filled on the first call to GetFortificationsAtLocationByLevel and reused on every later
    /// call.
    /// </summary>
    private static List<FortificationManager.FortificationTypes> CachedFortificationTypes = null;

    /// <summary>
    /// Each value below NONE is also the index of that type's level in a location's list, so the
    /// order 0, 1, 2 must match the stored lists. NONE marks the end and gets no slot.
    /// </summary>
    [ExposeToEngine]
    public enum FortificationTypes
    {
        WATCHTOWER = 0,
        SNIPERNEST = 1,
        FENCE = 2,
        NONE = 3,
    }

    /// <summary>
    /// The dictionary is stored in Globals before any location is set up, so InitialiseLocation and
    /// GetLocFortificationsDict find the key and do not call back into initialise. Only accessible
    /// locations are seeded here; others get their list when first looked up. Entries that already
    /// exist are left alone.
    /// </summary>
    public static void initialise()
    {
        if (!GameState.Globals.ContainsKey(locFortificationDictKey))
        {
            // create the dictionary for tracking location fortifications if it's not yet initialised
            GameState.Globals[locFortificationDictKey] = new Dictionary<Location, List<int>>();
            GetLocFortificationsDict();
            foreach (Location loc in GameState.Locations.AllLocations.GetAccessible())
            {
                InitialiseLocation(loc);
            }
        }
        if (!GameState.Globals.ContainsKey(locFortificationPhotoTrackerDictKey))
        {
            GameState.Globals[locFortificationPhotoTrackerDictKey] = new Dictionary<Location, List<FortificationTypes>>();
        }
    }

    private static void InitialiseLocation(Location loc)
    {
        if (!GameState.Globals.ContainsKey(locFortificationDictKey))
        {
            initialise();
        }
        // Assigning a new list replaces any list already held for loc, which resets its levels.
        // The loop adds one zero per type before NONE, which is three.
        GetLocFortificationsDict()[loc] = new List<int>();
        // initialise each fortification at zero
        for (int i = 0; i < Enum.GetValues(typeof(FortificationTypes)).Length - 1; i++)
        {
            GetLocFortificationsDict()[loc].Add(0);
        }
    }

    // Which fortification photos we've added for each location
    private static string locFortificationPhotoTrackerDictKey = "loc_fortifications_photo_tracker_dict";
    /// <summary>
    /// Adds the diary photo for a fortification type at most once per location; later calls for the
    /// same pair return before the diary is touched.
    /// </summary>
    public static void LogPhotoEntryForLocation(Location loc, FortificationTypes fType)
    {
        var entryDict = GetLocFortificationPhotoLogDict();
        if (!entryDict.ContainsKey(loc))
        {
            // dictionary entry for the location does not exist
            entryDict[loc] = new List<FortificationTypes>();
        }
        if (entryDict[loc].Contains(fType))
        {
            //already logged
            return;
            
        }
        entryDict[loc].Add(fType);
        DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(InterfaceManager.FortificationPhotos[(int)fType], loc));    
    }

    private static Dictionary<Location, List<FortificationTypes>> GetLocFortificationPhotoLogDict()
    {
        if (!GameState.Globals.ContainsKey(locFortificationPhotoTrackerDictKey))
        {
            initialise();
        }
        return GameState.Globals.GetValue<Dictionary<Location, List<FortificationTypes>>>(locFortificationPhotoTrackerDictKey);
    }

    private static string locFortificationDictKey = "loc_fortifications_dict";

    /// <summary>
    /// Returns the stored dictionary itself, so any change made to its lists persists in
    /// GameState.Globals.
    /// </summary>
    private static Dictionary<Location, List<int>> GetLocFortificationsDict()
    {
        if (!GameState.Globals.ContainsKey(locFortificationDictKey))
        {
            initialise();
        }
        return GameState.Globals.GetValue<Dictionary<Location, List<int>>>(locFortificationDictKey);
    }

    /// <summary>
    /// Example: a location seen for the first time gets [0, 0, 0] created and stored. That same
    /// list object is returned, so writing into it changes the saved levels.
    /// </summary>
    public static List<int> GetFortificationsAtLocation(Location loc)
    {
        Dictionary<Location, List<int>> locFortsDict = GetLocFortificationsDict();
        if (!locFortsDict.ContainsKey(loc))
        {
            // dictionary entry for the location does not exist
            InitialiseLocation(loc);
        }
        return GetLocFortificationsDict()[loc];
    }

    /// <summary>
    /// Types that have not been started sit at level 0 and are counted here, so a new location
    /// reports all three types as incomplete.
    /// </summary>
    public static List<FortificationManager.FortificationTypes> GetIncompleteFortificationsAtLocation(Location loc)
    {
        return GetFortificationsAtLocationByLevel(loc, 0, 99);
    }
    // Fortification states that are >= 100% and <= 100%
    public static List<FortificationManager.FortificationTypes> GetCompleteFortificationsAtLocation(Location loc)
    {
        return GetFortificationsAtLocationByLevel(loc, 100, 100);
    }
    /// <summary>
    /// Level i in the location's list is paired with the i-th cached type. Example: levels [100,
    /// 40, 0] with the range 100..100 give [WATCHTOWER], and with the range 0..99 they give
    /// [SNIPERNEST, FENCE].
    /// </summary>
    private static List<FortificationManager.FortificationTypes> GetFortificationsAtLocationByLevel(Location loc, int minSecurityLevel, int maxSecurityLevel)
    {
        List<int> locFortsLevels = GetFortificationsAtLocation(loc);
        List<FortificationManager.FortificationTypes> list = new List<FortificationManager.FortificationTypes>();

        if (CachedFortificationTypes == null)
        {
            CachedFortificationTypes = new List<FortificationManager.FortificationTypes>();
            // Enum.GetValues returns values sorted by value, which keeps the cache in index order.
            foreach (FortificationManager.FortificationTypes fType in Enum.GetValues(typeof(FortificationManager.FortificationTypes)))
            {
                if (fType >= FortificationManager.FortificationTypes.NONE)
                {
                    continue;
                }
                CachedFortificationTypes.Add(fType);
            }
        }
        int i = 0;
        foreach (int level in locFortsLevels)
        {
            if ((level >= minSecurityLevel) && (level <= maxSecurityLevel))
            {
                FortificationManager.FortificationTypes fType = CachedFortificationTypes[i];
                list.Add(fType);
            }
            i++;
        }
        return list;
    }

    /// <summary>
    /// Returns true once the fence photo has been logged for loc and the fence level is above zero,
    /// even if the fence is not yet complete.
    /// </summary>
    public static bool HasFence(Location loc)
    {
        Dictionary<Location, List<FortificationTypes>> photoLogDict = GetLocFortificationPhotoLogDict();
        return photoLogDict.ContainsKey(loc) && photoLogDict[loc].Contains(FortificationTypes.FENCE) && GetFortificationTypeLevel(loc, FortificationTypes.FENCE) > 0;
    }

    public static int GetFortificationTypeLevel(Location loc, FortificationTypes fType)
    {
        List<int> locFortsLevels = GetFortificationsAtLocation(loc);
        return locFortsLevels[(int)fType];
    }

    public static int GetFortificationFenceLevel(Location loc)
    {
        List<int> locFortsLevels = GetFortificationsAtLocation(loc);
        // Index 2 is the FENCE slot.
        return locFortsLevels[2];
    }

    public static float GetFortificationTypeLevelAsProportion(Location loc, FortificationTypes fType)
    {
        List<int> locFortsLevels = GetFortificationsAtLocation(loc);
        // Example: a level of 40 gives 40 / 100 = 0.4.
        return (float)locFortsLevels[(int)fType] / (float)completedFortLevel;
    }

    public static void SetFortificationTypeLevel(Location loc, FortificationTypes fType, int newLevel)
    {
        // Writes into the stored list in place, after passing the new level through Clamp with
        // bounds 0 and completedFortLevel.
        GetFortificationsAtLocation(loc)[(int)fType] = newLevel.Clamp(0, completedFortLevel);
    }

    public static string GetFortificationTypeDesc(FortificationTypes fType)
    {
        return fortificationDescriptions[fType];
    }
    
    /// <summary>
    /// Requires the watchtower to be at exactly the complete level; having started it is not
    /// enough.
    /// </summary>
    public static bool HasWatchTower(Location loc)
    {
        return GetCompleteFortificationsAtLocation(loc).Contains(FortificationManager.FortificationTypes.WATCHTOWER);
    }

    public static bool HasSniperNest(Location loc)
    {
        return GetCompleteFortificationsAtLocation(loc).Contains(FortificationManager.FortificationTypes.SNIPERNEST);
    }

    /// <summary>
    /// Builds one debug table with a row for each type at each stored location. When
    /// skipZeroStateForts is set, types still at level zero are left out.
    /// </summary>
    public static void OutputFortLevels(bool skipZeroStateForts) {
        
        DebugHelper d = new DebugHelper("Location fortification summary", 30);
        Dictionary<Location, List<int>> locFortsDict = GetLocFortificationsDict();
        foreach (KeyValuePair<Location, List<int>> s in locFortsDict)
        {
            Location key = s.Key;
            List<int> value = s.Value;
            for (int i = 0; i < Enum.GetValues(typeof(FortificationTypes)).Length - 1; i++)
            {
                if (!skipZeroStateForts || value[i] > 0) {
                    d.Add(key.GetNameAndAddress(false), "" + (FortificationTypes)i + " " + value[i].ToString());
                }
            }
        }
        
        
        d.OutputToDebugger();
        
    }

}
