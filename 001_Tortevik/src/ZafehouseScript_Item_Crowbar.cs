using Tortevik;
using Tortevik.ZombieManager;
using Tortevik.ItemManager;
using Tortevik.ItemManager.DataStructures;
using Tortevik.LocationManager;
using Tortevik.SurvivorManager;
using Tortevik.InterfaceManager;
using Tortevik.AudioManager;
using Tortevik.ScriptManager;

public class ZafehouseScript_Item_Crowbar 
{
	public static void AddItemsToGame(ref ItemCollection items)
	{
		Item crowbar = new Item("Crowbar", "Crowbars");

		crowbar.ItemValue = Item.GameItemValues.Standard;
		crowbar.Weight = Item.GameItemWeights.Heavy;
		crowbar.Durability = 100;
		crowbar.MaxDurability = 100;
		crowbar.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
		
		Item.ToolProperties tool = crowbar.CreateProperty<Item.ToolProperties>();
		tool.SearchBonus = new VariableInteger(10, 20);
		tool.BuildingBonus = new VariableInteger(5, 15);
		tool.DemolitionBonus = new VariableInteger(15, 30);
		tool.BarricadingBonus = new VariableInteger(10, 15);

		Item.WeaponProperties weapon = crowbar.CreateProperty<Item.WeaponProperties>();
		weapon.AccuracyFar = 0;
		weapon.AccuracyNear = 50;
		weapon.AccuracyClose = 75;
		weapon.DamageFar = 0;
		weapon.DamageNear = 20;
		weapon.DamageClose = 25;
		weapon.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.SingleHanded;
		weapon.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		

		crowbar.AddNewDistributionRule(Location.ZoningTypes.ZoneHouse,
			Location.Room.Purposes.Storage,
			Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
			Item.ItemDistributionRule.GameItemVisibilityWeight.Rare,
			Item.ItemDistributionRule.GameItemVisibilityWeight.Absent,
			Item.ItemDistributionRule.GameItemVisibilityWeight.Common);

		crowbar.AddNewDistributionRule(Location.ZoningTypes.ZoneLight,
				Location.Room.Purposes.Storage,
				Item.ItemDistributionRule.Rarity.Standard, 1, 1,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Rare,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Absent,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Common);

		items.Add(crowbar);

	}
}
