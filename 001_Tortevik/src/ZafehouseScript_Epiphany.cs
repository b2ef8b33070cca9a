/*
 * Gives a survivor with prejudices in a qualifying library an hourly chance to lose one random
 * prejudice, capped at maxEpiphanies through a counter in GameState.Globals. Initialise seeds that
 * counter and delays the first check by 30 minutes. Each trigger schedules the next check an hour
 * later before any early return. The chance grows with the location's TotalStayDuration, so a long
 * stay makes the epiphany certain.
 */
using System;
using System.Collections.Generic;
using System.Linq;

public class ZafehouseScript_Epiphany {
    static int maxEpiphanies = 1;
    static string epiphanyCountKey = "epiphany_count";
    static int maxHoursSpentAtEpiphanyLoc = 168;
    /// <summary>
    /// When true, baseProbability is ignored and the chance follows the power curve instead.
    /// </summary>
    static bool probabilityApproachesOne = true;
    static double powerCurve = 3;

    readonly static List<Tortevik.LocationManager.LocationTypes> epiphanyLocTypes = new List<Tortevik.LocationManager.LocationTypes> { Tortevik.LocationManager.LocationTypes.Library };
    readonly static float baseProbability = 0.01f;
    readonly static List<string> epiphanyTriggers = new List<string>
    {
            "some holy texts",
            "a statue of a martyr",
            "a tattered mural",
            "a scene depicted on a stained glass window"
    };

    public static void PeriodicEvent_Epiphany_Initialise(ref DateTime first_trigger_date)
    //Called when the object is created. Allows you to override the default initial trigger date
    {
        if (!Tortevik.GameState.Globals.ContainsKey(epiphanyCountKey)) Tortevik.GameState.Globals[epiphanyCountKey] = 0;

        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_Epiphany_OnTrigger(ref DateTime next_trigger_date)
    //Called when the object triggers
    {

        next_trigger_date = next_trigger_date.AddMinutes(60);
        if (GetEpiphanyCount() >= maxEpiphanies) return;

        // Only the first matching library is considered, even if several qualify.
        var loc = Tortevik.GameState.Locations.AllLocations.Where(location =>
            location != null &&
            epiphanyLocTypes.Contains(location.LocationType) &&
            !location.Inaccessible &&
            location.Survivors.Count() > 0 &&
            location.GetZombieCount() == 0
        ).FirstOrDefault();

        if (loc == null) return;

        var survivor = loc.Survivors.Where(s => s.Prejudices.Count > 0).Random();
        if (survivor == null) return;

        var probability = baseProbability;
        if (probabilityApproachesOne)
        {
            // The chance is (TotalStayDuration/60)^3 / 168^3. For example, 5040 gives 84/168 =
            // 0.5, cubed to 0.125. At 10080 it reaches 1, and beyond that every roll passes.
            probability = (float)Math.Pow(loc.TotalStayDuration / 60f, powerCurve) / (float)Math.Pow(maxHoursSpentAtEpiphanyLoc, powerCurve);
        }
        if (Tortevik.GameManager.Random.NextDouble() < probability)
        {
            Tortevik.SurvivorManager.RemoveRandomPrejudice(survivor);

            EntryBuilder e = new EntryBuilder(loc);
            e.AddString(survivor.Name + " was inspired after staring at " + epiphanyTriggers.Random() + " in the " + loc.Name.ToLower() + ". " + survivor.HeShe() + " has left " + survivor.HisHer().ToLower() + " past prejudices behind. ");
            e.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.VeryLow);

            IncrementEpiphanyCount();
        }
    }

    static int GetEpiphanyCount()
    {
        if (!Tortevik.GameState.Globals.ContainsKey(epiphanyCountKey)) Tortevik.GameState.Globals[epiphanyCountKey] = 0;
        return (int)Tortevik.GameState.Globals[epiphanyCountKey];
    }

    static void IncrementEpiphanyCount()
    {
        if (!Tortevik.GameState.Globals.ContainsKey(epiphanyCountKey))
            Tortevik.GameState.Globals[epiphanyCountKey] = 0;
        Tortevik.GameState.Globals[epiphanyCountKey] = (int)Tortevik.GameState.Globals[epiphanyCountKey] + 1;
    }

    public static void DebugForce24Hour()
    {
        // With 24 the curve reaches 1 at a TotalStayDuration of 1440; at 720 the chance is
        // (12/24)^3 = 0.125.
        maxHoursSpentAtEpiphanyLoc = 24;
    }
}
