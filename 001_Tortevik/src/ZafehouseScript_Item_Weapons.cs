/*
 * Builds the game's weapon item definitions and appends them to the item collection passed in, one
 * block per weapon, in a fixed order. Each block creates an Item from a singular and a plural
 * name, sets the common item stats, gets a WeaponProperties object from CreateProperty and fills
 * in accuracy and damage for three range bands. Most blocks then add distribution rules keyed by
 * zoning type and room purpose, and every block ends with items.Add. Melee entries set a melee
 * damage type, while ranged entries set rounds, ammunition, firing mode, reliability and reload
 * speed instead. The last group defines temporary blunt weapons that get no distribution rules.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
public class ZafehouseScript_Item_Weapons
{
	/// <summary>
	/// Adds every weapon to items with one Add call each; nothing here reads or checks what the
	/// collection already holds, so a second call to this method would call Add again for the same
	/// names. The parameter is passed by ref, but the method only calls Add on it and never assigns
	/// a new collection to it.
	/// </summary>
	public static void AddItemsToGame(ref ItemManager.ItemCollection items)
	{
		//================================================================
		//CLUBS
		//================================================================
		
		//BASEBALL BAT
		Item baseballBat = new Item("Baseball bat", "Baseball bats");
		// ItemValue, Weight, Durability, MaxDurability and NoiseOnUse are set on every item in
		// this method. Durability always starts equal to MaxDurability, at 100.
		baseballBat.ItemValue = Item.GameItemValues.Low;
        baseballBat.Weight = Item.GameItemWeights.Moderate;
        baseballBat.Durability = 100;
        baseballBat.MaxDurability = 100;
        baseballBat.NoiseOnUse = Loudness.Medium;
		
		// The weapon stats go on the object returned by CreateProperty, not on the Item itself, so
		// every later properties line must use this variable. Accuracy and damage each come in
		// Far, Near and Close bands. Every melee entry in this method sets both Far values to 0.
		ItemManager.Item.WeaponProperties baseballBatProperties = baseballBat.CreateProperty<ItemManager.Item.WeaponProperties>();
		baseballBatProperties.AccuracyFar = 0;
        baseballBatProperties.AccuracyNear = 70;
        baseballBatProperties.AccuracyClose = 80;
        baseballBatProperties.DamageFar = 0;
        baseballBatProperties.DamageNear = 30;
        baseballBatProperties.DamageClose = 30;
        baseballBatProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		// Only melee entries set MeleeDamageType. Among the clubs, the machete and the switchblade
		// are Slashing and the others are Crushing.
		baseballBatProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		// AddNewDistributionRule takes a zoning type, a room purpose, a rarity, two integers and
		// three visibility weights. The bat's first two rules differ only in rarity, Uncommon here
		// and Rare on the next line, so it has two Residential rules with the same purpose and
		// weights.
		baseballBat.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // Unlike the other bat rules, this one names the Work room purpose and passes 1 and 2 as
        // its integers. Its first two visibility weights are reversed, Low then High, where the
        // others pass High then Low.
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 2, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		// The item is added only after all of its stats and rules are set. Every later block
		// follows the same create, configure, add order.
		items.Add(baseballBat);
		
		//POOL CUE
		Item poolCue = new Item("Pool cue", "Pool cues");
		poolCue.ItemValue = Item.GameItemValues.Low;
        poolCue.Weight = Item.GameItemWeights.Moderate;
        poolCue.Durability = 100;
        poolCue.MaxDurability = 100;
        poolCue.NoiseOnUse = Loudness.Medium;
				
		// At 30 near and 40 close, the pool cue has the lowest near accuracy of the clubs. Its
		// near damage of 10 is matched only by the brass knuckles.
		ItemManager.Item.WeaponProperties poolCueProperties = poolCue.CreateProperty<ItemManager.Item.WeaponProperties>();
		poolCueProperties.AccuracyFar = 0;
        poolCueProperties.AccuracyNear = 30;
        poolCueProperties.AccuracyClose = 40;
        poolCueProperties.DamageFar = 0;
        poolCueProperties.DamageNear = 10;
        poolCueProperties.DamageClose = 20;
        poolCueProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		poolCueProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;

		// The pool cue gets no AddNewDistributionRule call at all, so this method links it to no
		// zoning type or room purpose.
		items.Add(poolCue);
		
		//CRICKET BAT
		Item cricketBat = new Item("Cricket bat", "Cricket bats");
		cricketBat.ItemValue = Item.GameItemValues.Low;
        cricketBat.Weight = Item.GameItemWeights.Moderate;
        cricketBat.Durability = 100;
        cricketBat.MaxDurability = 100;
        cricketBat.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties cricketBatProperties = cricketBat.CreateProperty<ItemManager.Item.WeaponProperties>();
		cricketBatProperties.AccuracyFar = 0;
        cricketBatProperties.AccuracyNear = 50;
        cricketBatProperties.AccuracyClose = 60;
        cricketBatProperties.DamageFar = 0;
        cricketBatProperties.DamageNear = 40;
        cricketBatProperties.DamageClose = 40;
        // The cricket bat is the only club here with a Moderate wield rating; the other six clubs
        // are Easy.
        cricketBatProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
		cricketBatProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		// This rule passes 0 and 1 as its integers, where the cricket bat's other two rules pass 1
		// and 1, and 1 and 2.
		cricketBat.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        cricketBat.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        cricketBat.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 2, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);

		items.Add(cricketBat);
		
		//MACHETE
		Item machete = new Item("Machete", "Machetes");
		machete.ItemValue = Item.GameItemValues.Average;
        machete.Weight = Item.GameItemWeights.Moderate;
        machete.Durability = 100;
        machete.MaxDurability = 100;
        machete.NoiseOnUse = Loudness.Medium;
        // Only some blocks set InternalTextureName: the machete, the handgun, the silenced
        // handgun, the crossbow, the shotgun, the bolt action rifle and the automatic rifle. Each
        // of them names a .jpg file.
        machete.InternalTextureName = "item_machete.jpg";
		
		ItemManager.Item.WeaponProperties macheteProperties = machete.CreateProperty<ItemManager.Item.WeaponProperties>();
		macheteProperties.AccuracyFar = 0;
        // The machete's near accuracy of 70 is higher than its close accuracy of 60, which is the
        // reverse of the baseball bat's 70 and 80. The golf club, the brass knuckles and the
        // switchblade follow the machete's pattern.
        macheteProperties.AccuracyNear = 70;
        macheteProperties.AccuracyClose = 60;
        macheteProperties.DamageFar = 0;
        macheteProperties.DamageNear = 50;
        macheteProperties.DamageClose = 50;
        macheteProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		macheteProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Slashing;
		
		// Both machete rules are Rare with integers 0 and 1. The CivicEducation rule is limited to
		// the Work purpose, and the machete has no CivicEducation rule for the None purpose.
		machete.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        machete.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(machete);

		//GOLF CLUB
		Item golfClub = new Item("Golf club", "Golf clubs");
		golfClub.ItemValue = Item.GameItemValues.Low;
        golfClub.Weight = Item.GameItemWeights.Moderate;
        golfClub.Durability = 100;
        golfClub.MaxDurability = 100;
        golfClub.NoiseOnUse = Loudness.Medium;
				
		ItemManager.Item.WeaponProperties golfClubProperties = golfClub.CreateProperty<ItemManager.Item.WeaponProperties>();
		golfClubProperties.AccuracyFar = 0;
        golfClubProperties.AccuracyNear = 80;
        golfClubProperties.AccuracyClose = 70;
        golfClubProperties.DamageFar = 0;
        golfClubProperties.DamageNear = 20;
        golfClubProperties.DamageClose = 20;
        golfClubProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		golfClubProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		// At 1 and 3, the golf club's Residential rule has the largest second integer of any rule
		// in the clubs section.
		golfClub.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        golfClub.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(golfClub);

		//BRASS KNUCKLES
		Item brassKnuckles = new Item("Pair of brass knuckles", "Pairs of brass knuckles");
		brassKnuckles.ItemValue = Item.GameItemValues.Low;
        // The brass knuckles and the switchblade are the only Light items; every other club here
        // is Moderate.
        brassKnuckles.Weight = Item.GameItemWeights.Light;
        brassKnuckles.Durability = 100;
        brassKnuckles.MaxDurability = 100;
        brassKnuckles.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties brassKnucklesProperties = brassKnuckles.CreateProperty<ItemManager.Item.WeaponProperties>();
		brassKnucklesProperties.AccuracyFar = 0;
        // The brass knuckles have the highest melee accuracy in this method, 95 near and 90 close,
        // offset by damage of only 10 in both bands.
        brassKnucklesProperties.AccuracyNear = 95;
        brassKnucklesProperties.AccuracyClose = 90;
        brassKnucklesProperties.DamageFar = 0;
        brassKnucklesProperties.DamageNear = 10;
        brassKnucklesProperties.DamageClose = 10;
        brassKnucklesProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		brassKnucklesProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		brassKnuckles.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        brassKnuckles.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(brassKnuckles);
		
		//SWITCHBLADE
		Item switchblade = new Item("Switchblade", "Switchblades");
		switchblade.ItemValue = Item.GameItemValues.Low;
        switchblade.Weight = Item.GameItemWeights.Light;
        switchblade.Durability = 100;
        switchblade.MaxDurability = 100;
        switchblade.NoiseOnUse = Loudness.Medium;
				
		ItemManager.Item.WeaponProperties switchbladeProperties = switchblade.CreateProperty<ItemManager.Item.WeaponProperties>();
		switchbladeProperties.AccuracyFar = 0;
        switchbladeProperties.AccuracyNear = 85;
        switchbladeProperties.AccuracyClose = 75;
        switchbladeProperties.DamageFar = 0;
        switchbladeProperties.DamageNear = 15;
        switchbladeProperties.DamageClose = 15;
        switchbladeProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		switchbladeProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Slashing;
		
		// The switchblade gets a single rule, for Residential zoning, and no CivicEducation rule.
		switchblade.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(switchblade);
		
		//================================================================
		//HANDGUNS
		//================================================================
		
		//HANDGUN
		Item handgun = new Item("Handgun", "Handguns");
		handgun.ItemValue = Item.GameItemValues.Average;
        handgun.Weight = Item.GameItemWeights.Moderate;
        handgun.Durability = 100;
        handgun.MaxDurability = 100;
        // The handgun is VeryHigh on noise, where every melee entry above is Medium.
        handgun.NoiseOnUse = Loudness.VeryHigh;
		handgun.InternalTextureName = "item_handgun.jpg";
			
		// Ranged entries skip MeleeDamageType and fill in MaxRounds, AmmunitionType, FiringMode,
		// Reliability and ReloadSpeed after the accuracy and damage bands.
		ItemManager.Item.WeaponProperties handgunProperties = handgun.CreateProperty<ItemManager.Item.WeaponProperties>();
		handgunProperties.AccuracyFar = 20;
        handgunProperties.AccuracyNear = 60;
        handgunProperties.AccuracyClose = 80;
        handgunProperties.DamageFar = 20;
        handgunProperties.DamageNear = 60;
        handgunProperties.DamageClose = 50;
        // MaxRounds takes a VariableInteger built from two numbers, 7 and 15 here. The silenced
        // handgun uses the same pair.
        handgunProperties.MaxRounds = new ItemManager.VariableInteger(7, 15);
        handgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        handgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
        handgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        handgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Slow;
        handgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		
		handgun.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // This rule and the next both target CivicEducation with the None purpose. They differ in
        // rarity (Uncommon against Rare), in their integers (1 and 1 against 0 and 1) and in the
        // last visibility weight (Low against High).
        handgun.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        handgun.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // The Commercial rule is the only Common-rarity rule the handgun has, and it passes 1 and
        // 5.
        handgun.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Common, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // The same two-argument call, GovernmentalLaw with the Work purpose, is made four times in
        // a row. Rarity, integers and visibility weights are left to that overload. The crossbow,
        // shotgun, bolt action rifle, semi-automatic rifle and submachine gun repeat this exact
        // block of four.
        handgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        handgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        handgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        handgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);

		items.Add(handgun);
		
		//SUPPRESSED HANDGUN
		Item silencedHandgun = new Item("Silenced handgun", "Silenced handguns");
		silencedHandgun.ItemValue = Item.GameItemValues.Average;
        silencedHandgun.Weight = Item.GameItemWeights.Moderate;
        silencedHandgun.Durability = 100;
        silencedHandgun.MaxDurability = 100;
        // The silenced handgun copies the handgun's weight, value and ranged settings, but its
        // noise is Medium instead of VeryHigh.
        silencedHandgun.NoiseOnUse = Loudness.Medium;
		silencedHandgun.InternalTextureName = "item_silencedhandgun.jpg";
		
		ItemManager.Item.WeaponProperties silencedHandgunProperties = silencedHandgun.CreateProperty<ItemManager.Item.WeaponProperties>();
		// IsSilenced is set on no other weapon's properties in this method.
		silencedHandgunProperties.IsSilenced = true;
		// Every accuracy band is 5 below the handgun's (15, 55 and 75 against 20, 60 and 80).
		// Damage is 10 lower far and 20 lower near and close (10, 40 and 30 against 20, 60 and
		// 50).
		silencedHandgunProperties.AccuracyFar = 15;
        silencedHandgunProperties.AccuracyNear = 55;
        silencedHandgunProperties.AccuracyClose = 75;
        silencedHandgunProperties.DamageFar = 10;
        silencedHandgunProperties.DamageNear = 40;
        silencedHandgunProperties.DamageClose = 30;
        silencedHandgunProperties.MaxRounds = new ItemManager.VariableInteger(7, 15);
        silencedHandgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        silencedHandgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
        silencedHandgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        silencedHandgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Slow;
        silencedHandgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;

		silencedHandgun.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // Compared with the handgun's Commercial rule, this one passes 0 and 3 instead of 1 and 5.
        // The silenced handgun has no CivicEducation or GovernmentalLaw rules.
        silencedHandgun.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Common, 0, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(silencedHandgun);
		
		//================================================================
		//RIFLES & SHOTGUNS
		//================================================================
		
		//CROSSBOW
		Item crossbow = new Item("Crossbow", "Crossbows");
		crossbow.ItemValue = Item.GameItemValues.Average;
        // The crossbow is Heavy, and it is the only firearm-style entry with a Medium noise
        // setting apart from the silenced handgun.
        crossbow.Weight = Item.GameItemWeights.Heavy;
        crossbow.Durability = 100;
        crossbow.MaxDurability = 100;
        crossbow.NoiseOnUse = Loudness.Medium;
		crossbow.InternalTextureName = "item_crossbow.jpg";
        
		ItemManager.Item.WeaponProperties crossbowProperties = crossbow.CreateProperty<ItemManager.Item.WeaponProperties>();
        crossbowProperties.AccuracyFar = 25;
        crossbowProperties.AccuracyNear = 90;
        crossbowProperties.AccuracyClose = 80;

        crossbowProperties.DamageFar = 30;
        crossbowProperties.DamageNear = 80;
        crossbowProperties.DamageClose = 75;
        // MaxRounds of 1 and 3 is the smallest pair in this method. Together with the Fast reload
        // speed and the Crossbow ammunition type, this sets the crossbow apart from the guns.
        crossbowProperties.MaxRounds = new ItemManager.VariableInteger(1, 3);
        crossbowProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow;
        crossbowProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
        crossbowProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        crossbowProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
        // The crossbow has a Moderate wield rating, where the handgun and the rifles are Easy.
        crossbowProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;

		// Both this Residential rule and the CivicEducation rule on the next line pass High for
		// all three visibility weights.
		crossbow.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.Work, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
		
		items.Add(crossbow);

		//SHOTGUN
		Item shotgun = new Item("Shotgun", "Shotguns");
		shotgun.ItemValue = Item.GameItemValues.Average;
        shotgun.Weight = Item.GameItemWeights.Heavy;
        shotgun.Durability = 100;
        shotgun.MaxDurability = 100;
        shotgun.NoiseOnUse = Loudness.VeryHigh;
		shotgun.InternalTextureName = "item_shotgun.jpg";
        
		ItemManager.Item.WeaponProperties shotgunProperties = shotgun.CreateProperty<ItemManager.Item.WeaponProperties>();
        // The shotgun's damage swings from 5 far to 100 near and close, the widest spread between
        // bands of any weapon here.
        shotgunProperties.AccuracyFar = 5;
        shotgunProperties.AccuracyNear = 95;
        shotgunProperties.AccuracyClose = 90;

        shotgunProperties.DamageFar = 5;
        shotgunProperties.DamageNear = 100;
        shotgunProperties.DamageClose = 100;
        shotgunProperties.MaxRounds = new ItemManager.VariableInteger(5, 12);
        shotgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun;
        shotgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
        shotgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        shotgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Average;
        shotgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		// MaxTargets is set only on the shotgun and the automatic rifle (3 each) and on the
		// machine gun and the submachine gun (6 each). Every other weapon keeps whatever value
		// CreateProperty gave it.
		shotgunProperties.MaxTargets = 3;
		
		// The shotgun has no Residential rule. Its CivicEducation rule is Uncommon with all three
		// weights High.
		shotgun.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);

		items.Add(shotgun);

		//BOLT ACTION RIFLE
		Item boltActionRifle = new Item("Bolt action rifle", "Bolt action rifles");
		boltActionRifle.ItemValue = Item.GameItemValues.Average;
        boltActionRifle.Weight = Item.GameItemWeights.Heavy;
        boltActionRifle.Durability = 100;
        boltActionRifle.MaxDurability = 100;
        boltActionRifle.NoiseOnUse = Loudness.VeryHigh;
		boltActionRifle.InternalTextureName = "item_boltactionrifle.jpg";
        
		ItemManager.Item.WeaponProperties boltActionRifleProperties = boltActionRifle.CreateProperty<ItemManager.Item.WeaponProperties>();
        // The bolt action rifle is the only weapon where the Far band is strictly highest, in both
        // accuracy (95, 70, 50) and damage (100, 75, 50). This is the reverse of the handgun's
        // pattern.
        boltActionRifleProperties.AccuracyFar = 95;
        boltActionRifleProperties.AccuracyNear = 70;
        boltActionRifleProperties.AccuracyClose = 50;

        boltActionRifleProperties.DamageFar = 100;
        boltActionRifleProperties.DamageNear = 75;
        boltActionRifleProperties.DamageClose = 50;
        boltActionRifleProperties.MaxRounds = new ItemManager.VariableInteger(5, 12);
        boltActionRifleProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        boltActionRifleProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleShot;
        boltActionRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        boltActionRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Average;
        boltActionRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;

		// The two CivicEducation rules are both Rare for the None purpose. They differ in their
		// integers (0 and 1 against 1 and 1) and in which of the last two weights is Low.
		boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        // At 1 and 10, this Commercial rule has the largest second integer of any rule in the
        // method.
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Common, 1, 10, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);        
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);

		items.Add(boltActionRifle);

		//SEMI-AUTO RIFLE
		Item semiAutoRifle = new Item("Semi-automatic rifle", "Semi-automatic rifles");
		// The semi-automatic rifle has a Good value and is VeryHeavy, and it sets no texture name.
		semiAutoRifle.ItemValue = Item.GameItemValues.Good;
        semiAutoRifle.Weight = Item.GameItemWeights.VeryHeavy;
        semiAutoRifle.Durability = 100;
        semiAutoRifle.MaxDurability = 100;
        semiAutoRifle.NoiseOnUse = Loudness.VeryHigh;
        
		ItemManager.Item.WeaponProperties semiAutoRifleProperties = semiAutoRifle.CreateProperty<ItemManager.Item.WeaponProperties>();
        semiAutoRifleProperties.AccuracyFar = 80;
        semiAutoRifleProperties.AccuracyNear = 80;
        semiAutoRifleProperties.AccuracyClose = 70;

        // Damage is 80 in every band, so range changes only the semi-automatic rifle's accuracy
        // (80, 80, 70).
        semiAutoRifleProperties.DamageFar = 80;
        semiAutoRifleProperties.DamageNear = 80;
        semiAutoRifleProperties.DamageClose = 80;
        semiAutoRifleProperties.MaxRounds = new ItemManager.VariableInteger(30, 45);
        semiAutoRifleProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        // SingleAuto is used only by this weapon. The automatic rifle uses Auto, and the machine
        // gun and submachine gun use SingleThreeRoundAuto.
        semiAutoRifleProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleAuto;
        semiAutoRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        semiAutoRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Average;
        semiAutoRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;

        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);        
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
		
		items.Add(semiAutoRifle);

		//AUTO RIFLE
		Item autoRifle = new Item("Automatic rifle", "Automatic rifles");
		// The automatic rifle and the machine gun are the only VeryGood items here.
		autoRifle.ItemValue = Item.GameItemValues.VeryGood;
        autoRifle.Weight = Item.GameItemWeights.VeryHeavy;
        autoRifle.Durability = 100;
        autoRifle.MaxDurability = 100;
        autoRifle.NoiseOnUse = Loudness.VeryHigh;
		autoRifle.InternalTextureName = "item_autorifle.jpg";
        
		ItemManager.Item.WeaponProperties autoRifleProperties = autoRifle.CreateProperty<ItemManager.Item.WeaponProperties>();
        autoRifleProperties.AccuracyFar = 70;
        autoRifleProperties.AccuracyNear = 90;
        autoRifleProperties.AccuracyClose = 90;

        autoRifleProperties.DamageFar = 75;
        autoRifleProperties.DamageNear = 75;
        autoRifleProperties.DamageClose = 75;
        autoRifleProperties.MaxTargets = 3;
        autoRifleProperties.MaxRounds = new ItemManager.VariableInteger(30, 45);
        autoRifleProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        autoRifleProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.Auto;
        autoRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        autoRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Average;
        autoRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;

        // The automatic rifle gets a single Commercial rule (Rare, 1 and 3) and, unlike the
        // semi-automatic rifle, no GovernmentalLaw calls.
        autoRifle.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);        
		
		items.Add(autoRifle);

		//================================================================
		//SUBMACHINE GUNS
		//================================================================
		
		//MACHINE GUN
		Item machineGun = new Item("Machine gun", "Machine guns");
		// IsSpecial is set on no other item in this method. The machine gun also gets no
		// distribution rules.
		machineGun.IsSpecial = true;
		machineGun.ItemValue = Item.GameItemValues.VeryGood;
        machineGun.Weight = Item.GameItemWeights.VeryHeavy;
        machineGun.Durability = 100;
        machineGun.MaxDurability = 100;
        machineGun.NoiseOnUse = Loudness.VeryHigh;
        
		ItemManager.Item.WeaponProperties machineGunProperties = machineGun.CreateProperty<ItemManager.Item.WeaponProperties>();
        machineGunProperties.AccuracyFar = 50;
        machineGunProperties.AccuracyNear = 90;
        machineGunProperties.AccuracyClose = 70;

        machineGunProperties.DamageFar = 80;
        machineGunProperties.DamageNear = 80;
        machineGunProperties.DamageClose = 80;
        // The machine gun has the most targets (6, shared with the submachine gun) and the largest
        // MaxRounds pair in the method, 100 and 150.
        machineGunProperties.MaxTargets = 6;
        machineGunProperties.MaxRounds = new ItemManager.VariableInteger(100, 150);
        machineGunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        machineGunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleThreeRoundAuto;
        // Great reliability and a Hard wield rating appear only on the machine gun. Every other
        // ranged weapon is Good, and every other weapon is Easy or Moderate to wield.
        machineGunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Great;
        machineGunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
        machineGunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Hard;
		
		items.Add(machineGun);
		
		
		//SUBMACHINE GUN
		Item submachineGun = new Item("Submachine gun", "Submachine guns");
		submachineGun.ItemValue = Item.GameItemValues.Good;
        submachineGun.Weight = Item.GameItemWeights.Moderate;
        submachineGun.Durability = 100;
        submachineGun.MaxDurability = 100;
        submachineGun.NoiseOnUse = Loudness.VeryHigh;
        
		ItemManager.Item.WeaponProperties submachineGunProperties = submachineGun.CreateProperty<ItemManager.Item.WeaponProperties>();
        // The submachine gun's damage is low in every band (5, 15, 10), but with MaxTargets of 6
        // each use can reach as many targets as the machine gun.
        submachineGunProperties.AccuracyFar = 5;
        submachineGunProperties.AccuracyNear = 50;
        submachineGunProperties.AccuracyClose = 40;

        submachineGunProperties.DamageFar = 5;
        submachineGunProperties.DamageNear = 15;
        submachineGunProperties.DamageClose = 10;
        submachineGunProperties.MaxTargets = 6;
        submachineGunProperties.MaxRounds = new ItemManager.VariableInteger(30, 45);
        // The submachine gun shares Pistol ammunition with the two handguns rather than Rifle
        // ammunition.
        submachineGunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        submachineGunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SingleThreeRoundAuto;
        submachineGunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Good;
        submachineGunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Average;
        submachineGunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		// IsSMG is set on no other weapon's properties in this method.
		submachineGunProperties.IsSMG = true;
		
		submachineGun.AddNewDistributionRule(Location.ZoningTypes.CivicEducation, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.None, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Work);

		items.Add(submachineGun);
		
		//================================================================
		//TEMPORARY MELEE WEAPONS
		//================================================================
		
		//PISTOL BUTT
		Item pistolButt = new Item("Pistol butt", "Pistol butts");
		pistolButt.ItemValue = Item.GameItemValues.Low;
        pistolButt.Weight = Item.GameItemWeights.Moderate;
        pistolButt.Durability = 100;
        pistolButt.MaxDurability = 100;
        // Temporary is set to true on the five butt items and on no other item in this method.
        // None of the five get distribution rules.
        pistolButt.Temporary = true;
        pistolButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties pistolButtProperties = pistolButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		pistolButtProperties.AccuracyFar = 0;
        // All five butt items share 30 near and 60 close accuracy. Their close accuracy beats
        // their near accuracy by 30.
        pistolButtProperties.AccuracyNear = 30;
        pistolButtProperties.AccuracyClose = 60;
        pistolButtProperties.DamageFar = 0;
        pistolButtProperties.DamageNear = 10;
        pistolButtProperties.DamageClose = 10;
        // The pistol butt is the only butt item with an Easy wield rating; the other four are
        // Moderate.
        pistolButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy;
		pistolButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		items.Add(pistolButt);
		
		//RIFLE BUTT
		Item rifleButt = new Item("Rifle butt", "Rifle butts");
		rifleButt.ItemValue = Item.GameItemValues.Low;
        rifleButt.Weight = Item.GameItemWeights.Moderate;
        rifleButt.Durability = 100;
        rifleButt.MaxDurability = 100;
        rifleButt.Temporary = true;
        rifleButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties rifleButtProperties = rifleButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		rifleButtProperties.AccuracyFar = 0;
        rifleButtProperties.AccuracyNear = 30;
        rifleButtProperties.AccuracyClose = 60;
        rifleButtProperties.DamageFar = 0;
        // Damage is 20 for the rifle, shotgun and crossbow butts and 10 for the pistol and
        // submachine gun butts.
        rifleButtProperties.DamageNear = 20;
        rifleButtProperties.DamageClose = 20;
        rifleButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
		rifleButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		items.Add(rifleButt);
		
		//SUBMACHINE GUN BUTT
		Item submachineGunButt = new Item("Submachine gun butt", "Submachine gun butts");
		submachineGunButt.ItemValue = Item.GameItemValues.Low;
        submachineGunButt.Weight = Item.GameItemWeights.Moderate;
        submachineGunButt.Durability = 100;
        submachineGunButt.MaxDurability = 100;
        submachineGunButt.Temporary = true;
        submachineGunButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties submachineGunButtProperties = submachineGunButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		submachineGunButtProperties.AccuracyFar = 0;
        submachineGunButtProperties.AccuracyNear = 30;
        submachineGunButtProperties.AccuracyClose = 60;
        submachineGunButtProperties.DamageFar = 0;
        submachineGunButtProperties.DamageNear = 10;
        submachineGunButtProperties.DamageClose = 10;
        submachineGunButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
		submachineGunButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		items.Add(submachineGunButt);
		
		//SHOTGUN BUTT
		Item shotgunButt = new Item("Shotgun butt", "Shotgun butts");
		shotgunButt.ItemValue = Item.GameItemValues.Low;
        shotgunButt.Weight = Item.GameItemWeights.Moderate;
        shotgunButt.Durability = 100;
        shotgunButt.MaxDurability = 100;
        shotgunButt.Temporary = true;
        shotgunButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties shotgunButtProperties = shotgunButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		shotgunButtProperties.AccuracyFar = 0;
        shotgunButtProperties.AccuracyNear = 30;
        shotgunButtProperties.AccuracyClose = 60;
        shotgunButtProperties.DamageFar = 0;
        shotgunButtProperties.DamageNear = 20;
        shotgunButtProperties.DamageClose = 20;
		// This block sets MeleeDamageType before WieldRating, the opposite order from the other
		// butt blocks. The two lines write different properties on the same object.
		shotgunButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		shotgunButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
		
		items.Add(shotgunButt);
		
		//CROSSBOW BUTT
		Item crossbowButt = new Item("Crossbow butt", "crossbow butts");
		crossbowButt.ItemValue = Item.GameItemValues.Low;
        crossbowButt.Weight = Item.GameItemWeights.Moderate;
        crossbowButt.Durability = 100;
        crossbowButt.MaxDurability = 100;
        crossbowButt.Temporary = true;
        crossbowButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties crossbowButtProperties = crossbowButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		crossbowButtProperties.AccuracyFar = 0;
        crossbowButtProperties.AccuracyNear = 30;
        crossbowButtProperties.AccuracyClose = 60;
        crossbowButtProperties.DamageFar = 0;
        crossbowButtProperties.DamageNear = 20;
        crossbowButtProperties.DamageClose = 20;
        crossbowButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
		crossbowButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
		
		// This is the last Add. The method returns nothing, so the items added to the collection
		// are its only output.
		items.Add(crossbowButt);
	}
}
