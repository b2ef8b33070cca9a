using System.Collections.Generic;
using System.Linq;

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

public class ZafehouseScript_Item_Tools_Chess
    {
    public static void AddItemsToGame
        (
        ref ItemCollection items
        )
        {
        List<Item.ItemProperty> props = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> rules = new List<Item.ItemDistributionRule>();

        var props0 = new Item.ToolProperties();
        props.Add(props0);

        var rules0 = new Item.ItemDistributionRule
            (
            Location.ZoningTypes.Any,
            Location.Room.PrivacyLevels.LockedUp,
            Location.Room.Purposes.Recreation,
            Item.ItemDistributionRule.Rarity.VeryCommon,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Easy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryEasy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHard
            );

        rules.Add(rules0);

        var x = new Item
            (
                name: "Chess set",
                pluralName: "Chess sets",
                properties: props,
                distributionRules: rules
            );

        x.SpecialUse = "Play chess with someone";

        x.Durability = 10;
        x.MaxDurability = 10;

        x.ItemValue = Item.GameItemValues.Low;
        x.Weight = Item.GameItemWeights.VeryHeavy;

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Residential,
            Location.Room.Purposes.Exterior,
            Item.ItemDistributionRule.Rarity.Common,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Easy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryEasy,
            Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHard
        );

        items.Add(x);
        }
    }
