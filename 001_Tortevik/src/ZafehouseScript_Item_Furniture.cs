/*
 * Builds a fixed catalogue of furniture and household objects and adds each one to the
 * ItemCollection the caller passes in. Every entry follows the same steps. An Item is built with a
 * singular and a plural name and given value and weight grades, and its durability is set to 100
 * out of 100. A FurnitureProperties block with a size grade, five material grades and a knock-over
 * flag is attached, and eight entries also get a melee WeaponProperties block. Most entries then
 * get distribution rules that pair a zoning type with a room purpose. Each item is added only
 * after all of its settings are made, and the collection is the only thing the entries share.
 */
using static Tortevik.ItemManager;

/// <summary>
/// The class has no fields and one static method, so callers use it without creating an instance.
/// Nothing in it checks whether an item with the same name is already in the collection, so how
/// repeated calls behave is up to ItemCollection.Add.
/// </summary>
public class ZafehouseScript_Item_Furniture
{
    /// <summary>
    /// The collection is passed by ref, but it is only added to and never reassigned, so the
    /// caller's reference keeps pointing at the same object. The method makes 26 Add calls, one per
    /// region, in the order the regions appear from Chair to Wardrobe.
    /// </summary>
    public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
    {
        #region Chair

        // The constructor takes the singular display name first and the plural second, and the
        // object initializer then sets the grades. The chair is the only entry in this method
        // graded VeryLow in value; every other item is graded Low.
        Item chair = new Item(
            "Chair",
            "Chairs")
        {
            ItemValue = Item.GameItemValues.VeryLow,
            Weight = Item.GameItemWeights.Moderate,
        };

        // Durability is set equal to MaxDurability, so the chair starts at its maximum. Every item
        // in this method uses the same 100 of 100 pair, so changing that scale means editing each
        // region.
        chair.Durability = 100;
        chair.MaxDurability = 100;

        // The size and the five material grades are named arguments, so their order in the call
        // does not matter. The chair is mostly wood (Large), with Tiny metal, plastic and fabric
        // and no glass.
        Item.FurnitureProperties chairFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny);

        // This flag is set after construction because the constructor call takes no argument for
        // it. Only the dead laptop and the bed set it to false; every other entry sets it to true.
        chairFurniture.KnockedOverAddsDifficulty = true;

        // The furniture block is built as its own object and then handed to the item. The weapon
        // block below is made the other way: it is obtained from the item through CreateProperty
        // and filled in afterwards.
        chair.AddProperty(chairFurniture);

        // Every weapon setting that follows is written onto the object returned here. It is never
        // passed to AddProperty, so it must be configured through this reference.
        Item.WeaponProperties chairWeapon = chair.CreateProperty<Item.WeaponProperties>();
        // Accuracy is given for three bands, Far, Near and Close, and rises 0, 25, 50 as the band
        // narrows. A Far accuracy of 0 appears in every weapon block in this method.
        chairWeapon.AccuracyFar = 0;
        chairWeapon.AccuracyNear = 25;
        chairWeapon.AccuracyClose = 50;

        // Damage uses the same three bands: 0, 5 and 20. The chair's Close damage of 20 is the
        // highest of the eight weapon blocks here. The stool and the coffee pot reach 15, and the
        // rest stop at 10.
        chairWeapon.DamageFar = 0;
        chairWeapon.DamageNear = 5;
        chairWeapon.DamageClose = 20;

        // The chair shares the Moderate wield rating with the stool, the microwave oven and the
        // toaster. The lamp, dead laptop, kettle and coffee pot use Easy. All eight weapon blocks
        // deal Crushing damage.
        chairWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;
        chairWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        // Each full rule names a zoning type, a room purpose, a rarity grade and a minimum and
        // maximum amount. For Residential Work the chair is Common, with an amount range of 2 to
        // 4.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 4);

        // Commercial Social rooms get a Common range of 8 to 16. That span of 8 is the second
        // largest of the chair's rules, after the Industrial Sleep rule below.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 8,
            maximumAmount: 16);

        // Residential Sleep, Common, 4 to 8. The same zone and purpose pair is passed again two
        // rules further down with a range of exactly 1.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 4,
            maximumAmount: 8);

        // Commercial Sleep, Common, 1 to 2. This pair also comes back below with Rare rarity and a
        // single chair, so the chair gets two calls for it.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 2);

        // This is the second call for Residential Sleep, with minimum equal to maximum. This
        // method only makes the calls in order; how it combines with the 4 to 8 rule above is
        // decided inside AddNewDistributionRule.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        // This is the second Commercial Sleep call. It uses Rare instead of Common, and its
        // minimum and maximum are both 1.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Rare,
            minimumAmount: 1,
            maximumAmount: 1);

        // Industrial Sleep spans 10 to 30, a gap of 20 between minimum and maximum. That is the
        // widest range in the method: the desk's and shelf's industrial rules span 10 to 20, and
        // the table's spans 5 to 10.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 10,
            maximumAmount: 30);

        // This short form gives only the zone and the room purpose, so the rarity and amounts come
        // from AddNewDistributionRule's own defaults. The next call and many later regions use the
        // same two-argument form.
        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        chair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        // The chair is added only after its furniture block, its weapon block and all nine rules
        // are set. The chair variable is not used again after this line.
        items.Add(chair);

        #endregion

        #region Table

        // The table is Low in value and Heavy in weight. Unlike the chair, it gets no weapon
        // block, so it carries only furniture data and placement rules.
        Item table = new Item(
            "Table",
            "Tables")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        table.Durability = 100;
        table.MaxDurability = 100;

        // The table is sized Large and is mostly wood, with Small metal and Tiny plastic and no
        // glass or fabric. The pew uses exactly the same grades.
        Item.FurnitureProperties tableFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        tableFurniture.KnockedOverAddsDifficulty = true;

        table.AddProperty(tableFurniture);

        // Commercial Work, Common, exactly one table (minimum and maximum both 1).
        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        // Three short-form calls in a row cover Residential Hygiene, Sleep and Storage, each using
        // the method's default rarity and amounts.
        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep);

        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        // Industrial Storage, Common, 5 to 10 tables.
        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 5,
            maximumAmount: 10);

        // Commercial Social, Common, 4 to 12. The stool has the same range for the same pair.
        table.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 4,
            maximumAmount: 12);

        items.Add(table);

        #endregion

        #region Pew
        // The pew is graded VeryHeavy. Its size and material grades are identical to the table's.
        Item pew = new Item(
            "Pew",
            "Pews")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        pew.Durability = 100;
        pew.MaxDurability = 100;

        Item.FurnitureProperties pewFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        pewFurniture.KnockedOverAddsDifficulty = true;

        // The pew gets no distribution rule in this method, so nothing here places it in any zone
        // or room. The pool table, coffee pot and beer keg are also registered with no rules.
        pew.AddProperty(pewFurniture);

        items.Add(pew);
        #endregion

        #region Pool table
        // The pool table copies the table's size, wood, metal, glass and plastic grades. It
        // differs only in having Moderate fabric.
        Item poolTable = new Item(
            "Pool table",
            "Pool tables")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        poolTable.Durability = 100;
        poolTable.MaxDurability = 100;

        Item.FurnitureProperties poolTableFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate);
        poolTableFurniture.KnockedOverAddsDifficulty = true;

        // No distribution rules follow for the pool table before it is added.
        poolTable.AddProperty(poolTableFurniture);

        items.Add(poolTable);
        #endregion

        #region Lounge
        // The lounge is VeryHeavy and Large. Its wood and fabric grades are the reverse of the
        // chair's balance: Moderate wood and Large fabric.
        Item lounge = new Item(
            "Lounge",
            "Lounges")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        lounge.Durability = 100;
        lounge.MaxDurability = 100;

        Item.FurnitureProperties loungeFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Large);

        loungeFurniture.KnockedOverAddsDifficulty = true;

        lounge.AddProperty(loungeFurniture);
        // Residential Social, Common, exactly one lounge. The next call adds Industrial Social in
        // the short form with default rarity and amounts.
        lounge.AddNewDistributionRule(
           zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
           roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
           itemRarity: Item.ItemDistributionRule.Rarity.Common,
           minimumAmount: 1,
           maximumAmount: 1);
        lounge.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social);

        items.Add(lounge);
        #endregion

        #region Lounge chair
        // The lounge chair has the same material grades as the lounge but is one step smaller
        // (Medium) and lighter (Heavy instead of VeryHeavy). It gets the same two rules.
        Item loungeChair = new Item(
            "Lounge chair",
            "Lounge chairs")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        loungeChair.Durability = 100;
        loungeChair.MaxDurability = 100;

        Item.FurnitureProperties loungeChairFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Large);

        loungeChairFurniture.KnockedOverAddsDifficulty = true;

        loungeChair.AddProperty(loungeChairFurniture);

        loungeChair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        loungeChair.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social);

        items.Add(loungeChair);
        #endregion

        #region Stool
        // The stool is Light and Small. It has no wood, Moderate metal and plastic, and Large
        // fabric.
        Item stool = new Item(
            "Stool",
            "Stools")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        stool.Durability = 100;
        stool.MaxDurability = 100;

        Item.FurnitureProperties stoolFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Large);
        stoolFurniture.KnockedOverAddsDifficulty = true;

        stool.AddProperty(stoolFurniture);

        // The stool matches the chair's accuracy (0, 25, 50) and Near damage of 5, but its Close
        // damage is 15 instead of 20. Its wield rating is still Moderate even though its weight is
        // Light.
        Item.WeaponProperties stoolWeapon = stool.CreateProperty<Item.WeaponProperties>();
        stoolWeapon.AccuracyFar = 0;
        stoolWeapon.AccuracyNear = 25;
        stoolWeapon.AccuracyClose = 50;

        stoolWeapon.DamageFar = 0;
        stoolWeapon.DamageNear = 5;
        stoolWeapon.DamageClose = 15;
        stoolWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        stoolWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;

        // Residential Eat and Residential Hygiene each get a Common range of 1 to 3. Commercial
        // Social below gets 4 to 12.
        stool.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 3);

        stool.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 3);

        stool.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 4,
            maximumAmount: 12);

        items.Add(stool);

        #endregion

        #region Coffee table
        // The coffee table is Medium. Its only materials are Moderate wood and Moderate glass.
        Item coffeeTable = new Item(
            "Coffee table",
            "Coffee tables")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        coffeeTable.Durability = 100;
        coffeeTable.MaxDurability = 100;

        Item.FurnitureProperties coffeeTableFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        coffeeTableFurniture.KnockedOverAddsDifficulty = true;

        coffeeTable.AddProperty(coffeeTableFurniture);

        // Its only rule is Commercial Social, Common, exactly one coffee table.
        coffeeTable.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        items.Add(coffeeTable);

        #endregion

        #region Shelf
        // The shelf is Large, and wood is its only material, graded Large; all other grades are
        // None.
        Item shelf = new Item(
            "Shelf",
            "Shelves")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        shelf.Durability = 100;
        shelf.MaxDurability = 100;

        Item.FurnitureProperties shelfFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        shelfFurniture.KnockedOverAddsDifficulty = true;

        shelf.AddProperty(shelfFurniture);

        // The minimum here is 0, so the range for Residential Work runs from no shelves up to 2.
        // The broken computer's Residential Sleep rule is the only other rule in this method that
        // starts at 0.
        shelf.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 0,
            maximumAmount: 2);

        shelf.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        // Industrial Storage, Common, 10 to 20 shelves. The desk's Industrial Sleep rule uses the
        // same range.
        shelf.AddNewDistributionRule(
             zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
             roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage,
             itemRarity: Item.ItemDistributionRule.Rarity.Common,
             minimumAmount: 10,
             maximumAmount: 20);

        items.Add(shelf);
        #endregion

        #region Lamp
        // The lamp has all five material grades set to Small. It is the only entry in this method
        // with an even spread across materials.
        Item lamp = new Item(
            "Lamp",
            "Lamps")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        lamp.Durability = 100;
        lamp.MaxDurability = 100;

        Item.FurnitureProperties lampFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Small);
        lampFurniture.KnockedOverAddsDifficulty = true;

        lamp.AddProperty(lampFurniture);

        // The lamp's Close accuracy of 75 is the highest of the eight weapon blocks. Its damage
        // still stops at 10, and its wield rating is Easy.
        Item.WeaponProperties lampWeapon = lamp.CreateProperty<Item.WeaponProperties>();
        lampWeapon.AccuracyFar = 0;
        lampWeapon.AccuracyNear = 25;
        lampWeapon.AccuracyClose = 75;
        lampWeapon.DamageFar = 0;
        lampWeapon.DamageNear = 5;
        lampWeapon.DamageClose = 10;
        lampWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        lampWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        // Residential Work, Uncommon, exactly one lamp. Industrial Work further down is also
        // Uncommon but allows 2 to 6.
        lamp.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        lamp.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        lamp.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage);

        lamp.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 2,
            maximumAmount: 6);

        items.Add(lamp);
        #endregion

        #region Television
        // The television is VeryHeavy and Large. Glass is its largest material, followed by
        // Moderate plastic and Small metal, with no wood or fabric.
        Item television = new Item(
            "Television",
            "Televisions")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        television.Durability = 100;
        television.MaxDurability = 100;

        Item.FurnitureProperties televisionFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        televisionFurniture.KnockedOverAddsDifficulty = true;
        television.AddProperty(televisionFurniture);

        // Residential Social, Uncommon, one television. Commercial Sleep next is Rare with one,
        // like the chair's Rare rule for that pair, and Industrial Work uses the short form.
        television.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Social,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        television.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Rare,
            minimumAmount: 1,
            maximumAmount: 1);

        television.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work);

        items.Add(television);

        #endregion

        #region Broken computer
        // The broken computer is graded Moderate in weight and Medium in size. Its materials are
        // Small metal and Moderate plastic.
        Item brokenComputer = new Item(
            "Broken computer",
            "Broken computers")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Moderate,
        };

        brokenComputer.Durability = 100;
        brokenComputer.MaxDurability = 100;

        Item.FurnitureProperties brokenComputerFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        brokenComputerFurniture.KnockedOverAddsDifficulty = true;
        brokenComputer.AddProperty(brokenComputerFurniture);

        // The minimum is 0 and the maximum 1, so this Residential Sleep rule allows either no
        // broken computer or one.
        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 0,
            maximumAmount: 1);


        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 2);

        // This is the first rule in the method for the GovernmentalHealth zone. It gives Hygiene
        // rooms a Common range of 2 to 4.
        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 4);

        // Three short-form calls follow for Residential Hygiene, Residential Eat and Industrial
        // Work, each using the default rarity and amounts.
        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat);

        brokenComputer.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work);

        items.Add(brokenComputer);

        #endregion

        #region Dead laptop
        // The dead laptop is graded Light but sized Medium. Those two grades are set
        // independently, so they do not have to follow each other.
        Item deadLaptop = new Item(
            "Dead laptop",
            "Dead laptops")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        deadLaptop.Durability = 100;
        deadLaptop.MaxDurability = 100;

        Item.FurnitureProperties deadLaptopFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        // The dead laptop is one of only two entries in this method that set the knock-over flag
        // to false; the other is the bed.
        deadLaptopFurniture.KnockedOverAddsDifficulty = false;

        deadLaptop.AddProperty(deadLaptopFurniture);

        // The dead laptop has the standard 0, 25, 50 accuracy and 0, 5, 10 damage, like the
        // microwave oven, toaster and kettle. Its wield rating is Easy.
        Item.WeaponProperties deadLaptopWeapon = deadLaptop.CreateProperty<Item.WeaponProperties>();
        deadLaptopWeapon.AccuracyFar = 0;
        deadLaptopWeapon.AccuracyNear = 25;
        deadLaptopWeapon.AccuracyClose = 50;
        deadLaptopWeapon.DamageFar = 0;
        deadLaptopWeapon.DamageNear = 5;
        deadLaptopWeapon.DamageClose = 10;
        deadLaptopWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        deadLaptopWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        // Residential Work, Rare, exactly one dead laptop. This is the only Rare rule for this
        // item; the rest use the short form.
        deadLaptop.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work,
            itemRarity: Item.ItemDistributionRule.Rarity.Rare,
            minimumAmount: 1,
            maximumAmount: 1);

        deadLaptop.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene);

        deadLaptop.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat);

        deadLaptop.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Work);

        items.Add(deadLaptop);

        #endregion

        #region Refrigerator
        // The refrigerator's weight is Immoveable, a grade it shares only with the shower in this
        // method.
        Item refrigerator = new Item(
            "Refrigerator",
            "Refrigerators")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Immoveable,
        };

        refrigerator.Durability = 100;
        refrigerator.MaxDurability = 100;

        Item.FurnitureProperties refrigeratorFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        refrigeratorFurniture.KnockedOverAddsDifficulty = true;

        refrigerator.AddProperty(refrigeratorFurniture);

        // Residential Eat gets exactly one refrigerator. Commercial Eat below gets 2 to 4, the
        // same Common range the microwave oven and toaster use for that pair.
        refrigerator.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        refrigerator.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 4);

        items.Add(refrigerator);
        #endregion

        #region Microwave oven
        // The microwave oven is Heavy. Its material grades match the refrigerator's exactly (Large
        // metal, Small glass, Moderate plastic), but it is sized Medium instead of Large.
        Item microwaveOven = new Item(
            "Microwave oven",
            "Microwave ovens")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        microwaveOven.Durability = 100;
        microwaveOven.MaxDurability = 100;

        Item.FurnitureProperties microwaveOvenFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        microwaveOvenFurniture.KnockedOverAddsDifficulty = true;
        microwaveOven.AddProperty(microwaveOvenFurniture);

        // The microwave oven's weapon values are identical to the toaster's, including the
        // Moderate wield rating. They differ from the kettle's only in that rating.
        Item.WeaponProperties microwaveOvenWeapon = microwaveOven.CreateProperty<Item.WeaponProperties>();
        microwaveOvenWeapon.AccuracyFar = 0;
        microwaveOvenWeapon.AccuracyNear = 25;
        microwaveOvenWeapon.AccuracyClose = 50;
        microwaveOvenWeapon.DamageFar = 0;
        microwaveOvenWeapon.DamageNear = 5;
        microwaveOvenWeapon.DamageClose = 10;
        microwaveOvenWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        microwaveOvenWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;

        // Residential Eat is Uncommon with exactly one. Commercial Eat is Common with 2 to 4.
        microwaveOven.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        microwaveOven.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 4);

        items.Add(microwaveOven);

        #endregion

        #region Toaster
        // The toaster is Light and Small. It has Large metal and Small plastic.
        Item toaster = new Item(
            "Toaster",
            "Toasters")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        toaster.Durability = 100;
        toaster.MaxDurability = 100;

        Item.FurnitureProperties toasterFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        toasterFurniture.KnockedOverAddsDifficulty = true;
        toaster.AddProperty(toasterFurniture);

        // The toaster uses the standard 0, 25, 50 accuracy and 0, 5, 10 damage, but its wield
        // rating is Moderate rather than Easy.
        Item.WeaponProperties toasterWeapon = toaster.CreateProperty<Item.WeaponProperties>();
        toasterWeapon.AccuracyFar = 0;
        toasterWeapon.AccuracyNear = 25;
        toasterWeapon.AccuracyClose = 50;
        toasterWeapon.DamageFar = 0;
        toasterWeapon.DamageNear = 5;
        toasterWeapon.DamageClose = 10;
        toasterWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;
        toasterWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        // The toaster's two rules mirror the microwave oven's: Residential Eat Uncommon with one,
        // and Commercial Eat Common with 2 to 4.
        toaster.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        toaster.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 4);

        items.Add(toaster);
        #endregion

        #region Kettle
        // The kettle is Light and Small. Its materials are Moderate metal and Moderate plastic,
        // the same as the coffee pot's.
        Item kettle = new Item(
            "Kettle",
            "Kettles")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        kettle.Durability = 100;
        kettle.MaxDurability = 100;

        Item.FurnitureProperties kettleFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        kettleFurniture.KnockedOverAddsDifficulty = true;
        kettle.AddProperty(kettleFurniture);

        // The kettle uses the standard accuracy and damage values with an Easy wield rating.
        Item.WeaponProperties kettleWeapon = kettle.CreateProperty<Item.WeaponProperties>();
        kettleWeapon.AccuracyFar = 0;
        kettleWeapon.AccuracyNear = 25;
        kettleWeapon.AccuracyClose = 50;
        kettleWeapon.DamageFar = 0;
        kettleWeapon.DamageNear = 5;
        kettleWeapon.DamageClose = 10;
        kettleWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        kettleWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        // The kettle has only one rule, Residential Eat, Uncommon, exactly one. It has no
        // commercial rule.
        kettle.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Eat,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        items.Add(kettle);
        #endregion

        #region Coffee pot
        // The coffee pot has the same weight, size and material grades as the kettle. Only its
        // weapon values and its lack of rules set it apart.
        Item coffeePot = new Item(
            "Coffee pot",
            "Coffee pots")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Light,
        };

        coffeePot.Durability = 100;
        coffeePot.MaxDurability = 100;

        Item.FurnitureProperties coffeePotFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Small,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        coffeePotFurniture.KnockedOverAddsDifficulty = true;
        coffeePot.AddProperty(coffeePotFurniture);

        // The coffee pot is the only weapon block whose Near and Close values differ from the
        // 25/50 accuracy and 5 Near damage the other weapon entries use at those bands. Here
        // accuracy is 30 and 55, damage 10 and 15.
        Item.WeaponProperties coffeePotWeapon = coffeePot.CreateProperty<Item.WeaponProperties>();
        coffeePotWeapon.AccuracyFar = 0;
        coffeePotWeapon.AccuracyNear = 30;
        coffeePotWeapon.AccuracyClose = 55;
        coffeePotWeapon.DamageFar = 0;
        coffeePotWeapon.DamageNear = 10;
        coffeePotWeapon.DamageClose = 15;
        coffeePotWeapon.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
        coffeePotWeapon.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        // No distribution rule is added before the coffee pot goes into the collection.
        items.Add(coffeePot);

        #endregion

        #region Beer keg
        // The beer keg is VeryHeavy and Large, with Large metal and Small plastic.
        Item beerKeg = new Item(
            "Beer keg",
            "Beer kegs")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        beerKeg.Durability = 100;
        beerKeg.MaxDurability = 100;

        Item.FurnitureProperties beerKegFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        beerKegFurniture.KnockedOverAddsDifficulty = true;
        beerKeg.AddProperty(beerKegFurniture);

        // The beer keg is added with no distribution rules.
        items.Add(beerKeg);

        #endregion

        #region Desk
        // The desk is Heavy and Large. It is mostly wood with Small metal and Tiny glass.
        Item desk = new Item(
            "Desk",
            "Desks")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Heavy,
        };

        desk.Durability = 100;
        desk.MaxDurability = 100;

        Item.FurnitureProperties deskFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        deskFurniture.KnockedOverAddsDifficulty = true;
        desk.AddProperty(deskFurniture);

        // Residential Sleep gets exactly one desk. Industrial Sleep below gets 10 to 20, alongside
        // the chair's 10 to 30 for the same pair.
        desk.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        desk.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Industrial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 10,
            maximumAmount: 20);

        items.Add(desk);
        #endregion

        #region Bathroom mirror
        // The bathroom mirror is Large. Glass is its only material, graded Large.
        Item bathroomMirror = new Item(
            "Bathroom mirror",
            "Bathroom mirrors")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Moderate,
        };

        bathroomMirror.Durability = 100;
        bathroomMirror.MaxDurability = 100;

        Item.FurnitureProperties bathroomMirrorFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        bathroomMirrorFurniture.KnockedOverAddsDifficulty = true;
        bathroomMirror.AddProperty(bathroomMirrorFurniture);

        // Its only rule is Residential Hygiene, Common, exactly one mirror.
        bathroomMirror.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        items.Add(bathroomMirror);

        #endregion

        #region Shower
        // The plural name here is "Shower areas" rather than the singular with an added s. The
        // initializer sets IgnoreForBarricades, which no other entry in this method sets.
        Item shower = new Item(
            "Shower",
            "Shower areas")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Immoveable,
            IgnoreForBarricades = true,
        };

        shower.Durability = 100;
        shower.MaxDurability = 100;

        // The shower has Moderate metal and Moderate glass, Small fabric, Tiny plastic and no
        // wood.
        Item.FurnitureProperties showerFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Small);

        showerFurniture.KnockedOverAddsDifficulty = true;

        shower.AddProperty(showerFurniture);

        // Residential Hygiene, Uncommon, exactly one shower. It is the shower's only placement
        // rule.
        shower.AddNewDistributionRule(
             zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
             roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
             itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
             minimumAmount: 1,
             maximumAmount: 1);

        items.Add(shower);
        #endregion

        #region Medicine cabinet
        // The medicine cabinet is Moderate and Medium. Its materials are Moderate glass and
        // plastic with Tiny metal.
        Item medicineCabinet = new Item(
            "Medicine cabinet",
            "Medicine cabinets")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Moderate,
        };

        medicineCabinet.Durability = 100;
        medicineCabinet.MaxDurability = 100;

        Item.FurnitureProperties medicineCabinetFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        medicineCabinetFurniture.KnockedOverAddsDifficulty = true;
        medicineCabinet.AddProperty(medicineCabinetFurniture);

        // Residential Hygiene is Uncommon with exactly one. The two GovernmentalHealth rules below
        // are both Common with 2 to 6, one for Hygiene rooms and one for Storage rooms.
        medicineCabinet.AddNewDistributionRule(
             zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
             roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
             itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
             minimumAmount: 1,
             maximumAmount: 1);

        medicineCabinet.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 6);

        medicineCabinet.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Storage,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 2,
            maximumAmount: 6);

        items.Add(medicineCabinet);

        #endregion

        #region Bed
        // The bed is VeryHeavy and Large. It has Large wood and fabric and Moderate metal.
        Item bed = new Item(
            "Bed",
            "Beds")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.VeryHeavy,
        };

        bed.Durability = 100;
        bed.MaxDurability = 100;

        Item.FurnitureProperties bedFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Large);
        // The bed sets the knock-over flag to false, like the dead laptop and unlike every other
        // entry.
        bedFurniture.KnockedOverAddsDifficulty = false;
        bed.AddProperty(bedFurniture);

        // Residential Sleep, Common, exactly one bed. The same pair is passed again two rules
        // further down with 4 to 8, the reverse of the chair's order.
        bed.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 1);

        bed.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Commercial,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 1,
            maximumAmount: 2);

        // This is the second Residential Sleep call for the bed. The method issues both calls;
        // their combined effect is handled by AddNewDistributionRule.
        bed.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 4,
            maximumAmount: 8);

        // GovernmentalHealth Sleep gets 4 to 8 beds. The bedside table and wardrobe use the same
        // pair and range, but graded Uncommon.
        bed.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Common,
            minimumAmount: 4,
            maximumAmount: 8);

        items.Add(bed);

        #endregion

        #region Bedside table
        // The bedside table is Moderate and Medium. It is mostly wood, with Small metal and Tiny
        // glass and plastic.
        Item bedsideTable = new Item(
            "Bedside table",
            "Bedside tables")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Moderate,
        };

        bedsideTable.Durability = 100;
        bedsideTable.MaxDurability = 100;

        Item.FurnitureProperties bedsideTableFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Medium,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Moderate,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Small,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.None);
        bedsideTableFurniture.KnockedOverAddsDifficulty = true;
        bedsideTable.AddProperty(bedsideTableFurniture);

        // Residential Sleep, Uncommon, 1 to 2. GovernmentalHealth Sleep below is also Uncommon,
        // with 4 to 8.
        bedsideTable.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 2);

        bedsideTable.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 4,
            maximumAmount: 8);

        items.Add(bedsideTable);

        #endregion

        #region Wardrobe
        // The wardrobe is sized Large but graded only Moderate in weight, the same pairing the
        // bathroom mirror has. Wood and fabric are both Large.
        Item wardrobe = new Item(
            "Wardrobe",
            "Wardrobes")
        {
            ItemValue = Item.GameItemValues.Low,
            Weight = Item.GameItemWeights.Moderate,
        };

        wardrobe.Durability = 100;
        wardrobe.MaxDurability = 100;

        Item.FurnitureProperties wardrobeFurniture = new Item.FurnitureProperties(
            fSize: Item.FurnitureProperties.FurnitureSize.Large,
            wood: Item.FurnitureProperties.FurnitureMaterialContribution.Large,
            metal: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            glass: Item.FurnitureProperties.FurnitureMaterialContribution.None,
            plastic: Item.FurnitureProperties.FurnitureMaterialContribution.Tiny,
            fabric: Item.FurnitureProperties.FurnitureMaterialContribution.Large);
        wardrobeFurniture.KnockedOverAddsDifficulty = true;
        wardrobe.AddProperty(wardrobeFurniture);

        // Residential Sleep is Uncommon with exactly one wardrobe. GovernmentalHealth Sleep is
        // Uncommon with 4 to 8.
        wardrobe.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.Residential,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 1,
            maximumAmount: 1);

        wardrobe.AddNewDistributionRule(
            zoneType: Tortevik.LocationManager.Location.ZoningTypes.GovernmentalHealth,
            roomPurpose: Tortevik.LocationManager.Location.Room.Purposes.Sleep,
            itemRarity: Item.ItemDistributionRule.Rarity.Uncommon,
            minimumAmount: 4,
            maximumAmount: 8);

        // The wardrobe is the last of the 26 items added; the method returns right after this
        // call.
        items.Add(wardrobe);

        #endregion
    }
}
