using Tortevik.ItemManager;
using Tortevik.ItemManager.Item;
using Tortevik.MapManager;
using System.Collections.Generic;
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
public class ZafehouseScript_Item_Tools_Scrap
{

    public static void AddItemsToGame(ref ItemCollection items)
    {

        List<Item.ItemProperty> properties = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> distribution_rules = new List<Item.ItemDistributionRule>();
        Item.ScrapProperties scrap = new Item.ScrapProperties();
        scrap.Utility = new VariableInteger(20, 40);
        properties.Add(scrap);

        Item i = new Item("Scrap", "Pieces of scrap", properties, distribution_rules);

        i.SpecialUse = "Used in modifying and trap-making";
        i.ItemValue = Item.GameItemValues.Useful;
        i.Weight = Item.GameItemWeights.Average;

        i.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Mundane, 2, 8, Item.ItemDistributionRule.GameItemVisibilityWeight.None, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Mundane, 15, 25, Item.ItemDistributionRule.GameItemVisibilityWeight.None, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Bedroom, Item.ItemDistributionRule.Rarity.Mundane, 15, 25, Item.ItemDistributionRule.GameItemVisibilityWeight.None, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        i.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Vehicle, Item.ItemDistributionRule.Rarity.Mundane, 25, 50, Item.ItemDistributionRule.GameItemVisibilityWeight.None, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);

        items.Add(i);
    }
}
