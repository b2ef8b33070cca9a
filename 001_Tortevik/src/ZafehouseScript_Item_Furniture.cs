using Tortevik.ItemManager;

public class ZafehouseScript_Item_Furniture
{
    public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
    {
        #region Chair

        Item chair = new Item(
            "Chair",
            "Chairs")
        {
            ItemValue = Item.GameItemValues.Tiny,
            Weight = Item.GameItemWeights.Medium,
        };

        chair.Durability = 100;
        chair.MaxDurability = 100;

        Item.FurnitureProperties chairFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight);

        chairFurniture.KnockedOverAddsDifficulty = true;

        chair.AddProperty(chairFurniture);

        Item.WeaponProperties chairWeapon = chair.CreateProperty<Item.WeaponProperties>();
        chairWeapon.AccuracyFar = 0;
        chairWeapon.AccuracyNear = 25;
        chairWeapon.AccuracyClose = 50;

        chairWeapon.DamageFar = 0;
        chairWeapon.DamageNear = 5;
        chairWeapon.DamageClose = 20;

        chairWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Medium;
        chairWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 4);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 8,
            count_max: 16);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 4,
            count_max: 8);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.InsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 2);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.OutsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.InsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Rare,
            count_min: 1,
            count_max: 1);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 10,
            count_max: 30);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        chair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        items.Add(chair);

        #endregion

        #region Table

        Item table = new Item(
            "Table",
            "Tables")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        table.Durability = 100;
        table.MaxDurability = 100;

        Item.FurnitureProperties tableFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        tableFurniture.KnockedOverAddsDifficulty = true;

        table.AddProperty(tableFurniture);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.InsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 5,
            count_max: 10);

        table.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 4,
            count_max: 12);

        items.Add(table);

        #endregion

        #region Pew
        Item pew = new Item(
            "Pew",
            "Pews")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        pew.Durability = 100;
        pew.MaxDurability = 100;

        Item.FurnitureProperties pewFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        pewFurniture.KnockedOverAddsDifficulty = true;

        pew.AddProperty(pewFurniture);

        items.Add(pew);
        #endregion

        #region Pool table
        Item poolTable = new Item(
            "Pool table",
            "Pool tables")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        poolTable.Durability = 100;
        poolTable.MaxDurability = 100;

        Item.FurnitureProperties poolTableFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium);
        poolTableFurniture.KnockedOverAddsDifficulty = true;

        poolTable.AddProperty(poolTableFurniture);

        items.Add(poolTable);
        #endregion

        #region Lounge
        Item lounge = new Item(
            "Lounge",
            "Lounges")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        lounge.Durability = 100;
        lounge.MaxDurability = 100;

        Item.FurnitureProperties loungeFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy);

        loungeFurniture.KnockedOverAddsDifficulty = true;

        lounge.AddProperty(loungeFurniture);
        lounge.AddNewDistributionRule(
           zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
           roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
           rarity_: Item.ItemDistributionRule.Rarity.Common,
           count_min: 1,
           count_max: 1);
        lounge.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Highway,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal);

        items.Add(lounge);
        #endregion

        #region Lounge chair
        Item loungeChair = new Item(
            "Lounge chair",
            "Lounge chairs")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        loungeChair.Durability = 100;
        loungeChair.MaxDurability = 100;

        Item.FurnitureProperties loungeChairFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy);

        loungeChairFurniture.KnockedOverAddsDifficulty = true;

        loungeChair.AddProperty(loungeChairFurniture);

        loungeChair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        loungeChair.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Highway,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal);

        items.Add(loungeChair);
        #endregion

        #region Stool
        Item stool = new Item(
            "Stool",
            "Stools")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        stool.Durability = 100;
        stool.MaxDurability = 100;

        Item.FurnitureProperties stoolFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy);
        stoolFurniture.KnockedOverAddsDifficulty = true;

        stool.AddProperty(stoolFurniture);

        Item.WeaponProperties stoolWeapon = stool.CreateProperty<Item.WeaponProperties>();
        stoolWeapon.AccuracyFar = 0;
        stoolWeapon.AccuracyNear = 25;
        stoolWeapon.AccuracyClose = 50;

        stoolWeapon.DamageFar = 0;
        stoolWeapon.DamageNear = 5;
        stoolWeapon.DamageClose = 15;
        stoolWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        stoolWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Medium;

        stool.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 3);

        stool.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Laundry,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 3);

        stool.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 4,
            count_max: 12);

        items.Add(stool);

        #endregion

        #region Coffee table
        Item coffeeTable = new Item(
            "Coffee table",
            "Coffee tables")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        coffeeTable.Durability = 100;
        coffeeTable.MaxDurability = 100;

        Item.FurnitureProperties coffeeTableFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        coffeeTableFurniture.KnockedOverAddsDifficulty = true;

        coffeeTable.AddProperty(coffeeTableFurniture);

        coffeeTable.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.InsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        items.Add(coffeeTable);

        #endregion

        #region Shelf
        Item shelf = new Item(
            "Shelf",
            "Shelves")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        shelf.Durability = 100;
        shelf.MaxDurability = 100;

        Item.FurnitureProperties shelfFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        shelfFurniture.KnockedOverAddsDifficulty = true;

        shelf.AddProperty(shelfFurniture);

        shelf.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 0,
            count_max: 2);

        shelf.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        shelf.AddNewDistributionRule(
             zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
             roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage,
             rarity_: Item.ItemDistributionRule.Rarity.Common,
             count_min: 10,
             count_max: 20);

        items.Add(shelf);
        #endregion

        #region Lamp
        Item lamp = new Item(
            "Lamp",
            "Lamps")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        lamp.Durability = 100;
        lamp.MaxDurability = 100;

        Item.FurnitureProperties lampFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light);
        lampFurniture.KnockedOverAddsDifficulty = true;

        lamp.AddProperty(lampFurniture);

        Item.WeaponProperties lampWeapon = lamp.CreateProperty<Item.WeaponProperties>();
        lampWeapon.AccuracyFar = 0;
        lampWeapon.AccuracyNear = 25;
        lampWeapon.AccuracyClose = 75;
        lampWeapon.DamageFar = 0;
        lampWeapon.DamageNear = 5;
        lampWeapon.DamageClose = 10;
        lampWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        lampWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        lamp.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        lamp.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        lamp.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        lamp.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 2,
            count_max: 6);

        items.Add(lamp);
        #endregion

        #region Television
        Item television = new Item(
            "Television",
            "Televisions")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        television.Durability = 100;
        television.MaxDurability = 100;

        Item.FurnitureProperties televisionFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        televisionFurniture.KnockedOverAddsDifficulty = true;
        television.AddProperty(televisionFurniture);

        television.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotCommunal,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        television.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Rare,
            count_min: 1,
            count_max: 1);

        television.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Highway,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office);

        items.Add(television);

        #endregion

        #region Broken computer
        Item brokenComputer = new Item(
            "Broken computer",
            "Broken computers")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Medium,
        };

        brokenComputer.Durability = 100;
        brokenComputer.MaxDurability = 100;

        Item.FurnitureProperties brokenComputerFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        brokenComputerFurniture.KnockedOverAddsDifficulty = true;
        brokenComputer.AddProperty(brokenComputerFurniture);

        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 0,
            count_max: 1);


        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 2);

        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Laundry,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 4);

        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen);

        brokenComputer.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Highway,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office);

        items.Add(brokenComputer);

        #endregion

        #region Dead laptop
        Item deadLaptop = new Item(
            "Dead laptop",
            "Dead laptops")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        deadLaptop.Durability = 100;
        deadLaptop.MaxDurability = 100;

        Item.FurnitureProperties deadLaptopFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        deadLaptopFurniture.KnockedOverAddsDifficulty = false;

        deadLaptop.AddProperty(deadLaptopFurniture);

        Item.WeaponProperties deadLaptopWeapon = deadLaptop.CreateProperty<Item.WeaponProperties>();
        deadLaptopWeapon.AccuracyFar = 0;
        deadLaptopWeapon.AccuracyNear = 25;
        deadLaptopWeapon.AccuracyClose = 50;
        deadLaptopWeapon.DamageFar = 0;
        deadLaptopWeapon.DamageNear = 5;
        deadLaptopWeapon.DamageClose = 10;
        deadLaptopWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        deadLaptopWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        deadLaptop.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office,
            rarity_: Item.ItemDistributionRule.Rarity.Rare,
            count_min: 1,
            count_max: 1);

        deadLaptop.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom);

        deadLaptop.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen);

        deadLaptop.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Highway,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Office);

        items.Add(deadLaptop);

        #endregion

        #region Refrigerator
        Item refrigerator = new Item(
            "Refrigerator",
            "Refrigerators")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.ExtremelyHeavy,
        };

        refrigerator.Durability = 100;
        refrigerator.MaxDurability = 100;

        Item.FurnitureProperties refrigeratorFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        refrigeratorFurniture.KnockedOverAddsDifficulty = true;

        refrigerator.AddProperty(refrigeratorFurniture);

        refrigerator.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        refrigerator.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 4);

        items.Add(refrigerator);
        #endregion

        #region Microwave oven
        Item microwaveOven = new Item(
            "Microwave oven",
            "Microwave ovens")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        microwaveOven.Durability = 100;
        microwaveOven.MaxDurability = 100;

        Item.FurnitureProperties microwaveOvenFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        microwaveOvenFurniture.KnockedOverAddsDifficulty = true;
        microwaveOven.AddProperty(microwaveOvenFurniture);

        Item.WeaponProperties microwaveOvenWeapon = microwaveOven.CreateProperty<Item.WeaponProperties>();
        microwaveOvenWeapon.AccuracyFar = 0;
        microwaveOvenWeapon.AccuracyNear = 25;
        microwaveOvenWeapon.AccuracyClose = 50;
        microwaveOvenWeapon.DamageFar = 0;
        microwaveOvenWeapon.DamageNear = 5;
        microwaveOvenWeapon.DamageClose = 10;
        microwaveOvenWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        microwaveOvenWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Medium;

        microwaveOven.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        microwaveOven.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 4);

        items.Add(microwaveOven);

        #endregion

        #region Toaster
        Item toaster = new Item(
            "Toaster",
            "Toasters")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        toaster.Durability = 100;
        toaster.MaxDurability = 100;

        Item.FurnitureProperties toasterFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        toasterFurniture.KnockedOverAddsDifficulty = true;
        toaster.AddProperty(toasterFurniture);

        Item.WeaponProperties toasterWeapon = toaster.CreateProperty<Item.WeaponProperties>();
        toasterWeapon.AccuracyFar = 0;
        toasterWeapon.AccuracyNear = 25;
        toasterWeapon.AccuracyClose = 50;
        toasterWeapon.DamageFar = 0;
        toasterWeapon.DamageNear = 5;
        toasterWeapon.DamageClose = 10;
        toasterWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Medium;
        toasterWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;

        toaster.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        toaster.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 4);

        items.Add(toaster);
        #endregion

        #region Kettle
        Item kettle = new Item(
            "Kettle",
            "Kettles")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        kettle.Durability = 100;
        kettle.MaxDurability = 100;

        Item.FurnitureProperties kettleFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        kettleFurniture.KnockedOverAddsDifficulty = true;
        kettle.AddProperty(kettleFurniture);

        Item.WeaponProperties kettleWeapon = kettle.CreateProperty<Item.WeaponProperties>();
        kettleWeapon.AccuracyFar = 0;
        kettleWeapon.AccuracyNear = 25;
        kettleWeapon.AccuracyClose = 50;
        kettleWeapon.DamageFar = 0;
        kettleWeapon.DamageNear = 5;
        kettleWeapon.DamageClose = 10;
        kettleWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        kettleWeapon.WieldRating = Item.WeaponProperties.WieldRatings.VeryEasy;

        kettle.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Kitchen,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        items.Add(kettle);
        #endregion

        #region Coffee pot
        Item coffeePot = new Item(
            "Coffee pot",
            "Coffee pots")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Light,
        };

        coffeePot.Durability = 100;
        coffeePot.MaxDurability = 100;

        Item.FurnitureProperties coffeePotFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Small,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        coffeePotFurniture.KnockedOverAddsDifficulty = true;
        coffeePot.AddProperty(coffeePotFurniture);

        Item.WeaponProperties coffeePotWeapon = coffeePot.CreateProperty<Item.WeaponProperties>();
        coffeePotWeapon.AccuracyFar = 0;
        coffeePotWeapon.AccuracyNear = 30;
        coffeePotWeapon.AccuracyClose = 55;
        coffeePotWeapon.DamageFar = 0;
        coffeePotWeapon.DamageNear = 10;
        coffeePotWeapon.DamageClose = 15;
        coffeePotWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;
        coffeePotWeapon.WieldRating = Item.WeaponProperties.WieldRatings.VeryEasy;

        items.Add(coffeePot);

        #endregion

        #region Beer keg
        Item beerKeg = new Item(
            "Beer keg",
            "Beer kegs")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        beerKeg.Durability = 100;
        beerKeg.MaxDurability = 100;

        Item.FurnitureProperties beerKegFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        beerKegFurniture.KnockedOverAddsDifficulty = true;
        beerKeg.AddProperty(beerKegFurniture);

        items.Add(beerKeg);

        #endregion

        #region Desk
        Item desk = new Item(
            "Desk",
            "Desks")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Heavy,
        };

        desk.Durability = 100;
        desk.MaxDurability = 100;

        Item.FurnitureProperties deskFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        deskFurniture.KnockedOverAddsDifficulty = true;
        desk.AddProperty(deskFurniture);

        desk.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        desk.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.HotspotPersonal,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 10,
            count_max: 20);

        items.Add(desk);
        #endregion

        #region Bathroom mirror
        Item bathroomMirror = new Item(
            "Bathroom mirror",
            "Bathroom mirrors")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Medium,
        };

        bathroomMirror.Durability = 100;
        bathroomMirror.MaxDurability = 100;

        Item.FurnitureProperties bathroomMirrorFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        bathroomMirrorFurniture.KnockedOverAddsDifficulty = true;
        bathroomMirror.AddProperty(bathroomMirrorFurniture);

        bathroomMirror.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        items.Add(bathroomMirror);

        #endregion

        #region Shower
        Item shower = new Item(
            "Shower",
            "Shower areas")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.ExtremelyHeavy,
            IgnoreForBarricades = true,
        };

        shower.Durability = 100;
        shower.MaxDurability = 100;

        Item.FurnitureProperties showerFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Light);

        showerFurniture.KnockedOverAddsDifficulty = true;

        shower.AddProperty(showerFurniture);

        shower.AddNewDistributionRule(
             zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
             roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom,
             rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
             count_min: 1,
             count_max: 1);

        items.Add(shower);
        #endregion

        #region Medicine cabinet
        Item medicineCabinet = new Item(
            "Medicine cabinet",
            "Medicine cabinets")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Medium,
        };

        medicineCabinet.Durability = 100;
        medicineCabinet.MaxDurability = 100;

        Item.FurnitureProperties medicineCabinetFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        medicineCabinetFurniture.KnockedOverAddsDifficulty = true;
        medicineCabinet.AddProperty(medicineCabinetFurniture);

        medicineCabinet.AddNewDistributionRule(
             zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
             roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bathroom,
             rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
             count_min: 1,
             count_max: 1);

        medicineCabinet.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Laundry,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 6);

        medicineCabinet.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Storage,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 2,
            count_max: 6);

        items.Add(medicineCabinet);

        #endregion

        #region Bed
        Item bed = new Item(
            "Bed",
            "Beds")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        bed.Durability = 100;
        bed.MaxDurability = 100;

        Item.FurnitureProperties bedFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy);
        bedFurniture.KnockedOverAddsDifficulty = false;
        bed.AddProperty(bedFurniture);

        bed.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 1);

        bed.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 1,
            count_max: 2);

        bed.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.OutsideCity,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 4,
            count_max: 8);

        bed.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Common,
            count_min: 4,
            count_max: 8);

        items.Add(bed);

        #endregion

        #region Bedside table
        Item bedsideTable = new Item(
            "Bedside table",
            "Bedside tables")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Medium,
        };

        bedsideTable.Durability = 100;
        bedsideTable.MaxDurability = 100;

        Item.FurnitureProperties bedsideTableFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Medium,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Medium,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.Light,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        bedsideTableFurniture.KnockedOverAddsDifficulty = true;
        bedsideTable.AddProperty(bedsideTableFurniture);

        bedsideTable.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 2);

        bedsideTable.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 4,
            count_max: 8);

        items.Add(bedsideTable);

        #endregion

        #region Wardrobe
        Item wardrobe = new Item(
            "Wardrobe",
            "Wardrobes")
        {
            ItemValue = Item.GameItemValues.Small,
            Weight = Item.GameItemWeights.Medium,
        };

        wardrobe.Durability = 100;
        wardrobe.MaxDurability = 100;

        Item.FurnitureProperties wardrobeFurniture = new Item.FurnitureProperties(
            size: Item.FurnitureProperties.FurnitureSize.Large,
            materialLong: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy,
            materialMedium: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            materialShort: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            pitchVariation: Item.FurnitureProperties.FurnitureMaterialContribution.VeryLight,
            rollVariation: Item.FurnitureProperties.FurnitureMaterialContribution.Heavy);
        wardrobeFurniture.KnockedOverAddsDifficulty = true;
        wardrobe.AddProperty(wardrobeFurniture);

        wardrobe.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 1,
            count_max: 1);

        wardrobe.AddNewDistributionRule(
            zoningTypes_: Tortevik.LocationManager.Location.ZoningTypes.MedicalCampus,
            roomPurposes_: Tortevik.LocationManager.Location.Room.Purposes.Bedroom,
            rarity_: Item.ItemDistributionRule.Rarity.Uncommon,
            count_min: 4,
            count_max: 8);

        items.Add(wardrobe);

        #endregion
    }
}
