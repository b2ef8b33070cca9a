/*
 * Keeps item sets in two lists inside the shared game-state Globals: one for sets not yet handed
 * out and one for sets already discovered. Initialise, or KeyCheck on later calls, must run first,
 * because the getters read the lists straight from Globals. AddSet fills the undiscovered list,
 * and DiscoverItemSet moves one random set into the discovered list. ItemSetsRemaining and
 * OutputItemSetStatus only report on the lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.GameState;

public static class ItemSetHelper
{
    private static string itemSetsUndiscoveredKey = "item_sets_key";
    private static string itemSetsDiscoveredKey = "item_sets_discovered_key";
    /// <summary>
    /// Static, so it outlives a cleared Globals within one run; that is why later calls fall
    /// through to KeyCheck, which re-creates any missing list.
    /// </summary>
    private static bool initialised = false;

    public static void Initialise()
    {
        // A new game after another in the same run: the game state, and the sets with it, were cleared.
        if (initialised) { KeyCheck(); return; }

        // Each list is created only when its key is absent, so a list already stored keeps its
        // contents.
        if (!Globals.ContainsKey(itemSetsUndiscoveredKey))
        {
            Globals[itemSetsUndiscoveredKey] = new List<ItemSet>();
        }

        if (!Globals.ContainsKey(itemSetsDiscoveredKey))
        {
            Globals[itemSetsDiscoveredKey] = new List<ItemSet>();
        }

        initialised = true;
    }

    /// <summary>
    /// Check to see if game state has been cleared 
    /// </summary>
    public static void KeyCheck()
    {
        if (!Globals.ContainsKey(itemSetsUndiscoveredKey))
        {
            Globals[itemSetsUndiscoveredKey] = new List<ItemSet>();
        }

        if (!Globals.ContainsKey(itemSetsDiscoveredKey))
        {
            Globals[itemSetsDiscoveredKey] = new List<ItemSet>();
        }
    }

    private static List<ItemSet> GetUndiscoveredSets()
    {
        // Returns the stored list itself, so callers that add or remove items change the game
        // state directly.
        return Globals.GetValue<List<ItemSet>>(itemSetsUndiscoveredKey);
    }

    private static List<ItemSet> GetDiscoveredSets()
    {
        return Globals.GetValue<List<ItemSet>>(itemSetsDiscoveredKey);
    }

    /// <summary>
    /// Add a new item set.
    /// </summary>
    public static void AddSet(ItemSet itemSet)
    {
        List<ItemSet> undiscovered = GetUndiscoveredSets();

        // Rejects the same set twice, then any other set with an equal name; only the undiscovered
        // list is checked, not the discovered one.
        if (undiscovered.Contains(itemSet))
        {
            throw new Exception("Cannot add item set " + itemSet.name + " because it already exists. ");
        }

        if (undiscovered.Where(s => s.name == itemSet.name).Count() > 0)
        {
            throw new Exception("Cannot add item set " + itemSet.name + " because a set with the same name already exists. ");
        }

        undiscovered.Add(itemSet);
    }

    /// <summary>
    /// Returns an item set that hasnt been discovered. The selected set is then marked as found
    /// </summary>
    public static ItemSet DiscoverItemSet()
    {
        List<ItemSet> undiscovered = GetUndiscoveredSets();

        // Returns null instead of throwing once nothing is left, so callers must check for null.
        if (undiscovered.Count == 0) return null;

        ItemSet itemSet = undiscovered.Random();

        // Removing before adding leaves the set in one list only; for example, 3 undiscovered and
        // 0 discovered become 2 and 1.
        undiscovered.Remove(itemSet);

        GetDiscoveredSets().Add(itemSet);

        return itemSet;
    }

    public static int ItemSetsRemaining()
    {
        return GetUndiscoveredSets().Count;
    }

    public static void OutputItemSetStatus()
    {
        DebugHelper debugHelper = new DebugHelper("ItemSet Status");

        debugHelper.Add("Undiscovered", GetUndiscoveredSets().Count);

        foreach (ItemSet itemSet in GetUndiscoveredSets())
        {
            debugHelper.Add(itemSet.name, itemSet.description + itemSet.items.ToGroupedString().ToLower());
        }

        debugHelper.Add("Discovered", GetDiscoveredSets().Count);

        foreach (ItemSet itemSet in GetDiscoveredSets())
        {
            debugHelper.Add(itemSet.name, itemSet.description + itemSet.items.ToGroupedString().ToLower());
        }
            
        debugHelper.OutputToDebugger();
    }
}
