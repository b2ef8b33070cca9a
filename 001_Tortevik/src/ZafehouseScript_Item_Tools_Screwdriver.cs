using System.Collections.Generic;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using ToolProperties = Tortevik.ItemManager.Item.ToolProperties;
using WeaponProperties = Tortevik.ItemManager.Item.WeaponProperties;

public class ZafehouseScript_Item_Tools_Screwdriver
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        List<Item.ItemProperty> itemProperties = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> itemDistributionRules = new List<Item.ItemDistributionRule>();

  		ToolProperties toolProperties = new ToolProperties();
        toolProperties.BuildingBonus = new VariableInteger(15, 25);
        toolProperties.BarricadingBonus = new VariableInteger(5, 15);
        itemProperties.Add(toolProperties);
        
        
        WeaponProperties weaponProperties = new WeaponProperties();
        weaponProperties.AccuracyFar = 0;
        weaponProperties.AccuracyNear = 25;
        weaponProperties.AccuracyClose = 75;
        weaponProperties.DamageFar = 0;
        weaponProperties.DamageNear = 5;
        weaponProperties.DamageClose = 5;
		weaponProperties.WieldRating = WeaponProperties.WieldRatings.OneHand;
		itemProperties.Add(weaponProperties);
		
        weaponProperties.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Pierce;

	
		Item screwdriver = new Item("Screwdriver", "Screwdrivers", itemProperties, itemDistributionRules);
		screwdriver.Durability = 20;
		screwdriver.MaxDurability = 20;
		screwdriver.ItemValue = Item.GameItemValues.Medium;
		screwdriver.Weight = Item.GameItemWeights.Light;
		screwdriver.NoiseOnUse = Loudness.None;

        screwdriver.AddNewDistributionRule(Location.ZoningTypes.ResOrLight, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.NearlyHidden);
        screwdriver.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.NearlyHidden);
        screwdriver.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.Toolshed, Item.ItemDistributionRule.Rarity.UncommonLow, 2, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.NearlyHidden);
			
		items.Add(screwdriver);
    }
}
