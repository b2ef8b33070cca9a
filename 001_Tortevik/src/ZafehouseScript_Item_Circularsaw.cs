/*
 * Builds one circular saw item and appends it to the caller's item collection. AddItemsToGame sets
 * value, weight, durability and noise on a new Item, then fills in the tool and weapon property
 * objects returned by CreateProperty. It then sets the texture, registers three distribution rules
 * and calls Add only after all of these settings are made.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;

using System.Windows.Forms;

public class ZafehouseScript_Item_Circularsaw
    {
    public static void AddItemsToGame
        (
        ref ItemCollection items
        )
        {
        var x = new Item
        (
            name: "Circular saw",
            pluralName: "Circular saws"
        );

        x.ItemValue = Item.GameItemValues.Average;
        x.Weight = Item.GameItemWeights.Heavy;

        // Durability and MaxDurability are both 100, so current durability starts equal to its
        // maximum.
        x.Durability = 100;
        x.MaxDurability = 100;

        x.NoiseOnUse = Loudness.VeryHigh;

        // ----------------------

        var t = x.CreateProperty<Item.ToolProperties>();

        // Each bonus is a VariableInteger built from a pair of numbers, for example 20 and 40 for
        // building, against the hammer's 20 and 30.
        t.BuildingBonus = new VariableInteger(20, 40);
        t.DemolitionBonus = new VariableInteger(10, 15);
        t.BarricadingBonus = new VariableInteger(30, 50);

        // ----------------------

        x.InternalTextureName = "item_circularsaw.jpg";

        // ----------------------

        var w = x.CreateProperty<Item.WeaponProperties>();

        // Far accuracy and damage are 0, so the weapon figures only carry values at near and close
        // range; close damage of 100 is five times the hammer's 20.
        w.AccuracyFar = 0;
        w.AccuracyNear = 25;
        w.AccuracyClose = 50;

        w.DamageFar = 0;
        w.DamageNear = 25;
        w.DamageClose = 100;

        w.WieldRating = Item.WeaponProperties.WieldRatings.Hard;
        w.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Slashing;

        // ----------------------

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Residential,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Rare,
            0, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        // This rule differs from the residential one in zone, rarity and its count pair: 1 and 1
        // here against 0 and 1 there. The visibility weights are Medium, High, Low in all three
        // rules.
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

        // Industrial rooms with the Hygiene purpose get a Common rule in addition to the Uncommon
        // Industrial rule with purpose None.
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

        // -----------------------
        }
    }
