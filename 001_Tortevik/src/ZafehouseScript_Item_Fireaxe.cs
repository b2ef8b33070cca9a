using Tortevik;
using Tortevik.ItemManager;
using Tortevik.ItemManager.ItemActionEvents;
using Tortevik.MapManager;
using Tortevik.LocationManager;
using Tortevik.CharacterManager;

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
		item.ItemValue   = Item.GameItemValues.Normal;
		item.Weight      = Item.GameItemWeights.NotVeryHeavy;
		item.Durability = 100;
		item.MaxDurability = 100;
		item.NoiseOnUse = Loudness.Loud;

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
		weaponproperties.WieldRating     = Item.WeaponProperties.WieldRatings.TwoHanded;
		weaponproperties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Sharp;

		//Distribution
		item.AddNewDistributionRule(Location.ZoningTypes.Suburban,    Location.Room.Purposes.Warehouse,    Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Normal, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible);
		item.AddNewDistributionRule(Location.ZoningTypes.Urban,       Location.Room.Purposes.Refrigerator,   Item.ItemDistributionRule.Rarity.Rare,     1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Normal, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible);
		item.AddNewDistributionRule(Location.ZoningTypes.Rural, Location.Room.Purposes.Warehouse, Item.ItemDistributionRule.Rarity.Very_Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Normal, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible);

		//Add the item to the game
		items.Add(item);
	}
}
