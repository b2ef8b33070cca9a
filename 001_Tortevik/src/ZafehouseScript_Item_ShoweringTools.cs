//#################################################################
// ADD A SHOWER TOOLS, REDUCES STRESS FROM BITEN WHEN TAKING SHOWERS
//#################################################################


public class ZafehouseScript_Item_ShoweringTools
{
/// <summary>
/// Creates a single soap item and gives it a shower tool property and one distribution rule. The
/// item is added to the shared collection only after all of its settings are in place.
/// </summary>
public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
{
		
	Tortevik.ItemManager.Item item = new Tortevik.ItemManager.Item
        ("Bar of soap", "Bars of soap");
	item.NoiseOnUse = Tortevik.MapManager.Loudness.Low;
	item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Low;
    item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Negligible;
    item.Durability = 100;
    item.MaxDurability = 100;
    
	var tool = item.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
	// The shower bonus is a VariableInteger range from 20 to 40, not a fixed number.
	tool.ShowerBonus = new Tortevik.ItemManager.VariableInteger(20,40);

    
    // The arguments are positional: Residential zoning, rooms with the Work purpose, Common
    // rarity, two counts of 1, and then visibility weights Low, Medium and High in that order. How
    // each value is used is decided inside AddNewDistributionRule.
    item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential ,
                                Tortevik.LocationManager.Location.Room.Purposes.Work,
                                Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Common,
                                1,1,
                                Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
                                Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
                                Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
	
    items.Add(item);
}
}
