/*
 * Registers a single high-powered rifle flagged with IsSpecial. It has no distribution rules here,
 * so this script does not place it in any location. Its weapon properties are 100 for accuracy and
 * damage at every range, with up to three targets. A tool property adds a spotting bonus.
 */
using System.Windows.Forms;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.MapManager;

public class ZafehouseScript_Item_StrangersRifle
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("High-powered rifle", "High-powered rifles");
        item.IsSpecial = true;

        item.ItemValue = Item.GameItemValues.Fantastic;
        item.Weight = Item.GameItemWeights.Heavy;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.NoiseOnUse = Loudness.High;

        // Weapon properties
        Item.WeaponProperties weaponProperties = item.CreateProperty<Item.WeaponProperties>();

        weaponProperties.AccuracyFar = 100;
        weaponProperties.AccuracyNear = 100;
        weaponProperties.AccuracyClose = 100;

        weaponProperties.DamageFar = 100;
        weaponProperties.DamageNear = 100;
        weaponProperties.DamageClose = 100;

        weaponProperties.MaxTargets = 3;

        // Rounds is set to 30, matching the 30 given for MaxRounds, so the rifle starts with that
        // many rounds.
        weaponProperties.MaxRounds = new VariableInteger(30, 30);
        weaponProperties.Rounds = 30;
        weaponProperties.AmmunitionType = Item.WeaponProperties.AmmunitionTypes.Rifle;
        weaponProperties.FiringMode = Item.WeaponProperties.FiringModes.SingleShot;
        weaponProperties.Reliability = Item.WeaponProperties.ReliabilityRatings.Great;
        weaponProperties.ReloadSpeed = Item.WeaponProperties.ReloadSpeeds.Fast;
        weaponProperties.WieldRating = Item.WeaponProperties.WieldRatings.Easy;

        // Tool Properties
        Item.ToolProperties toolProperties = item.CreateProperty<Item.ToolProperties>();
        // SpotBonus is the only tool field set; the item carries both weapon and tool properties.
        toolProperties.SpotBonus = 40;

        items.Add(item);
    }
}
