using System.Collections.Generic;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.Effects;
using Tortevik;

public class ZafehouseScript_Item_Tools_Stereo
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        List<Item.ItemProperty> stereoProps = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> stereoRules = new List<Item.ItemDistributionRule>();

        Item.ToolProperties toolProp = new Item.ToolProperties();
        stereoProps.Add(toolProp);
        
        Item.ItemDistributionRule.GameItemVisibilityWeight[] stereoVis = new Item.ItemDistributionRule.GameItemVisibilityWeight[] { Item.ItemDistributionRule.GameItemVisibilityWeight.Invisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Display };
        Item.ItemDistributionRule stereoRule = null;
        
        stereoRule = new Item.ItemDistributionRule(Location.ZoningTypes.Other, Location.Room.PrivacyLevels.Any, Location.Room.Purposes.Residential, Item.ItemDistributionRule.Rarity.Common, 1, 1, stereoVis);
        
        stereoRules.Add(stereoRule);
        Item stereo = new Item("Stereo", "Stereos", stereoProps, stereoRules);

        stereo.SpecialUse = "Play music to attract zombies";
        stereo.Durability = 10;
        stereo.MaxDurability = 10;
        stereo.ItemValue = Item.GameItemValues.HighValue;
        stereo.Weight = Item.GameItemWeights.Medium;
        stereo.AddNewDistributionRule(Location.ZoningTypes.BasicCommercial, Location.Room.Purposes.Electrical, Item.ItemDistributionRule.Rarity.Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden);
        stereo.AddNewDistributionRule(Location.ZoningTypes.BasicResidential, Location.Room.Purposes.Residential, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden, Item.ItemDistributionRule.GameItemVisibilityWeight.Hidden);
        items.Add(stereo);
    }
}
