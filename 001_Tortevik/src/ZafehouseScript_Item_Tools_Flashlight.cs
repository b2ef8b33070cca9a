/*
 * Defines the "Flashlight" item, which acts both as a search tool and as a light melee weapon, and
 * appends it to the caller's item collection. Tool and weapon property objects are gathered in one
 * list that goes to the Item constructor. Texture, durability, value, weight and noise are then
 * set on the built item. Two spawn rules tie it to residential rooms, and the collection passed by
 * ref is only appended to.
 */
using System.Collections.Generic;
using Tortevik;

 public class ZafehouseScript_Item_Tools_Flashlight
 {
	 #region external variables
 	 //add variable declarations for use outside of this file here
	 //these are specific to _this_ script, and shouldn't be used outside of these
	 //unless you want to risk breaking stuff
	 #endregion
     public static void AddItemsToGame(ref ItemManager.ItemCollection items)
     { // the method here also does not have to be named the same as the script nor the main function
         // Both property objects are added to this list before it is passed to the Item
         // constructor. The distribution list is still empty at that point; spawn rules are
         // attached afterwards through AddNewDistributionRule.
         List<ItemManager.Item.ItemProperty> properties = new List<ItemManager.Item.ItemProperty>();
         List<ItemManager.Item.ItemDistributionRule> distribution = new List<ItemManager.Item.ItemDistributionRule>();

         ItemManager.Item.ToolProperties toolp = new ItemManager.Item.ToolProperties();
         toolp.SearchBonus = new ItemManager.VariableInteger(20, 40);
         toolp.SpotBonus = new ItemManager.VariableInteger(10, 30);


         properties.Add(toolp);


         ItemManager.Item.WeaponProperties weaponp = new ItemManager.Item.WeaponProperties();
         // Far range is zeroed for both accuracy and damage, so the weapon only counts near (50
         // accuracy, 5 damage) and close (75 accuracy, 5 damage).
         weaponp.AccuracyFar = 0;
         weaponp.AccuracyNear = 50;
         weaponp.AccuracyClose = 75;

         weaponp.DamageFar = 0;
         weaponp.DamageNear = 5;
         weaponp.DamageClose = 5;

         weaponp.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
         weaponp.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
         properties.Add(weaponp);
         

         ItemManager.Item newItem = new ItemManager.Item("Flashlight", "Flashlights", properties,  distribution);
         newItem.InternalTextureName = "item_flashlight.jpg";
         // The item starts at 10 of a possible 20 durability, which is half its maximum.
         newItem.Durability = 10;
         newItem.MaxDurability = 20;
         newItem.ItemValue = ItemManager.Item.GameItemValues.VeryGood;
         newItem.Weight = ItemManager.Item.GameItemWeights.Heavy;
         newItem.NoiseOnUse = MapManager.Loudness.Low;
         // Both rules use the same rarity, min/max counts and visibility weights. They differ only
         // in room purpose, Produce here and Sleep below.
         newItem.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Produce, 
                    ItemManager.Item.ItemDistributionRule.Rarity.Common,
                    1,  //min
                    1, //max
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High,
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High,
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium);

         newItem.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Sleep,
                    ItemManager.Item.ItemDistributionRule.Rarity.Common,
                    1,  //min
                    1, //max
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High,
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High,
                    ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium);

         items.Add(newItem);

     }
	 #region global callers
	 #endregion
 }
