using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.MapManager;
using static Tortevik.LocationManager;

/// <summary>
/// This script defines the welder.
/// </summary>
public class ZafehouseScript_Item_Welder
{
	/// <summary>
	/// Adds items defined in this script file to the list of all known items.
	/// </summary>
	/// <param name="items">The collection of all known items, to which items defined in this script file will be added.</param>
	public static void AddItemsToGame(ref ItemCollection items)
	{
		//Create the item
		Item item = new Item("Welder", "Welders");

		//Item data
		item.ItemValue   = Item.GameItemValues.VeryGood;
		item.Weight      = Item.GameItemWeights.Moderate;
		item.Durability = 100;
		item.MaxDurability = 100;
		item.NoiseOnUse = Loudness.Medium;

		//Properties
		Item.ToolProperties toolproperties = item.CreateProperty<Item.ToolProperties>();
		toolproperties.BuildingBonus = new VariableInteger(20, 40);
		toolproperties.BarricadingBonus = new VariableInteger(40, 50);
		Item.WeaponProperties weaponproperties = item.CreateProperty<Item.WeaponProperties>();

		item.InternalTextureName = "item_welder.jpg";

		weaponproperties.AccuracyFar     = new VariableInteger(0);
		weaponproperties.AccuracyNear    = new VariableInteger(25);
		weaponproperties.AccuracyClose   = new VariableInteger(50);
		weaponproperties.DamageFar       = new VariableInteger(0);
		weaponproperties.DamageNear      = new VariableInteger(15);
		weaponproperties.DamageClose     = new VariableInteger(25);
		weaponproperties.WieldRating     = Item.WeaponProperties.WieldRatings.Easy;
		weaponproperties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

		//Distribution
		item.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		item.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage,   Item.ItemDistributionRule.Rarity.Rare,     1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);


		//Add the item to the game
		items.Add(item);
	}
}
