/*
 * Defines a pair of pliers as a light, silent tool with a building bonus that can also be used as
 * a weapon. It follows the same step order as the kitchen items: construct, set the basic fields,
 * attach the tool and weapon properties, add three distribution rules, then add the item to the
 * caller's collection.
 */
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using ToolProperties = Tortevik.ItemManager.Item.ToolProperties;
using WeaponProperties = Tortevik.ItemManager.Item.WeaponProperties;

public class ZafehouseScript_Item_Pliers
{
    /// <summary>
    /// Only one item is added. The ref collection is appended to and never reassigned.
    /// </summary>
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item pliers = new Item("Pair of pliers", "Pairs of pliers");
        pliers.ItemValue = Item.GameItemValues.Low;
        pliers.Weight = Item.GameItemWeights.VeryLight;
        pliers.Durability = 100;
        pliers.MaxDurability = 100;
        // The pliers make no noise on use, where every kitchen item is Low.
        pliers.NoiseOnUse = Loudness.None;
        ToolProperties toolProperties = pliers.CreateProperty<ToolProperties>();
        // A BuildingBonus takes the place of the CookingBonus used by the kitchen items, with a
        // range of 10 to 20.
        toolProperties.BuildingBonus = new VariableInteger(10, 20);
        WeaponProperties weaponProperties = pliers.CreateProperty<WeaponProperties>();
        weaponProperties.AccuracyFar = 0;
        weaponProperties.AccuracyNear = 25;
        weaponProperties.AccuracyClose = 75;
        weaponProperties.DamageFar = 0;
        weaponProperties.DamageNear = 5;
        weaponProperties.DamageClose = 5;
		weaponProperties.WieldRating = WeaponProperties.WieldRatings.Easy;
        weaponProperties.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Piercing;

        // Each of the three rules uses the pair 1 and 1 with High first and second weights. Only
        // the Residential Hygiene rule is Rare; the two Industrial rules are Uncommon.
        pliers.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        pliers.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        pliers.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);

		items.Add(pliers);
		
	}
}
