/*
 * Defines the special "Motion sensor" item and adds it to the item collection passed in. It is set
 * to top value, heavy weight, full durability and low noise, and given a spotting bonus through
 * its tool properties.
 */
using Items = Tortevik.ItemManager;
using MapManager = Tortevik.MapManager;

public class ZafehouseScript_Item_StrangersSensor
{
	public static void AddItemsToGame(ref Items.ItemCollection items)
	{
		Items.Item tempItem = new Items.Item("Motion sensor", "Motion sensors");

		tempItem.IsSpecial = true;
		tempItem.ItemValue = Items.Item.GameItemValues.Fantastic;
		tempItem.Weight = Items.Item.GameItemWeights.Heavy;
		tempItem.Durability = 100;
		tempItem.MaxDurability = 100;
		tempItem.SpecialUse = "Spots all zombies around location. Works remotely.";
		tempItem.NoiseOnUse = MapManager.Loudness.Low;

		// The spotting bonus sits on a tool property created on the item, so code that looks up
		// ToolProperties finds it.
		var tool_properties = tempItem.CreateProperty<Items.Item.ToolProperties>();
		tool_properties.SpotBonus = 80;

		tempItem.CurrentVisibility = Items.Item.ItemDistributionRule.GameItemVisibility.Obvious;
		items.Add(tempItem);
	}
}
