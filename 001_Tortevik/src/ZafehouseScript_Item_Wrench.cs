using Tortevik.ItemManager;
using Tortevik.LocationManager;
public class ZafehouseScript_Item_Wrench
{
    public static void AddItemsToGame(ref ItemCollection items)
	{
		Item wrench = new Item("Wrench", "Wrenches");
		
		wrench.ItemValue = Item.GameItemValues.LowMediumValue;
		wrench.Weight = Item.GameItemWeights.Medium;
		wrench.Durability = 100;
		wrench.MaxDurability = 100;
		wrench.NoiseOnUse = MapManager.Loudness.Loud;
		
        Item.ToolProperties toolStats = wrench.CreateProperty<Item.ToolProperties>();
		toolStats.BuildingBonus = new VariableInteger(15, 35);
		
		Item.WeaponProperties weaponStats = wrench.CreateProperty<Item.WeaponProperties>();
        weaponStats.AccuracyFar = 0;
		weaponStats.AccuracyNear = 25;
		weaponStats.AccuracyClose = 75;
		weaponStats.DamageFar = 0;
		weaponStats.DamageNear = 10;
		weaponStats.DamageClose = 10;
		weaponStats.WieldRating = Item.WeaponProperties.WieldRatings.OneHand;
		weaponStats.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.BluntForce;
		
		wrench.AddNewDistributionRule(Location.ZoningTypes.BasicResidential, Location.Room.Purposes.Government, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Invisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Display);
		wrench.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Government, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Invisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Display);
		wrench.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Garage, Item.ItemDistributionRule.Rarity.Typical, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Invisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Display);
		
		items.Add(wrench);
	}
}
