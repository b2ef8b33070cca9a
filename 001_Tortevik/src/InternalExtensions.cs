using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using Location = Tortevik.LocationManager.Location;
using SurvivorCollection = Tortevik.SurvivorManager.SurvivorCollection;

/// <summary>
/// The scripts' own extension methods. Random choices use GameManager.Random, so they follow the game's seed.
/// </summary>
internal static class InternalExtensions
{
    /// <summary>Writes the text to the debug log.</summary>
    public static void StringToConsole(this string str)
    {
        DebugManager.Log.Write(str);
    }

    /// <summary>"a, b and c"; see HelperFunctions.GetStringSeq.</summary>
    public static string GetStringSeq(this List<string> strings, int max_num = 0)
    {
        return HelperFunctions.GetStringSeq(strings, max_num);
    }

    public static string NounToPlural(this int i, string singular, string plural)
    {
        return HelperFunctions.NounToPlural(i, singular, plural);
    }

    public static string NounToPluralWithCount(this int i, string singular, string plural)
    {
        return HelperFunctions.NounToPluralWithCount(i, singular, plural);
    }

    public static string RescueDateToString(this DateTime dt)
    {
        return RescueItemHelpers.RescueDateToString(dt);
    }

    /// <summary>Capitalises the first letter.</summary>
    public static string ToSentenceCase(this string str)
    {
        return string.IsNullOrEmpty(str) ? str : HelperFunctions.LowerCaseToSentenceCase(str);
    }

    /// <summary>Capitalises the first letter and, with addFullStop, ends the text with ". ".</summary>
    public static string ToFormattedSentence(this string str, bool addFullStop = false)
    {
        if (string.IsNullOrEmpty(str)) return str;
        str = str.ToSentenceCase();
        return addFullStop ? str.TrimEnd() + ". " : str;
    }

    /// <summary>Equal strings grouped, for example "a chef, 2 doctors and an engineer".</summary>
    public static string ToGroupedString(this List<string> strings)
    {
        return strings.GroupBy(s => s).Select(g => g.Count() == 1 ? HelperFunctions.AorAnWithString(g.Key) : g.Count() + " " + g.Key + "s").ToList().GetStringSeq();
    }

    /// <summary>The value limited to min and max.</summary>
    public static T Clamp<T>(this T value, T min, T max) where T : IComparable<T>
    {
        if (value.CompareTo(min) < 0) return min;
        return value.CompareTo(max) > 0 ? max : value;
    }

    /// <summary>A random element, or the default when there is none.</summary>
    public static T Random<T>(this IEnumerable<T> source)
    {
        var list = source.ToList();
        return list.Count == 0 ? default(T) : list[GameManager.Random.Next(0, list.Count - 1)];
    }

    /// <summary>A random element, each chosen in proportion to its weight; the default when there is none.</summary>
    public static T GetRandomElementByWeight<T>(this IEnumerable<T> source, Func<T, int> weight)
    {
        var list = source.ToList();
        int roll = GameManager.Random.Next(1, Math.Max(1, list.Sum(weight)));
        foreach (var element in list)
        {
            roll -= weight(element);
            if (roll <= 0) return element;
        }
        return list.LastOrDefault();
    }

    /// <summary>A shuffled copy.</summary>
    public static List<T> Shuffled<T>(this IEnumerable<T> source)
    {
        var list = source.ToList();
        list.Shuffle();
        return list;
    }

    /// <summary>Shuffles the list in place.</summary>
    public static void Shuffle<T>(this List<T> list)
    {
        for (int i = list.Count - 1; i > 0; i--)
        {
            int j = GameManager.Random.Next(0, i);
            T swap = list[i];
            list[i] = list[j];
            list[j] = swap;
        }
    }

    /// <summary>Runs the action on the object and returns it.</summary>
    public static T With<T>(this T obj, Action<T> action)
    {
        action(obj);
        return obj;
    }

    public static List<Location> GetAccessible(this List<Location> locations)
    {
        return locations.Where(l => !l.Inaccessible).ToList();
    }

    public static List<Location> GetLocationsByType(this List<Location> locations, LocationManager.LocationTypes type)
    {
        return locations.Where(l => l.LocationType == type).ToList();
    }

    /// <summary>Locations with at least min survivors.</summary>
    public static List<Location> GetPopulated(this List<Location> locations, int min)
    {
        return locations.Where(l => l.Survivors.Count >= min).ToList();
    }

    /// <summary>Locations stayed at for at least the hours in all, longest first.</summary>
    public static List<Location> GetLocationsByTotalDurationStayed(this List<Location> locations, int hours)
    {
        return locations.Where(l => l.TotalStayDuration >= hours * 60).OrderByDescending(l => l.TotalStayDuration).ToList();
    }

    /// <summary>Locations stayed at for at least the hours since survivors last arrived, longest first.</summary>
    public static List<Location> GetLocationsByCurrentDurationStayed(this List<Location> locations, int hours)
    {
        return locations.Where(l => l.StayDuration >= hours * 60).OrderByDescending(l => l.StayDuration).ToList();
    }

    /// <summary>
    /// Of the locations in the list that neighbour the origin, the one with the fewest zombies inside and around it,
    /// other than the origin itself when excludeOrigin; the origin when there is none.
    /// </summary>
    public static Location GetSafestNeighbour(this List<Location> locations, Location origin, bool excludeOrigin)
    {
        var neighbours = LocationManager.GetRandomLocationsFromLocationByDistance(origin, LocationManager.LocationSearchDistance.Neighbour).ToList();
        return locations.Where(l => neighbours.Contains(l) && !(excludeOrigin && l == origin))
            .OrderBy(l => l.GetZombieCount() + l.GetAdjacentZombies(Location.ZombieFilters.All).Count).FirstOrDefault() ?? origin;
    }

    /// <summary>The survivors of all the locations who are on an active task of that name.</summary>
    public static SurvivorCollection GetSurvivorsOnActiveTask(this List<Location> locations, string taskName)
    {
        return new SurvivorCollection(locations.SelectMany(l => l.GetSurvivorsOnActiveTask(taskName)));
    }
}
