using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.MapManager;
using static Tortevik.LocationManager;

/// <summary>
/// This script defines the fireaxe.
/// </summary>
public class ZafehouseScript_Item_Fireaxe
{
	/// <summary>
	/// Adds items defined in this script file to the list of all known items.
	/// </summary>
	/// <param name="items">The collection of all known items, to which items defined in this script file will be added.</param>
	public static void AddItemsToGame(ref ItemCollection items)
	{
		//Create the item
		Item item = new Item("Fire axe", "Fire axes");

		//Item data
		item.ItemValue   = Item.GameItemValues.Average;
		item.Weight      = Item.GameItemWeights.Moderate;
		item.Durability = 100;
		item.MaxDurability = 100;
		item.NoiseOnUse = Loudness.High;

		//Properties
		Item.ToolProperties toolproperties = item.CreateProperty<Item.ToolProperties>();
		toolproperties.DemolitionBonus = new VariableInteger(30, 50);
		item.InternalTextureName = "item_fireaxe.jpg";
		Item.WeaponProperties weaponproperties = item.CreateProperty<Item.WeaponProperties>();
		weaponproperties.AccuracyFar     = new VariableInteger(0);
		weaponproperties.AccuracyNear    = new VariableInteger(50);
		weaponproperties.AccuracyClose   = new VariableInteger(75);
		weaponproperties.DamageFar       = new VariableInteger(0);
		weaponproperties.DamageNear      = new VariableInteger(30);
		weaponproperties.DamageClose     = new VariableInteger(40);
		weaponproperties.WieldRating     = Item.WeaponProperties.WieldRatings.Hard;
		weaponproperties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Slashing;

		//Distribution
		item.AddNewDistributionRule(Location.ZoningTypes.Residential,    Location.Room.Purposes.Storage,    Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		item.AddNewDistributionRule(Location.ZoningTypes.Commercial,       Location.Room.Purposes.Eat,   Item.ItemDistributionRule.Rarity.Rare,     1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Medium, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		//Add the item to the game
		items.Add(item);
	}
}
