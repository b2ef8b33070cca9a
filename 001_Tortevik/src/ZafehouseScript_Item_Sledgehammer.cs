/*
 * Builds one heavy melee tool item, sets its value, weight, durability, noise, tool and weapon
 * figures and texture, and attaches three placement rules. It then appends the item to the
 * caller's collection. Every property is set before items.Add, so the collection only ever
 * receives the finished item. The collection is passed by ref but is only added to, never
 * replaced.
 */
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;

public class ZafehouseScript_Item_Sledgehammer
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item sledgehammer = new Item(
            "Sledgehammer", "Sledgehammers");
        sledgehammer.ItemValue = Item.GameItemValues.VeryGood;
        sledgehammer.Weight = Item.GameItemWeights.Heavy;
        // Durability and its maximum are both 500, so the hammer starts undamaged.
        sledgehammer.Durability = 500;
        sledgehammer.MaxDurability = 500;
        sledgehammer.NoiseOnUse = Loudness.High;
        // The objects returned by CreateProperty are only configured here and never handed back,
        // so the item is expected to keep them as its tool and weapon properties.
        Item.ToolProperties toolprops = sledgehammer.CreateProperty<Item.ToolProperties>();
        toolprops.DemolitionBonus = new VariableInteger(40, 50);
        Item.WeaponProperties weaponprops = sledgehammer.CreateProperty<Item.WeaponProperties>();
        // Accuracy and damage rise as range closes: zero at far range, 15 and 75 near, 50 and 100
        // close, so the hammer does nothing at a distance.
        weaponprops.AccuracyFar = 0;
        weaponprops.AccuracyNear = 15;
        weaponprops.AccuracyClose = 50;
        weaponprops.DamageFar = 0;
        weaponprops.DamageNear = 75;
        weaponprops.DamageClose = 100;
        weaponprops.WieldRating = Item.WeaponProperties.WieldRatings.Hard;
        weaponprops.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        sledgehammer.InternalTextureName = "item_sledgehammer.jpg";

        // The residential storage rule passes 0, 1 for its two counts with Uncommon rarity, while
        // both industrial rules below pass 1, 1 with Rare; the three visibility weights are the
        // same in all three rules.
        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Uncommon, 0, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Produce, Item.ItemDistributionRule.Rarity.Rare, 1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);


        items.Add(sledgehammer);
    }
}
