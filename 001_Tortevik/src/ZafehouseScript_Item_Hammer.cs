/*
 * Defines the hammer item and appends it to the caller's collection, using the same steps as the
 * circular saw: base stats, then tool and weapon properties from CreateProperty, then three
 * distribution rules, then Add.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;

using System.Windows.Forms;

public class ZafehouseScript_Item_Hammer
    {
    public static void AddItemsToGame
        (
        ref ItemCollection items
        )
        {
        var x = new Item
        (
            name: "Hammer",
            pluralName: "Hammers"
        );

        x.ItemValue = Item.GameItemValues.Low;
        x.Weight = Item.GameItemWeights.VeryHeavy;

        x.Durability = 100;
        x.MaxDurability = 100;

        // ----------------------

        var t = x.CreateProperty<Item.ToolProperties>();

        t.BuildingBonus = new VariableInteger(20, 30);
        t.DemolitionBonus = new VariableInteger(15, 25);
        t.BarricadingBonus = new VariableInteger(25, 35);

        // NoiseOnUse is set on x between the tool and weapon blocks; it belongs to the item
        // itself, not to the property objects t and w.
        x.NoiseOnUse = Loudness.High;

        // ----------------------

        var w = x.CreateProperty<Item.WeaponProperties>();

        // The texture name is set between creating w and filling it in, which works because w
        // stays a local reference that can be filled in later.
        x.InternalTextureName = "item_hammer.jpg";

        // Accuracy rises from 0 far to 75 close, higher than the circular saw's 50. Close damage
        // is only 20 against the saw's 100, and it comes with an Easy wield rating and Crushing
        // damage.
        w.AccuracyFar = 0;
        w.AccuracyNear = 50;
        w.AccuracyClose = 75;

        w.DamageFar = 0;
        w.DamageNear = 15;
        w.DamageClose = 20;

        w.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        w.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        // The residential rule here is Uncommon with counts 1 and 1, where the circular saw is
        // Rare with 0 and 1; the two Industrial rules match the saw's.
        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Residential,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Industrial,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Hygiene,
            Item.ItemDistributionRule.Rarity.Common,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        items.Add(x);
        }
    }
