/*
 * Builds the can of gasoline item and adds it to the collection passed by reference. It first
 * fills lists of properties and distribution rules and hands them to the Item constructor. It then
 * attaches two more rules through AddNewDistributionRule, so the item ends with three rules.
 */
using System.Collections.Generic;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Item: Gasoline
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_Item_Tools_Gasoline 
{
	public static void AddItemsToGame(ref ItemCollection items)
	{
		List<Item.ItemProperty> props = new List<Item.ItemProperty>();
		List<Item.ItemDistributionRule> rules = new List<Item.ItemDistributionRule>();

		// The tool property is added with none of its bonuses set.
		Item.ToolProperties tool = new Item.ToolProperties();
		props.Add(tool);

		Item.ItemDistributionRule.GameItemVisibilityWeight[] vizRatings = new Item.ItemDistributionRule.GameItemVisibilityWeight[] {
			Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Item.ItemDistributionRule.GameItemVisibilityWeight.High};
		
		// This constructor form also takes a privacy level, PublicRoom, which the
		// AddNewDistributionRule calls below do not pass.
		Item.ItemDistributionRule r = new Item.ItemDistributionRule(Location.ZoningTypes.Residential,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Storage,	
			Item.ItemDistributionRule.Rarity.Common,
			1, 1, vizRatings);
		rules.Add(r);
		
	   // The singular name must stay exactly "Can of gasoline", because the distraction task finds
	   // gasoline by comparing item names with that string.
	   Item gasoline = new Item("Can of gasoline", "Cans of gasoline", props, rules);

		gasoline.InternalTextureName = "item_gasoline.jpg";

		gasoline.CannotBeJunked = true;

		gasoline.SpecialUse = "Start a bonfire to attract zombies from all over town";
		
		// Durability starts at its maximum of 10.
		gasoline.Durability = 10;
		gasoline.MaxDurability = 10;
		gasoline.ItemValue = Item.GameItemValues.VeryGood;
		gasoline.Weight = Item.GameItemWeights.Heavy;


		gasoline.AddNewDistributionRule(Location.ZoningTypes.Industrial,
				Location.Room.Purposes.Work,
				Item.ItemDistributionRule.Rarity.Uncommon, 1, 3,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Never,
				Item.ItemDistributionRule.GameItemVisibilityWeight.High,
				Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		gasoline.AddNewDistributionRule(Location.ZoningTypes.Industrial,
				Location.Room.Purposes.Storage,
				Item.ItemDistributionRule.Rarity.Rare, 0, 1,
				Item.ItemDistributionRule.GameItemVisibilityWeight.High,
				Item.ItemDistributionRule.GameItemVisibilityWeight.Never,
				Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		items.Add(gasoline);

	}
}
