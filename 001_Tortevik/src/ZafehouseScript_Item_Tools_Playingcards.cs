using System.Collections.Generic;
using Tortevik;
using Tortevik.ActivityManager;
using Tortevik.ConversationManager;
using Tortevik.DebugManager;
using Tortevik.DiaryManager;
using Tortevik.InterfaceManager;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.Maths;
using Tortevik.ProjectManager;
using Tortevik.SurvivorManager;
using Tortevik.Utilities;
using Tortevik.WorldManager;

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
               
        Item.ItemDistributionRule.GameItemVisibilityWeight[] ivs_ra = new Item.ItemDistributionRule.GameItemVisibilityWeight[] { iv_ra_1
            ,Item.ItemDistributionRule.GameItemVisibilityWeight.Low
            ,Item.ItemDistributionRule.GameItemVisibilityWeight.High}; 
        
        Item.ItemDistributionRule ra_office = null;
    
        // Room Accommodation
        ra_office = new Item.ItemDistributionRule(
            Location.ZoningTypes.Multiple, 
            Location.Room.PrivacyLevels.Public, 
            Location.Room.Purposes.Office, 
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
        mod_item.Weight = Item.GameItemWeights.VeryLow;

        //Location
        mod_item.AddNewDistributionRule(Location.ZoningTypes.Retail,
            Location.Room.Purposes.Cafe,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1,
            1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        
        items.Add(mod_item);
    }
}
