/*
 * Builds a light spotting-scope item with a tool spot bonus and adds it to the caller's
 * collection. Unlike the sledgehammer script, the tool property is created first and passed to the
 * Item constructor in a list, together with an empty rule list. The single placement rule is added
 * afterwards through AddNewDistributionRule.
 */
using System.Collections.Generic;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

public class ZafehouseScript_Item_Tools_Scope
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        List<Item.ItemProperty> itemprops = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> itemDistRules = new List<Item.ItemDistributionRule>();
        Item.ToolProperties toolprops = new Item.ToolProperties();
        toolprops.SpotBonus = 50;
        itemprops.Add(toolprops);

        Item scope = new Item(
            "Spotting scope", "Spotting scopes", itemprops, itemDistRules);
        // Scope
        scope.Durability = 2;
        // Durability and its maximum are both 2, so the scope starts at full condition with a very
        // small maximum.
        scope.MaxDurability = 2;
        scope.ItemValue = Item.GameItemValues.Good;
        scope.Weight = Item.GameItemWeights.Light;
        scope.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 2, 2,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        items.Add(scope);
    }
}
