/*
 * Defines a chess set whose property and first distribution rule are put into lists before the
 * Item constructor is called, then appends it to the caller's collection. A further Residential
 * rule is registered with AddNewDistributionRule after construction.
 */
using System.Collections.Generic;
using System.Linq;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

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

        // This ToolProperties object is added with no bonuses set on it.
        var props0 = new Item.ToolProperties();
        props.Add(props0);

        // This constructor form takes a privacy level as its second argument and the visibility
        // weights as an array. The rule targets Social-purpose private rooms in zone All, while
        // the AddNewDistributionRule calls take no privacy level.
        var rules0 = new Item.ItemDistributionRule
            (
            Location.ZoningTypes.All,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Social,
            Item.ItemDistributionRule.Rarity.Common,
            1, 1,
            new[] { Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low }
            );

        rules.Add(rules0);

        var x = new Item
            (
                name: "Chess set",
                pluralName: "Chess sets",
                properties: props,
                rules: rules
            );

        x.SpecialUse = "Play chess with someone";

        x.Durability = 10;
        x.MaxDurability = 10;

        x.ItemValue = Item.GameItemValues.Low;
        x.Weight = Item.GameItemWeights.VeryHeavy;

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Residential,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Common,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        items.Add(x);
        }
    }
