/*
 * Adds three special items, a mace, a long sword and a hauberk, to the collection passed in. Each
 * item is built the same way: it is created with singular and plural names, given its value,
 * weight and durability, given a property object from CreateProperty that is filled with its
 * stats, and then added. The two weapons get WeaponProperties, while the worn hauberk gets
 * ToolProperties.
 */
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.MapManager;
using Item = Tortevik.ItemManager.Item;

public class ZafehouseScript_Item_Hastings {
  public static void AddItemsToGame(ref ItemManager.ItemCollection items) {
    var mace = new Item("Mace", "Maces");
    mace.IsSpecial = true;
    mace.ItemValue = Item.GameItemValues.Average;
    mace.Weight = Item.GameItemWeights.Light;
    mace.Durability = 100; mace.MaxDurability = 100;
    mace.NoiseOnUse = Loudness.VeryLow;
    // The stats are set on the object that CreateProperty returns. Zero far accuracy and far
    // damage mean the mace has nothing at far range.
    var meprops = mace.CreateProperty<Item.WeaponProperties>();
    meprops.AccuracyFar = 0; meprops.AccuracyNear = 70; meprops.AccuracyClose = 70;
    meprops.DamageFar = 0; meprops.DamageNear = 60; meprops.DamageClose = 80;
    meprops.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
    meprops.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;
    items.Add(mace);

    var lswd = new Item("Long sword", "Long swords");
    lswd.IsSpecial = true;
    lswd.ItemValue = Item.GameItemValues.Average;
    lswd.Weight = Item.GameItemWeights.Moderate;
    lswd.Durability = 100; lswd.MaxDurability = 100;
    lswd.NoiseOnUse = Loudness.VeryLow;
    var lsprops = lswd.CreateProperty<Item.WeaponProperties>();
    // Compared with the mace, the long sword has lower near accuracy (50 against 70) but higher
    // close damage (90 against 80), and it is heavier.
    lsprops.AccuracyFar = 0; lsprops.AccuracyNear = 50; lsprops.AccuracyClose = 60;
    lsprops.DamageFar = 0; lsprops.DamageNear = 50; lsprops.DamageClose = 90;
    lsprops.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
    lsprops.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Slashing;
    items.Add(lswd);

    var hauberk = new Item("Hauberk", "Hauberks");
    hauberk.IsSpecial = true;
    hauberk.ItemValue = Item.GameItemValues.Average;
    hauberk.Weight = Item.GameItemWeights.Light;
    hauberk.Durability = 100; hauberk.MaxDurability = 100;
    // Unlike the weapons, the hauberk sets no NoiseOnUse and is worn on the chest instead of being
    // wielded.
    hauberk.WornOnBody = Item.BodyLocations.Chest;
    hauberk.SpecialUse = "Provides protection from projectile and melee attacks.";
    var hauberkprops = hauberk.CreateProperty<Item.ToolProperties>();
    // Each bonus is a VariableInteger of two numbers, with the melee pair (20, 30) set above the
    // ranged pair (10, 20).
    hauberkprops.RangedProtectionBonus = new VariableInteger(10, 20);
    hauberkprops.MeleeProtectionBonus = new VariableInteger(20, 30);
    hauberkprops.ConditionBonus = new VariableInteger(40, 80);
    items.Add(hauberk);
  }
}
