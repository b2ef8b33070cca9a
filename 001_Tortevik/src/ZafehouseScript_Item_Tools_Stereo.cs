/*
 * Defines the Stereo item. Its property list and a first distribution rule are passed to the
 * four-argument Item constructor, and its base fields are set afterwards. Two more rules are then
 * attached with AddNewDistributionRule, and only after that is the item added to the collection.
 * Its durability is 10 of 10, against the 100 used by the other items in this program.
 */
using System.Collections.Generic;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using Tortevik;

public class ZafehouseScript_Item_Tools_Stereo
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        List<Item.ItemProperty> stereoProps = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> stereoRules = new List<Item.ItemDistributionRule>();

        // The ToolProperties object goes into the list with no fields set, unlike the Wrench and
        // Hoplon, whose tool bonuses are filled in.
        Item.ToolProperties toolProp = new Item.ToolProperties();
        stereoProps.Add(toolProp);
        
        // Three weights in the order Low, High, High, the same order the Wrench passes inline to
        // its rules.
        Item.ItemDistributionRule.GameItemVisibilityWeight[] stereoVis = new Item.ItemDistributionRule.GameItemVisibilityWeight[] { Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High };
        Item.ItemDistributionRule stereoRule = null;
        
        // Only this rule names a PrivacyLevels value, All. The AddNewDistributionRule calls below
        // take no privacy argument and pass their weights inline.
        stereoRule = new Item.ItemDistributionRule(Location.ZoningTypes.All, Location.Room.PrivacyLevels.All, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Common, 1, 1, stereoVis);
        
        stereoRules.Add(stereoRule);
        Item stereo = new Item("Stereo", "Stereos", stereoProps, stereoRules);

        stereo.SpecialUse = "Play music to attract zombies";
        stereo.Durability = 10;
        stereo.MaxDurability = 10;
        stereo.ItemValue = Item.GameItemValues.VeryGood;
        stereo.Weight = Item.GameItemWeights.Moderate;
        // Both added rules use the weights High, Low, Low, the reverse of the constructor rule's
        // Low, High, High, and differ only in zoning, purpose and rarity.
        stereo.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Work, Item.ItemDistributionRule.Rarity.Rare, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        stereo.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        items.Add(stereo);
    }
}
