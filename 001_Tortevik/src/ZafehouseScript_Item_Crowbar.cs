/*
 * Builds one crowbar item that serves both as a tool and as a close-range weapon, then adds it to
 * the collection passed by reference. Base stats are set first, then tool and weapon properties
 * are created on the item itself, then two distribution rules are attached. The item is added to
 * the collection only as the last step, once it is fully configured.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

public class ZafehouseScript_Item_Crowbar 
{
	public static void AddItemsToGame(ref ItemCollection items)
	{
		Item crowbar = new Item("Crowbar", "Crowbars");

		crowbar.ItemValue = Item.GameItemValues.Average;
		crowbar.Weight = Item.GameItemWeights.Heavy;
		// Durability starts equal to MaxDurability, so a newly made crowbar is at full condition.
		crowbar.Durability = 100;
		crowbar.MaxDurability = 100;
		crowbar.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
		
		Item.ToolProperties tool = crowbar.CreateProperty<Item.ToolProperties>();
		tool.SearchBonus = new VariableInteger(10, 20);
		tool.BuildingBonus = new VariableInteger(5, 15);
		tool.DemolitionBonus = new VariableInteger(15, 30);
		tool.BarricadingBonus = new VariableInteger(10, 15);

		Item.WeaponProperties weapon = crowbar.CreateProperty<Item.WeaponProperties>();
		// Far accuracy and far damage are both zero, while the near and close values are set
		// higher, so all of its weapon values are for short range.
		weapon.AccuracyFar = 0;
		weapon.AccuracyNear = 50;
		weapon.AccuracyClose = 75;
		weapon.DamageFar = 0;
		weapon.DamageNear = 20;
		weapon.DamageClose = 25;
		weapon.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		weapon.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		

		crowbar.AddNewDistributionRule(Location.ZoningTypes.Residential,
			Location.Room.Purposes.Storage,
			Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
			Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Item.ItemDistributionRule.GameItemVisibilityWeight.Never,
			Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		crowbar.AddNewDistributionRule(Location.ZoningTypes.Industrial,
				Location.Room.Purposes.Storage,
				Item.ItemDistributionRule.Rarity.Common, 1, 1,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Never,
				Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		items.Add(crowbar);

	}
}
