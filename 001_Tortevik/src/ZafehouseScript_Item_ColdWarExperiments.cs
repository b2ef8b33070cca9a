//#################################################################
// ADD UNIQUE COLD WAR ERA WEAPONS AND TOOLS THAT ARE HIGHLY VALUABLE
//#################################################################


public class ZafehouseScript_Item_ColdWarExperiments
{
/// <summary>
/// Builds the four special weapons one after another and reuses the item and wpn variables for
/// each. Each block must finish setting its item and call items.Add before the next block runs,
/// because the next block assigns a new Item to item and a new WeaponProperties to wpn. Unlike the
/// soap item in the shower script, none of these items gets a distribution rule here.
/// </summary>
public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
{
		
	// -------- SWORD STICK
	Tortevik.ItemManager.Item item = new Tortevik.ItemManager.Item
        ("Swordstick", "Swordsticks");
	// IsSpecial is set to true on all four items in this method.
	item.IsSpecial = true;
	item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Fantastic;
    item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Light;
    item.Durability = 100;
    item.MaxDurability = 100;
	item.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
	// The swordstick has zero accuracy and zero damage at far range, so it only has an effect at
	// near and close range. Its close-range values of 80 accuracy and 50 damage are its strongest.
	var wpn = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
	wpn.AccuracyFar = 0;
	wpn.AccuracyNear = 50;	
	wpn.AccuracyClose = 80;	
	wpn.DamageFar = 0;
	wpn.DamageNear = 30;	
	wpn.DamageClose = 50;
    wpn.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
    wpn.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Piercing;
	items.Add(item);
	
	// -------- SHOE KNIVES
	
	item = new Tortevik.ItemManager.Item
        ("Shoe knife", "Shoe knives");
	// The shoe knife is the only one of the four that never sets NoiseOnUse, so it keeps whatever
	// value the Item constructor gives it.
	item.IsSpecial = true;
	item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Fantastic;
    item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Negligible;
    item.Durability = 100;
    item.MaxDurability = 100;
	wpn = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
	wpn.AccuracyFar = 0;
	wpn.AccuracyNear = 20;	
	wpn.AccuracyClose = 90;	
	wpn.DamageFar = 0;
	wpn.DamageNear = 20;	
	wpn.DamageClose = 40;
    wpn.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
    wpn.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Piercing;
	items.Add(item);
	
	// ---------------- HAND CROSSBOW
	
	item = new Tortevik.ItemManager.Item
        ("Hand crossbow", "Hand crossbows");
	item.IsSpecial = true;
	item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Fantastic;
    item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Light;
    item.Durability = 100;
    item.MaxDurability = 100;
	item.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
	wpn = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
	// The hand crossbow is more accurate and hits harder at near range (90 and 80) than at close
	// range (80 and 75), the reverse of the two melee items above.
	wpn.AccuracyFar = 25;
	wpn.AccuracyNear = 90;	
	wpn.AccuracyClose = 80;	
	wpn.DamageFar = 30;
	wpn.DamageNear = 80;	
	wpn.DamageClose = 75;
    // Capacity is a VariableInteger range from 1 to 3 and uses the Rifle ammunition type, not a
    // crossbow-specific one.
    wpn.MaxRounds = new Tortevik.ItemManager.VariableInteger(1, 3);
    wpn.AmmunitionType = Tortevik.ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
    wpn.FiringMode = Tortevik.ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
    wpn.Reliability = Tortevik.ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
    wpn.ReloadSpeed = Tortevik.ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
    wpn.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
	items.Add(item);
	
	// ---------------- SILENCED MACHINE PISTOL
	
	item = new Tortevik.ItemManager.Item
        ("Silenced submachine gun", "Silenced submachine guns");
	item.IsSpecial = true;
	// This is the only item of the four valued Good; the other three are Fantastic.
	item.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Good;
    item.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
    item.Durability = 100;
    item.MaxDurability = 100;
	item.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
	wpn = item.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
	wpn.AccuracyFar = 10;
	wpn.AccuracyNear = 55;	
	wpn.AccuracyClose = 45;	
	wpn.DamageFar = 10;
	wpn.DamageNear = 20;	
	wpn.DamageClose = 15;
    // The low per-hit damage of 10, 20 and 15 goes with up to 5 targets and Auto firing, so its
    // strength comes from hitting many targets rather than from single hits.
    wpn.MaxTargets = 5;
    wpn.MaxRounds = new Tortevik.ItemManager.VariableInteger(30, 45); 
    wpn.AmmunitionType = Tortevik.ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
    wpn.FiringMode = Tortevik.ItemManager.Item.WeaponProperties.FiringModes.Auto;
    wpn.Reliability = Tortevik.ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
    wpn.ReloadSpeed = Tortevik.ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
    wpn.IsSilenced = true;
    wpn.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Easy;
    wpn.IsSMG = true;
	items.Add(item);
	
}
}
