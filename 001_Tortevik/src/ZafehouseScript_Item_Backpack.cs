/*
 * Builds a single special Backpack item whose tool property adds 5 to carrying capacity. It gives
 * the item three distribution rules for sleep rooms in residential and commercial zones, and
 * appends it to the collection passed in by reference.
 */
using static Tortevik.ItemManager;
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
public class ZafehouseScript_Item_Backpack
{

    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item i = new Item("Backpack", "Backpacks");
            
        i.ItemValue = Item.GameItemValues.Good;
        i.Weight = Item.GameItemWeights.VeryLight;
        i.Durability = 100;
        i.MaxDurability = 100;
        i.IsSpecial = true;
        i.SpecialUse = "Carry more items around.";

        // The carrying bonus is set on the property object returned by CreateProperty for this
        // item.
        Item.ToolProperties at = i.CreateProperty<Item.ToolProperties>();
        at.CarryingCapacityBonus = 5;

        // Each rule takes zoning, room purpose, rarity, two integers (here 1 and 1) and three
        // visibility weights. The residential rule is Common with its last weight Never, while the
        // commercial ones are Uncommon or Rare.
        i.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Common, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        i.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        i.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        items.Add(i);
    }
}
