/*
 * Builds the definitions for four kinds of ammunition (9mm, .223R, 12ga and quarrels) and appends
 * each one to the collection the caller passes in. Every block follows the same order. It
 * constructs an Item, sets its value, weight, durability and stacking fields, then attaches an
 * ammunition property block with CreateProperty and fills it in. Next it registers the
 * distribution rules for zones and room purposes. Only after all that is the item handed to
 * items.Add.
 */
using static Tortevik.ItemManager;

using Survivor = Tortevik.SurvivorManager.Survivor;
using Location = Tortevik.LocationManager.Location;
using CarrierDistributionRule = Tortevik.ItemManager.Item.ItemDistributionRule;

public class ZafehouseScript_Item_Ammunition
{
    /// <summary>
    /// The collection is passed by ref and is only ever appended to. The four blocks run in a fixed
    /// order, so the items land in the collection in the order 9mm, .223R, 12ga, quarrel.
    /// </summary>
    public static void AddItemsToGame(ref ItemCollection items)
    {
        #region 9mm round
        // The constructor takes the singular name first and the plural second; every item in this
        // file follows that pattern.
        var item_9mm = new Item("9mm round", "9mm rounds");
        item_9mm.ItemValue = Item.GameItemValues.Low;
        item_9mm.Weight = Item.GameItemWeights.VeryLight;
        // Durability is set equal to MaxDurability (both 100), so each round starts at full
        // condition.
        item_9mm.Durability = 100;
        item_9mm.MaxDurability = 100;
        // Stacks is enabled with a base Quantity of 1, so the definition itself describes a single
        // round.
        item_9mm.Stacks = true;
        item_9mm.Quantity = 1;
        item_9mm.SpecialUse = "Used in handguns";
        // CreateProperty attaches an ammunition property block to the item and returns it, and the
        // next three lines configure that returned object. With zero accuracy and damage bonuses
        // the round adds nothing beyond the weapon firing it, and WeaponType ties it to the pistol
        // ammunition type.
        var item_9mm_ammo_properties = item_9mm.CreateProperty<Item.AmmunitionProperties>();
        item_9mm_ammo_properties.AccuracyBonus = 0;
        item_9mm_ammo_properties.DamageBonus = 0;
        item_9mm_ammo_properties.WeaponType = Item.WeaponProperties.AmmunitionTypes.Pistol;
        #region Distribution rules
        // Argument order for the long overload: zoning type, room purpose, rarity, a numeric pair
        // (lower value first in every call here), then three visibility weights. Purposes.All
        // makes the rule cover the whole zone rather than one kind of room.
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            6, 12,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // Residential storage rooms get a separate rule from the zone-wide one above, with Rare
        // rarity, a tighter 8 to 10 pair and a different visibility pattern: High in the middle
        // slot and Never in the last.
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Storage, CarrierDistributionRule.Rarity.Rare,
            8, 10,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.High,
            CarrierDistributionRule.GameItemVisibilityWeight.Never);
        // Industrial zones are Rare for 9mm but carry a larger pair, 20 to 40, than the
        // residential rules.
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            20, 40,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            12, 24,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // GovernmentalLaw is the only Common rule for 9mm, and its pair (24 to 200) is the widest
        // in this block.
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Common,
            24, 200,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // The two-argument overload passes only a zoning type and a room purpose; rarity, numbers
        // and visibility are whatever that overload supplies.
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage);
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_9mm.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene);
        #endregion
        items.Add(item_9mm);
        #endregion

        #region .223R round
        // The .223R block repeats the 9mm structure but uses the VeryGood value, the highest
        // ItemValue of the four items here.
        var item_223r = new Item(".223R round", ".223R rounds");
        item_223r.ItemValue = Item.GameItemValues.VeryGood;
        item_223r.Weight = Item.GameItemWeights.VeryLight;
        item_223r.Durability = 100;
        item_223r.MaxDurability = 100;
        item_223r.Stacks = true;
        item_223r.Quantity = 1;
        item_223r.SpecialUse = "Used in rifles";
        var item_223r_ammo_properties = item_223r.CreateProperty<Item.AmmunitionProperties>();
        item_223r_ammo_properties.AccuracyBonus = 0;
        item_223r_ammo_properties.DamageBonus = 0;
        // Rifle type, so this round pairs with rifles rather than handguns.
        item_223r_ammo_properties.WeaponType = Item.WeaponProperties.AmmunitionTypes.Rifle;
        #region Distribution rules
        // There is no zone-wide residential rule for .223R; residential zones appear only through
        // the two-argument hygiene rule at the end of this region.
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            15, 60,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // In the Commercial rule the last two visibility weights are Low and Never, unlike the
        // Never/High pattern used in the industrial rule above.
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            10, 20,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never);
        // GovernmentalLaw gives the largest pair in the file, 100 to 300, with Common rarity; its
        // last visibility weight is Low rather than High.
        item_223r.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Common,
            100, 300,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.Low);
        item_223r.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage);
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene);
        // Unlike 9mm, the .223R round also registers a residential hygiene rule through the short
        // overload.
        item_223r.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Hygiene);
        #endregion
        items.Add(item_223r);
        #endregion

        #region 12ga shell
        // The 12ga shell shares the VeryLow value with the quarrel, the lowest of the four items.
        var item_12ga = new Item("12ga shell", "12ga shells");
        item_12ga.ItemValue = Item.GameItemValues.VeryLow;
        item_12ga.Weight = Item.GameItemWeights.VeryLight;
        item_12ga.Durability = 100;
        item_12ga.MaxDurability = 100;
        item_12ga.Stacks = true;
        item_12ga.Quantity = 1;
        // For this item the property block is created before SpecialUse is set, the reverse of the
        // first two blocks; each assignment targets a different object.
        var item_12ga_ammo_properties = item_12ga.CreateProperty<Item.AmmunitionProperties>();
        item_12ga.SpecialUse = "Used in shotguns";
        item_12ga_ammo_properties.AccuracyBonus = 0;
        item_12ga_ammo_properties.DamageBonus = 0;
        item_12ga_ammo_properties.WeaponType = Item.WeaponProperties.AmmunitionTypes.Shotgun;
        #region Distribution rules
        // Industrial shells are Uncommon with a 6 to 24 pair, a wider spread than the Commercial
        // 10 to 20 rule that follows.
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            6, 24,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            10, 20,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // GovernmentalLaw is again the Common, large-quantity source, here with a 40 to 160 pair.
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Common,
            40, 160,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene);
        item_12ga.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Hygiene);
        #endregion
        items.Add(item_12ga);
        #endregion

        #region Quarrel
        // The quarrel has no zone-wide GovernmentalLaw rule; that zone appears only through the
        // short storage rule below.
        var item_quarrel = new Item("Quarrel", "Quarrels");
        item_quarrel.ItemValue = Item.GameItemValues.VeryLow;
        item_quarrel.Weight = Item.GameItemWeights.VeryLight;
        item_quarrel.Durability = 100;
        item_quarrel.MaxDurability = 100;
        item_quarrel.Stacks = true;
        item_quarrel.Quantity = 1;
        var item_quarrel_ammo_properties = item_quarrel.CreateProperty<Item.AmmunitionProperties>();
        item_quarrel.SpecialUse = "Used in crossbows";
        item_quarrel_ammo_properties.AccuracyBonus = 0;
        item_quarrel_ammo_properties.DamageBonus = 0;
        // Crossbow type links these to crossbow weapons.
        item_quarrel_ammo_properties.WeaponType = Item.WeaponProperties.AmmunitionTypes.Crossbow;
        #region Distribution rules
        // This is the only rule in the file whose first visibility weight is Never; the other two
        // are Low and High.
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            6, 12,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // Residential zones are Uncommon for quarrels with the smallest pair in the file, 4 to 8.
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            4, 8,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            6, 12,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.GovernmentalLaw, Location.Room.Purposes.Storage);
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Hygiene);
        item_quarrel.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene);
        #endregion
        // Appended last, so the quarrel is the final ammunition entry this method adds.
        items.Add(item_quarrel);
        #endregion

    }
}
