using Tortevik.ItemManager;
using Tortevik.ItemManager.Item;
using Tortevik.MapManager;
using Tortevik;
using Tortevik.LocationManager;
using Tortevik.LocationManager.Location;
using Tortevik.WeatherManager.Weather;
using Tortevik.UserInterface;
using Tortevik.EventManager;
using Tortevik.ZedManager.Zombie;
using Tortevik.SurvivorManager.Survivor;
using Tortevik.DiaryManager;
using Tortevik.ExceptionManager;
using Tortevik.GameManager;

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
            
        i.ItemValue = Item.GameItemValues.Valuable;
        i.Weight = Item.GameItemWeights.Slight;
        i.Durability = 100;
        i.MaxDurability = 100;
        i.IsSpecial = true;
        i.SpecialUse = "Carry more items around.";

        Item.ToolProperties at = i.CreateProperty<Item.ToolProperties>();
        at.CarryingCapacityBonus = 5;

        i.AddNewDistributionRule(Location.ZoningTypes.Suburban, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Mundane, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.None);
        i.AddNewDistributionRule(Location.ZoningTypes.Urban, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Unusual, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        i.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Valuable, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.None);
        items.Add(i);
    }
}
