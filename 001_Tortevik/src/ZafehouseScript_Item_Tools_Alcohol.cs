/// <summary>
/// Registers a bottle of spirits through a different route from the other item scripts.
/// AddItemsToGame first builds a property list holding one ToolProperties and a distribution-rule
/// list holding one commercial rule. It passes both lists to the Item constructor. It then sets
/// durability, value, weight and other flags on the item, appends one more rule through
/// AddNewDistributionRule, and adds the item to the collection passed in.
/// </summary>
public class ZafehouseScript_Item_Tools_Alcohol
{
	public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
	{
		System.Collections.Generic.List<Tortevik.ItemManager.Item.ItemProperty> props = new System.Collections.Generic.List<Tortevik.ItemManager.Item.ItemProperty>();
		System.Collections.Generic.List<Tortevik.ItemManager.Item.ItemDistributionRule> dists = new System.Collections.Generic.List<Tortevik.ItemManager.Item.ItemDistributionRule>();
		// The ToolProperties object is created directly and none of its bonuses are set before it
		// goes into the property list.
		Tortevik.ItemManager.Item.ToolProperties tp = new Tortevik.ItemManager.Item.ToolProperties();

		props.Add(tp);

		// The array holds the three visibility weights in the same Medium, Low, High order that
		// the other calls pass as separate arguments.
		Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight[] vis = new Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight[3] {
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High };

		Tortevik.ItemManager.Item.ItemDistributionRule dist = null;
		// This constructor form also takes a privacy level, PublicRoom, which the
		// AddNewDistributionRule calls in these files do not pass.
		dist = new Tortevik.ItemManager.Item.ItemDistributionRule(
				Tortevik.LocationManager.Location.ZoningTypes.Commercial,
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
				Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
				Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare,
				1, 1, vis);

		dists.Add(dist);

		// The constructor receives the prepared property and rule lists instead of having them
		// added one by one afterwards.
		Tortevik.ItemManager.Item item = new Tortevik.ItemManager.Item(
			"Bottle of spirits",
			"Bottles of spirits",
			props,
			dists
			);
		// CannotBeJunked is set to true here and in none of the other item scripts; durability is
		// 10 instead of 100.
		item.CannotBeJunked = true;
		item.SpecialUse = "Takes the edge off a hard day";
		item.Durability = 10;
		item.MaxDurability = 10;
		item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Average;
		item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
		//set up how often the item appears in different places
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Sleep, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1,
				Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
					Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
					Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		//finally add the item to the item collection
		items.Add(item);
	}
}
