using Tortevik;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.CharacterManager;
using Tortevik.Maths;
public class ZafehouseScript_Item_Weapons
{
	public static void AddItemsToGame(ref ItemManager.ItemCollection items)
	{
		//================================================================
		//CLUBS
		//================================================================
		
		//BASEBALL BAT
		Item baseballBat = new Item("Baseball bat", "Baseball bats");
		baseballBat.ItemValue = Item.GameItemValues.Low;
        baseballBat.Weight = Item.GameItemWeights.Medium;
        baseballBat.Durability = 100;
        baseballBat.MaxDurability = 100;
        baseballBat.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties baseballBatProperties = baseballBat.CreateProperty<ItemManager.Item.WeaponProperties>();
		baseballBatProperties.AccuracyFar = 0;
        baseballBatProperties.AccuracyNear = 70;
        baseballBatProperties.AccuracyClose = 80;
        baseballBatProperties.DamageFar = 0;
        baseballBatProperties.DamageNear = 30;
        baseballBatProperties.DamageClose = 30;
        baseballBatProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		baseballBatProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		baseballBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.AssemblyWildernessArea, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        baseballBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.VeryRare, 1, 2, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
		
		items.Add(baseballBat);
		
		//POOL CUE
		Item poolCue = new Item("Pool cue", "Pool cues");
		poolCue.ItemValue = Item.GameItemValues.Low;
        poolCue.Weight = Item.GameItemWeights.Medium;
        poolCue.Durability = 100;
        poolCue.MaxDurability = 100;
        poolCue.NoiseOnUse = Loudness.Medium;
				
		ItemManager.Item.WeaponProperties poolCueProperties = poolCue.CreateProperty<ItemManager.Item.WeaponProperties>();
		poolCueProperties.AccuracyFar = 0;
        poolCueProperties.AccuracyNear = 30;
        poolCueProperties.AccuracyClose = 40;
        poolCueProperties.DamageFar = 0;
        poolCueProperties.DamageNear = 10;
        poolCueProperties.DamageClose = 20;
        poolCueProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		poolCueProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;

		items.Add(poolCue);
		
		//CRICKET BAT
		Item cricketBat = new Item("Cricket bat", "Cricket bats");
		cricketBat.ItemValue = Item.GameItemValues.Low;
        cricketBat.Weight = Item.GameItemWeights.Medium;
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
        cricketBatProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;
		cricketBatProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		cricketBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        cricketBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        cricketBat.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.VeryRare, 1, 2, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);

		items.Add(cricketBat);
		
		//MACHETE
		Item machete = new Item("Machete", "Machetes");
		machete.ItemValue = Item.GameItemValues.Medium;
        machete.Weight = Item.GameItemWeights.Medium;
        machete.Durability = 100;
        machete.MaxDurability = 100;
        machete.NoiseOnUse = Loudness.Medium;
        machete.InternalTextureName = "item_machete.jpg";
		
		ItemManager.Item.WeaponProperties macheteProperties = machete.CreateProperty<ItemManager.Item.WeaponProperties>();
		macheteProperties.AccuracyFar = 0;
        macheteProperties.AccuracyNear = 70;
        macheteProperties.AccuracyClose = 60;
        macheteProperties.DamageFar = 0;
        macheteProperties.DamageNear = 50;
        macheteProperties.DamageClose = 50;
        macheteProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		macheteProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Sharp;
		
		machete.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        machete.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
		
		items.Add(machete);

		//GOLF CLUB
		Item golfClub = new Item("Golf club", "Golf clubs");
		golfClub.ItemValue = Item.GameItemValues.Low;
        golfClub.Weight = Item.GameItemWeights.Medium;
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
        golfClubProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		golfClubProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		golfClub.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        golfClub.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
		
		items.Add(golfClub);

		//BRASS KNUCKLES
		Item brassKnuckles = new Item("Pair of brass knuckles", "Pairs of brass knuckles");
		brassKnuckles.ItemValue = Item.GameItemValues.Low;
        brassKnuckles.Weight = Item.GameItemWeights.Low;
        brassKnuckles.Durability = 100;
        brassKnuckles.MaxDurability = 100;
        brassKnuckles.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties brassKnucklesProperties = brassKnuckles.CreateProperty<ItemManager.Item.WeaponProperties>();
		brassKnucklesProperties.AccuracyFar = 0;
        brassKnucklesProperties.AccuracyNear = 95;
        brassKnucklesProperties.AccuracyClose = 90;
        brassKnucklesProperties.DamageFar = 0;
        brassKnucklesProperties.DamageNear = 10;
        brassKnucklesProperties.DamageClose = 10;
        brassKnucklesProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		brassKnucklesProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		brassKnuckles.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        brassKnuckles.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
		
		items.Add(brassKnuckles);
		
		//SWITCHBLADE
		Item switchblade = new Item("Switchblade", "Switchblades");
		switchblade.ItemValue = Item.GameItemValues.Low;
        switchblade.Weight = Item.GameItemWeights.Low;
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
        switchbladeProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		switchbladeProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Sharp;
		
		switchblade.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
		
		items.Add(switchblade);
		
		//================================================================
		//HANDGUNS
		//================================================================
		
		//HANDGUN
		Item handgun = new Item("Handgun", "Handguns");
		handgun.ItemValue = Item.GameItemValues.Medium;
        handgun.Weight = Item.GameItemWeights.Medium;
        handgun.Durability = 100;
        handgun.MaxDurability = 100;
        handgun.NoiseOnUse = Loudness.Deafening;
		handgun.InternalTextureName = "item_handgun.jpg";
			
		ItemManager.Item.WeaponProperties handgunProperties = handgun.CreateProperty<ItemManager.Item.WeaponProperties>();
		handgunProperties.AccuracyFar = 20;
        handgunProperties.AccuracyNear = 60;
        handgunProperties.AccuracyClose = 80;
        handgunProperties.DamageFar = 20;
        handgunProperties.DamageNear = 60;
        handgunProperties.DamageClose = 50;
        handgunProperties.MaxRounds = new ItemManager.VariableInteger(7, 15);
        handgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        handgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoSingleShot;
        handgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        handgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Slow;
        handgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		
		handgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        handgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        handgun.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        handgun.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.VeryCommon, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        handgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        handgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        handgun.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        handgun.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);

		items.Add(handgun);
		
		//SUPPRESSED HANDGUN
		Item silencedHandgun = new Item("Silenced handgun", "Silenced handguns");
		silencedHandgun.ItemValue = Item.GameItemValues.Medium;
        silencedHandgun.Weight = Item.GameItemWeights.Medium;
        silencedHandgun.Durability = 100;
        silencedHandgun.MaxDurability = 100;
        silencedHandgun.NoiseOnUse = Loudness.Medium;
		silencedHandgun.InternalTextureName = "item_silencedhandgun.jpg";
		
		ItemManager.Item.WeaponProperties silencedHandgunProperties = silencedHandgun.CreateProperty<ItemManager.Item.WeaponProperties>();
		silencedHandgunProperties.IsSilenced = true;
		silencedHandgunProperties.AccuracyFar = 15;
        silencedHandgunProperties.AccuracyNear = 55;
        silencedHandgunProperties.AccuracyClose = 75;
        silencedHandgunProperties.DamageFar = 10;
        silencedHandgunProperties.DamageNear = 40;
        silencedHandgunProperties.DamageClose = 30;
        silencedHandgunProperties.MaxRounds = new ItemManager.VariableInteger(7, 15);
        silencedHandgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        silencedHandgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoSingleShot;
        silencedHandgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        silencedHandgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Slow;
        silencedHandgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;

		silencedHandgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        silencedHandgun.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.VeryCommon, 0, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
		
		items.Add(silencedHandgun);
		
		//================================================================
		//RIFLES & SHOTGUNS
		//================================================================
		
		//CROSSBOW
		Item crossbow = new Item("Crossbow", "Crossbows");
		crossbow.ItemValue = Item.GameItemValues.Medium;
        crossbow.Weight = Item.GameItemWeights.High;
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
        crossbowProperties.MaxRounds = new ItemManager.VariableInteger(1, 3);
        crossbowProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Arrow;
        crossbowProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoSingleShot;
        crossbowProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        crossbowProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
        crossbowProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;

		crossbow.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoor, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.RepairFacility, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        crossbow.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);
		
		items.Add(crossbow);

		//SHOTGUN
		Item shotgun = new Item("Shotgun", "Shotguns");
		shotgun.ItemValue = Item.GameItemValues.Medium;
        shotgun.Weight = Item.GameItemWeights.High;
        shotgun.Durability = 100;
        shotgun.MaxDurability = 100;
        shotgun.NoiseOnUse = Loudness.Sharp;
		shotgun.InternalTextureName = "item_shotgun.jpg";
        
		ItemManager.Item.WeaponProperties shotgunProperties = shotgun.CreateProperty<ItemManager.Item.WeaponProperties>();
        shotgunProperties.AccuracyFar = 5;
        shotgunProperties.AccuracyNear = 95;
        shotgunProperties.AccuracyClose = 90;

        shotgunProperties.DamageFar = 5;
        shotgunProperties.DamageNear = 100;
        shotgunProperties.DamageClose = 100;
        shotgunProperties.MaxRounds = new ItemManager.VariableInteger(5, 12);
        shotgunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Shell;
        shotgunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoSingleShot;
        shotgunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        shotgunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Medium;
        shotgunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		shotgunProperties.MaxTargets = 3;
		
		shotgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.VeryRare, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        shotgun.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);

		items.Add(shotgun);

		//BOLT ACTION RIFLE
		Item boltActionRifle = new Item("Bolt action rifle", "Bolt action rifles");
		boltActionRifle.ItemValue = Item.GameItemValues.Medium;
        boltActionRifle.Weight = Item.GameItemWeights.High;
        boltActionRifle.Durability = 100;
        boltActionRifle.MaxDurability = 100;
        boltActionRifle.NoiseOnUse = Loudness.Sharp;
		boltActionRifle.InternalTextureName = "item_boltactionrifle.jpg";
        
		ItemManager.Item.WeaponProperties boltActionRifleProperties = boltActionRifle.CreateProperty<ItemManager.Item.WeaponProperties>();
        boltActionRifleProperties.AccuracyFar = 95;
        boltActionRifleProperties.AccuracyNear = 70;
        boltActionRifleProperties.AccuracyClose = 50;

        boltActionRifleProperties.DamageFar = 100;
        boltActionRifleProperties.DamageNear = 75;
        boltActionRifleProperties.DamageClose = 50;
        boltActionRifleProperties.MaxRounds = new ItemManager.VariableInteger(5, 12);
        boltActionRifleProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        boltActionRifleProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoSingleShot;
        boltActionRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        boltActionRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Medium;
        boltActionRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;

		boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 0, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.VeryCommon, 1, 10, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);        
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        boltActionRifle.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);

		items.Add(boltActionRifle);

		//SEMI-AUTO RIFLE
		Item semiAutoRifle = new Item("Semi-automatic rifle", "Semi-automatic rifles");
		semiAutoRifle.ItemValue = Item.GameItemValues.MediumHigh;
        semiAutoRifle.Weight = Item.GameItemWeights.VeryHigh;
        semiAutoRifle.Durability = 100;
        semiAutoRifle.MaxDurability = 100;
        semiAutoRifle.NoiseOnUse = Loudness.Sharp;
        
		ItemManager.Item.WeaponProperties semiAutoRifleProperties = semiAutoRifle.CreateProperty<ItemManager.Item.WeaponProperties>();
        semiAutoRifleProperties.AccuracyFar = 80;
        semiAutoRifleProperties.AccuracyNear = 80;
        semiAutoRifleProperties.AccuracyClose = 70;

        semiAutoRifleProperties.DamageFar = 80;
        semiAutoRifleProperties.DamageNear = 80;
        semiAutoRifleProperties.DamageClose = 80;
        semiAutoRifleProperties.MaxRounds = new ItemManager.VariableInteger(30, 45);
        semiAutoRifleProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        semiAutoRifleProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAuto;
        semiAutoRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        semiAutoRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Medium;
        semiAutoRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;

        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);        
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        semiAutoRifle.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);
		
		items.Add(semiAutoRifle);

		//AUTO RIFLE
		Item autoRifle = new Item("Automatic rifle", "Automatic rifles");
		autoRifle.ItemValue = Item.GameItemValues.High;
        autoRifle.Weight = Item.GameItemWeights.VeryHigh;
        autoRifle.Durability = 100;
        autoRifle.MaxDurability = 100;
        autoRifle.NoiseOnUse = Loudness.Sharp;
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
        autoRifleProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        autoRifleProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Medium;
        autoRifleProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;

        autoRifle.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 3, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);        
		
		items.Add(autoRifle);

		//================================================================
		//SUBMACHINE GUNS
		//================================================================
		
		//MACHINE GUN
		Item machineGun = new Item("Machine gun", "Machine guns");
		machineGun.IsSpecial = true;
		machineGun.ItemValue = Item.GameItemValues.High;
        machineGun.Weight = Item.GameItemWeights.VeryHigh;
        machineGun.Durability = 100;
        machineGun.MaxDurability = 100;
        machineGun.NoiseOnUse = Loudness.Sharp;
        
		ItemManager.Item.WeaponProperties machineGunProperties = machineGun.CreateProperty<ItemManager.Item.WeaponProperties>();
        machineGunProperties.AccuracyFar = 50;
        machineGunProperties.AccuracyNear = 90;
        machineGunProperties.AccuracyClose = 70;

        machineGunProperties.DamageFar = 80;
        machineGunProperties.DamageNear = 80;
        machineGunProperties.DamageClose = 80;
        machineGunProperties.MaxTargets = 6;
        machineGunProperties.MaxRounds = new ItemManager.VariableInteger(100, 150);
        machineGunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle;
        machineGunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoThreeShotBurst;
        machineGunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.VeryReliable;
        machineGunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Fast;
        machineGunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.TwoHand;
		
		items.Add(machineGun);
		
		
		//SUBMACHINE GUN
		Item submachineGun = new Item("Submachine gun", "Submachine guns");
		submachineGun.ItemValue = Item.GameItemValues.MediumHigh;
        submachineGun.Weight = Item.GameItemWeights.Medium;
        submachineGun.Durability = 100;
        submachineGun.MaxDurability = 100;
        submachineGun.NoiseOnUse = Loudness.Deafening;
        
		ItemManager.Item.WeaponProperties submachineGunProperties = submachineGun.CreateProperty<ItemManager.Item.WeaponProperties>();
        submachineGunProperties.AccuracyFar = 5;
        submachineGunProperties.AccuracyNear = 50;
        submachineGunProperties.AccuracyClose = 40;

        submachineGunProperties.DamageFar = 5;
        submachineGunProperties.DamageNear = 15;
        submachineGunProperties.DamageClose = 10;
        submachineGunProperties.MaxTargets = 6;
        submachineGunProperties.MaxRounds = new ItemManager.VariableInteger(30, 45);
        submachineGunProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol;
        submachineGunProperties.FiringMode = ItemManager.Item.WeaponProperties.FiringModes.SemiAutoThreeShotBurst;
        submachineGunProperties.Reliability = ItemManager.Item.WeaponProperties.ReliabilityRatings.Reliable;
        submachineGunProperties.ReloadSpeed = ItemManager.Item.WeaponProperties.ReloadSpeeds.Medium;
        submachineGunProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		submachineGunProperties.IsSMG = true;
		
		submachineGun.AddNewDistributionRule(Location.ZoningTypes.ResidentialCampus, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.VeryHigh, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.Business, Location.Room.Purposes.Road, ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 5, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low, ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Guaranteed);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.ResidentialRuralPolice, Location.Room.Purposes.PoliceStation);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.ResidentialOutdoorPolice, Location.Room.Purposes.Police);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.UrbanizedCampusPolice, Location.Room.Purposes.Police);
        submachineGun.AddNewDistributionRule(Location.ZoningTypes.BusinessPolice, Location.Room.Purposes.Police);

		items.Add(submachineGun);
		
		//================================================================
		//TEMPORARY MELEE WEAPONS
		//================================================================
		
		//PISTOL BUTT
		Item pistolButt = new Item("Pistol butt", "Pistol butts");
		pistolButt.ItemValue = Item.GameItemValues.Low;
        pistolButt.Weight = Item.GameItemWeights.Medium;
        pistolButt.Durability = 100;
        pistolButt.MaxDurability = 100;
        pistolButt.Temporary = true;
        pistolButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties pistolButtProperties = pistolButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		pistolButtProperties.AccuracyFar = 0;
        pistolButtProperties.AccuracyNear = 30;
        pistolButtProperties.AccuracyClose = 60;
        pistolButtProperties.DamageFar = 0;
        pistolButtProperties.DamageNear = 10;
        pistolButtProperties.DamageClose = 10;
        pistolButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneHand;
		pistolButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		items.Add(pistolButt);
		
		//RIFLE BUTT
		Item rifleButt = new Item("Rifle butt", "Rifle butts");
		rifleButt.ItemValue = Item.GameItemValues.Low;
        rifleButt.Weight = Item.GameItemWeights.Medium;
        rifleButt.Durability = 100;
        rifleButt.MaxDurability = 100;
        rifleButt.Temporary = true;
        rifleButt.NoiseOnUse = Loudness.Medium;
		
		ItemManager.Item.WeaponProperties rifleButtProperties = rifleButt.CreateProperty<ItemManager.Item.WeaponProperties>();
		rifleButtProperties.AccuracyFar = 0;
        rifleButtProperties.AccuracyNear = 30;
        rifleButtProperties.AccuracyClose = 60;
        rifleButtProperties.DamageFar = 0;
        rifleButtProperties.DamageNear = 20;
        rifleButtProperties.DamageClose = 20;
        rifleButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;
		rifleButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		items.Add(rifleButt);
		
		//SUBMACHINE GUN BUTT
		Item submachineGunButt = new Item("Submachine gun butt", "Submachine gun butts");
		submachineGunButt.ItemValue = Item.GameItemValues.Low;
        submachineGunButt.Weight = Item.GameItemWeights.Medium;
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
        submachineGunButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;
		submachineGunButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		items.Add(submachineGunButt);
		
		//SHOTGUN BUTT
		Item shotgunButt = new Item("Shotgun butt", "Shotgun butts");
		shotgunButt.ItemValue = Item.GameItemValues.Low;
        shotgunButt.Weight = Item.GameItemWeights.Medium;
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
		shotgunButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		shotgunButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;
		
		items.Add(shotgunButt);
		
		//CROSSBOW BUTT
		Item crossbowButt = new Item("Crossbow butt", "crossbow butts");
		crossbowButt.ItemValue = Item.GameItemValues.Low;
        crossbowButt.Weight = Item.GameItemWeights.Medium;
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
        crossbowButtProperties.WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.OneAndAHalfHand;
		crossbowButtProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Blunt;
		
		items.Add(crossbowButt);
	}
}
