/// <summary>
/// Registers a guitar as a game item. AddItemsToGame creates one Item with a special-use text,
/// value, weight, durability and noise. It gives the item a tool property carrying only a music
/// bonus and a weapon property for melee use. It then adds two residential distribution rules
/// before adding the finished item to the collection passed in.
/// </summary>
public class ZafehouseScript_Item_Guitar
{
	public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
	{
		Tortevik.ItemManager.Item item = new Tortevik.ItemManager.Item(
			"Guitar", //singluar name
			"Guitars" //plural
			);
		// Unlike the drill and hacksaw, this item carries a SpecialUse text describing its use by
		// a musician.
		item.SpecialUse = "Used by musician to perform a song";
		item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Low;
		item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Light;
		item.Durability = 100;
		item.MaxDurability = 100;
		item.NoiseOnUse = Tortevik.MapManager.Loudness.Low;

		Tortevik.ItemManager.Item.ToolProperties tP = item.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
		// MusicBonus is the only tool bonus set here, built from the numbers 10 and 20.
		tP.MusicBonus = new Tortevik.ItemManager.VariableInteger(10, 20);
		Tortevik.ItemManager.Item.WeaponProperties wP = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
		// Damage rises from 5 near to 20 close, and both far values are 0.
		wP.AccuracyFar = 0;
		wP.AccuracyNear = 10;
		wP.AccuracyClose = 25;
		wP.DamageFar = 0;
		wP.DamageNear = 5;
		wP.DamageClose = 20;
		wP.WieldRating= Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		wP.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;

		//set up how often the item appears in different places
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		// The second rule differs from the first only in room purpose, Sleep instead of Storage,
		// and in rarity, Rare instead of Uncommon.
		item.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Sleep, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
			Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		//finally add the item to the item collection
		items.Add(item);
	}
}
