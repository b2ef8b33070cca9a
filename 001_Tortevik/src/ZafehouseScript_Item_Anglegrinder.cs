/*
 * Registers one angle grinder in the shared item collection. It sets value, weight, durability and
 * noise, then attaches tool and weapon property objects through CreateProperty. It adds three
 * distribution rules for residential and industrial zones, and only then adds the finished item to
 * items.
 */
using System.Windows.Forms;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;

public class ZafehouseScript_Item_Anglegrinder
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("Angle grinder", "Angle grinders");

        item.ItemValue = Item.GameItemValues.Great;
        item.Weight = Item.GameItemWeights.Heavy;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.NoiseOnUse = Loudness.VeryHigh;

        // Tool properties
        Item.ToolProperties toolProperties = item.CreateProperty<Item.ToolProperties>();
        // The property object is created on the item and filled in place, so nothing has to be
        // attached afterwards.
        toolProperties.BuildingBonus = new VariableInteger(20, 40);
        toolProperties.BarricadingBonus = new VariableInteger(20, 30);

        // Weapon properties
        Item.WeaponProperties weaponProperties = item.CreateProperty<Item.WeaponProperties>();

        // Accuracy rises as range shortens (0 far, 25 near, 75 close), yet damage is highest at
        // near range (10), not close (5).
        weaponProperties.AccuracyFar = 0;
        weaponProperties.AccuracyNear = 25;
        weaponProperties.AccuracyClose = 75;

        weaponProperties.DamageFar = 0;
        weaponProperties.DamageNear = 10;
        weaponProperties.DamageClose = 5;

        weaponProperties.WieldRating = Item.WeaponProperties.WieldRatings.Hard;
        weaponProperties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Common, 0, 1);
        item.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Rare, 1, 1);
        item.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Work, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1);

        // The item is added last, with all settings in place; items is passed by ref but only
        // added to.
        items.Add(item);
    }
}
