/*
 * Builds one item definition, a spanner, and appends it to the shared collection passed in by
 * reference. The steps run in a fixed order: create the instance, set value, weight, durability
 * and noise, attach a tool property and a weapon property through CreateProperty, and register
 * three distribution rules. The item is added to the collection last, so every setting is already
 * in place when the collection receives it.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;

public class ZafehouseScript_Item_Spanner
{
    public static void AddItemsToGame(ref ItemCollection items)
    {          
        //Create the item instance
        Item mod_item = new Item("Spanner",
            "Spanners");

        mod_item.ItemValue = Item.GameItemValues.Low;
        mod_item.Weight = Item.GameItemWeights.Light;

        //Set item durability and maximum durability with change level where 100 = 100%
        mod_item.Durability = 100;
        mod_item.MaxDurability = 100;        
        mod_item.NoiseOnUse = Loudness.None;
        
        // Tool Properties
        Item.ToolProperties tool_props = mod_item.CreateProperty<Item.ToolProperties>();
        tool_props.BuildingBonus = new VariableInteger(10, 15); // bonus percentage to daily build rate;
        
        // Weapon Properties
        Item.WeaponProperties weapon_props = mod_item.CreateProperty<Item.WeaponProperties>();
        // Accuracy and damage are set per range band. Both are 0 at far range; accuracy climbs
        // from 25 near to 75 close, while damage stays at 10 for near and close.
        weapon_props.AccuracyFar = 0;
        weapon_props.AccuracyNear = 25;
        weapon_props.AccuracyClose = 75;
        weapon_props.DamageFar = 0;
        weapon_props.DamageNear = 10;
        weapon_props.DamageClose = 10;
        weapon_props.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        weapon_props.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        
        //Location
        mod_item.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.Storage,
            Item.ItemDistributionRule.Rarity.Common,
            1,
            1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        
        // This rule uses the same zone, room purpose, counts and visibility weights as the rule
        // above, with Uncommon rarity instead of Common. Residential storage rooms therefore carry
        // two rules for this item.
        mod_item.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.Storage,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1,
            1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        
        // Room purpose None with Uncommon rarity; every other argument matches the two storage
        // rules.
        mod_item.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.None,
            Item.ItemDistributionRule.Rarity.Uncommon,
            1,
            1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        
        items.Add(mod_item);
        
    }
}
