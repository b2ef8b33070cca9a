/*
 * Builds one Scrap item by passing a prebuilt property list and an empty rule list to the Item
 * constructor. The item gets a ScrapProperties Utility of VariableInteger(20, 40), an Average
 * value and Moderate weight. Four distribution rules across residential and industrial zones are
 * added, and the item is appended to the collection.
 */
using static Tortevik.ItemManager;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.LocationManager;

/// <summary>
/// Add your items to the game here.
/// 
/// Categories
/// 
/// Mundane - Shelter, Weapon, Food, Common materials
/// Unusual - Easier to find in a previously inhabited location
/// Hideous Weapon/Ammo
/// 
///
/// </summary>
public class ZafehouseScript_Item_Tools_Scrap
{

    public static void AddItemsToGame(ref ItemCollection items)
    {

        List<Item.ItemProperty> properties = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> distribution_rules = new List<Item.ItemDistributionRule>();
        // The scrap property is built with new and placed in the list before the item exists,
        // unlike the other items here, which call CreateProperty on an existing item.
        Item.ScrapProperties scrap = new Item.ScrapProperties();
        scrap.Utility = new VariableInteger(20, 40);
        properties.Add(scrap);

        Item i = new Item("Scrap", "Pieces of scrap", properties, distribution_rules);

        i.SpecialUse = "Used in modifying and trap-making";
        i.ItemValue = Item.GameItemValues.Average;
        i.Weight = Item.GameItemWeights.Moderate;

        // Residential sleep rooms get the integer pair 2 and 8, while the industrial rules get 15
        // and 25 or 25 and 50. Every rule is Common, with the first visibility weight Never and
        // the other two High.
        i.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Common, 2, 8, Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Common, 15, 25, Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Common, 15, 25, Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 25, 50, Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);

        items.Add(i);
    }
}
