/*
 * Defines a deck of playing cards item and adds it to the shared collection. Its tool property and
 * first distribution rule are gathered into lists and passed to the Item constructor. One more
 * rule is then appended with AddNewDistributionRule, and the stats are set before the item is
 * added.
 */
using System.Collections.Generic;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

public class ZafehouseScript_Item_Tools_Playingcards
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        // Tool Properties
        List<Item.ItemProperty> item_props = new List<Item.ItemProperty>();
        List<Item.ItemDistributionRule> item_rules = new List<Item.ItemDistributionRule>();

        Item.ToolProperties tool_props = new Item.ToolProperties();
        item_props.Add(tool_props);
        
        Item.ItemDistributionRule.GameItemVisibilityWeight iv_ra_1 = Item.ItemDistributionRule.GameItemVisibilityWeight.Medium;
               
        // The visibility weights go into the array in Medium, Low, High order, which is the same
        // order the three weights are passed to AddNewDistributionRule below.
        Item.ItemDistributionRule.GameItemVisibilityWeight[] ivs_ra = new Item.ItemDistributionRule.GameItemVisibilityWeight[] { iv_ra_1
            ,Item.ItemDistributionRule.GameItemVisibilityWeight.Low
            ,Item.ItemDistributionRule.GameItemVisibilityWeight.High}; 
        
        Item.ItemDistributionRule ra_office = null;
    
        // Room Accommodation
        ra_office = new Item.ItemDistributionRule(
            Location.ZoningTypes.All, 
            Location.Room.PrivacyLevels.PublicRoom, 
            Location.Room.Purposes.Work, 
            Item.ItemDistributionRule.Rarity.Uncommon, 
            1, 
            1, 
            ivs_ra
            );

    
        item_rules.Add(ra_office);

        Item mod_item = new Item("Deck of playing cards",
        "Decks of playing cards", item_props, item_rules);
        mod_item.CannotBeJunked = true;

        //Item Uses
        mod_item.SpecialUse = "Play solitaire, stay focused";

        //Item Stats
        mod_item.Durability = 10;
        mod_item.MaxDurability = 10;
        mod_item.ItemValue = Item.GameItemValues.Low;
        mod_item.Weight = Item.GameItemWeights.VeryLight;

        //Location
        mod_item.AddNewDistributionRule(Location.ZoningTypes.Commercial,
            Location.Room.Purposes.Eat,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1,
            1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        
        items.Add(mod_item);
    }
}
