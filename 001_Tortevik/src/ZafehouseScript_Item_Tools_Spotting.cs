/*
 * Defines binoculars as an item with a spotting bonus and appends it to the caller's collection.
 * The tool property goes into a list passed to the constructor along with an empty rules list. All
 * three distribution rules are added afterwards through AddNewDistributionRule.
 */
using System.Collections.Generic;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

using System.Windows.Forms;

public class ZafehouseScript_Item_Tools_Spotting
    {
    public static void AddItemsToGame
        (
        ref ItemCollection items
        )
        {
        List<Item.ItemProperty> props = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> rules = new List<Item.ItemDistributionRule>();

        Item.ToolProperties props0 = new Item.ToolProperties();
        // SpotBonus, from the pair 25 and 35, is the only bonus set; the building, demolition and
        // barricading bonuses used by the saw and hammer are not touched.
        props0.SpotBonus = new VariableInteger(25, 35);
        props.Add(props0);

        var x = new Item
        (
            name: "Pair of binoculars",
            pluralName: "Pairs of binoculars",
            properties: props,
            rules: rules
        );

        x.InternalTextureName = "item_binoculars.jpg";

        // Durability and its maximum are both 5, half the chess set's 10 and a twentieth of the
        // tools' 100.
        x.Durability = 5;
        x.MaxDurability = 5;

        x.ItemValue = Item.GameItemValues.VeryLow;
        x.Weight = Item.GameItemWeights.VeryHeavy;

        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Residential,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Rare,
            1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

        // The Commercial rule is the only rule in the document with the count pair 1 and 2.
        x.AddNewDistributionRule
        (
            Location.ZoningTypes.Commercial,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Common,
            1, 2,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low
        );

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

        items.Add(x);
        }
    }
