/*
 * Defines the Wrench as one item that carries both a ToolProperties and a WeaponProperties object.
 * Both objects come from CreateProperty and are filled in before items.Add, the same pattern Kopis
 * and Dory use. Three distribution rules are attached before the item joins the collection.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
public class ZafehouseScript_Item_Wrench
{
    public static void AddItemsToGame(ref ItemCollection items)
	{
		Item wrench = new Item("Wrench", "Wrenches");
		
		wrench.ItemValue = Item.GameItemValues.Low;
		wrench.Weight = Item.GameItemWeights.Moderate;
		wrench.Durability = 100;
		wrench.MaxDurability = 100;
		wrench.NoiseOnUse = MapManager.Loudness.High;
		
        Item.ToolProperties toolStats = wrench.CreateProperty<Item.ToolProperties>();
		// The tool side sets only BuildingBonus, a VariableInteger bounded by 15 and 35.
		toolStats.BuildingBonus = new VariableInteger(15, 35);
		
		Item.WeaponProperties weaponStats = wrench.CreateProperty<Item.WeaponProperties>();
        weaponStats.AccuracyFar = 0;
		weaponStats.AccuracyNear = 25;
		// Close accuracy is three times near accuracy, 75 against 25, while damage is 10 at both
		// ranges.
		weaponStats.AccuracyClose = 75;
		weaponStats.DamageFar = 0;
		weaponStats.DamageNear = 10;
		weaponStats.DamageClose = 10;
		weaponStats.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
		weaponStats.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		// All three rules pass the counts 1, 1 and the weights Low, High, High. Only zoning,
		// purpose and rarity differ, and Common is used just for Industrial storage rooms.
		wrench.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Work, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		wrench.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Work, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		wrench.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(wrench);
	}
}
