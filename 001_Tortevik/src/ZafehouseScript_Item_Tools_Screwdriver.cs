/*
 * Builds a screwdriver in a different order from the other item scripts. The tool and weapon
 * properties are created on their own and collected in a list, and that list is passed with a
 * distribution rule list to a four-argument Item constructor. The basic fields are set only after
 * construction, and three distribution rules are then added through AddNewDistributionRule before
 * the item goes into the caller's collection.
 */
using System.Collections.Generic;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using ToolProperties = Tortevik.ItemManager.Item.ToolProperties;
using WeaponProperties = Tortevik.ItemManager.Item.WeaponProperties;

public class ZafehouseScript_Item_Tools_Screwdriver
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        // These two lists feed the constructor, which is why System.Collections.Generic is
        // imported. The rule list is still empty when it is passed in.
        List<Item.ItemProperty> itemProperties = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> itemDistributionRules = new List<Item.ItemDistributionRule>();

  		ToolProperties toolProperties = new ToolProperties();
        // The screwdriver carries two bonuses, BuildingBonus of 15 to 25 and BarricadingBonus of 5
        // to 15.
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
		weaponProperties.WieldRating = WeaponProperties.WieldRatings.Easy;
		itemProperties.Add(weaponProperties);
		
        weaponProperties.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Piercing;

	
		// The constructor receives the properties directly, so no CreateProperty calls are made
		// for this item.
		Item screwdriver = new Item("Screwdriver", "Screwdrivers", itemProperties, itemDistributionRules);
		// Durability and MaxDurability are 20, well below the 100 used by the pliers and the
		// kitchen items.
		screwdriver.Durability = 20;
		screwdriver.MaxDurability = 20;
		screwdriver.ItemValue = Item.GameItemValues.Average;
		screwdriver.Weight = Item.GameItemWeights.Light;
		screwdriver.NoiseOnUse = Loudness.None;

        screwdriver.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        screwdriver.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        // The Industrial Storage rule has the pair 2 and 2; the other two rules use 1 and 1.
        screwdriver.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 2, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
			
		items.Add(screwdriver);
    }
}
