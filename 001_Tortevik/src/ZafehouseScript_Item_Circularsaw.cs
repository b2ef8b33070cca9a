using Tortevik;
using Tortevik.ItemManager;
using Tortevik.FormManager;
using Tortevik.EventManager;
using Tortevik.LocationManager;
using Tortevik.ShopManager;
using Tortevik.ScriptManager;
using Tortevik.DebugManager;
using Tortevik.MapManager;
using Tortevik.RescueItemManager;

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

        x.ItemValue = Item.GameItemValues.Medium;
        x.Weight = Item.GameItemWeights.Heavy;

        x.Durability = 100;
        x.MaxDurability = 100;

        x.NoiseOnUse = Loudness.Very;

        // ----------------------

        var t = x.CreateProperty<Item.ToolProperties>();

        t.BuildingBonus = new VariableInteger(20, 40);
        t.DemolitionBonus = new VariableInteger(10, 15);
        t.BarricadingBonus = new VariableInteger(30, 50);

        // ----------------------

        x.InternalTextureName = "item_circularsaw.jpg";

        // ----------------------

        var w = x.CreateProperty<Item.WeaponProperties>();

        w.AccuracyFar = 0;
        w.AccuracyNear = 25;
        w.AccuracyClose = 50;

        w.DamageFar = 0;
        w.DamageNear = 25;
        w.DamageClose = 100;

        w.WieldRating = Item.WeaponProperties.WieldRatings.VeryHard;
        w.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Cutting;

        // ----------------------

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Rural,
            Location.Room.Purposes.Misc,
            Item.ItemDistributionRule.Rarity.Rare,
            0, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Easy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryEasy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHard
        );

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Misc,
            Item.ItemDistributionRule.Rarity.Medium,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Easy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryEasy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHard
        );

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Laundry,
            Item.ItemDistributionRule.Rarity.Common,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Easy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryEasy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHard
        );

        items.Add(x);

        // -----------------------
        }
    }
