/// <summary>
/// Registers a drill as a game item. AddItemsToGame builds one Item and sets its value, weight,
/// durability and noise. It then fills in tool and weapon property objects obtained from
/// CreateProperty and adds three distribution rules. Only after that does it add the item to the
/// collection passed in by reference. The method keeps no state of its own, so everything it
/// configures lives on the new item.
/// </summary>
public class ZafehouseScript_Item_Drill
{
	public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
	{
		Tortevik.ItemManager.Item item = new Tortevik.ItemManager.Item(
			"Drill", //singluar name
			"Drills" //plural
			);
		item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Low;
		item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Light;
		// MaxDurability is set to the same 100 as Durability, so the drill starts at full
		// durability.
		item.Durability = 100;
		item.MaxDurability = 100;
		item.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;

		// CreateProperty takes the property type as its generic argument and returns the object
		// that the next lines fill in; each bonus is a VariableInteger built from two numbers,
		// here 20 and 30 for building.
		Tortevik.ItemManager.Item.ToolProperties tP = item.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
		tP.BuildingBonus = new Tortevik.ItemManager.VariableInteger(20, 30);
		tP.BarricadingBonus = new Tortevik.ItemManager.VariableInteger(30, 50);

		Tortevik.ItemManager.Item.WeaponProperties wP = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
		// Both far accuracy and far damage are 0, and accuracy rises from 25 near to 75 close,
		// while damage stays at 10 for both near and close.
		wP.AccuracyFar = 0;
		wP.AccuracyNear = 25;
		wP.AccuracyClose = 75;
		wP.DamageFar = 0;
		wP.DamageNear = 10;
		wP.DamageClose = 10;
		wP.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Hard;
		wP.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Piercing;

		//set up how often the item appears in different places
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// The two commercial rules use Rare where the residential rule uses Uncommon, and they
		// differ from each other only in room purpose; each call passes the same 1, 1 counts and
		// Medium, Low, High visibility order.
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Treat, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
		Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
		Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
		Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		//finally add the item to the item collection
		items.Add(item);
	}
}
