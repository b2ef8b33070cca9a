using System.Windows.Forms;
using Tortevik;
using Tortevik.ClothingManager;
using Tortevik.GameState;
using Tortevik.GameState.DataTypes;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.PlayerCharacter;

public class ZafehouseScript_Item_StrangersRifle
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("High-powered rifle", "High-powered rifles");
        item.IsSpecial = true;

        item.ItemValue = Item.GameItemValues.valuePriceless;
        item.Weight = Item.GameItemWeights.weightHeavy;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.NoiseOnUse = Loudness.loudnessLoud;

        // Weapon properties
        Item.WeaponProperties weaponProperties = item.CreateProperty<Item.WeaponProperties>();

        weaponProperties.AccuracyFar = 100;
        weaponProperties.AccuracyNear = 100;
        weaponProperties.AccuracyClose = 100;

        weaponProperties.DamageFar = 100;
        weaponProperties.DamageNear = 100;
        weaponProperties.DamageClose = 100;

        weaponProperties.MaxTargets = 3;

        weaponProperties.MaxRounds = new VariableInteger(30, 30);
        weaponProperties.Rounds = 30;
        weaponProperties.AmmunitionType = Item.WeaponProperties.AmmunitionTypes.Military;
        weaponProperties.FiringMode = Item.WeaponProperties.FiringModes.energyCannon;
        weaponProperties.Reliability = Item.WeaponProperties.ReliabilityRatings.Superb;
        weaponProperties.ReloadSpeed = Item.WeaponProperties.ReloadSpeeds.Immediate;
        weaponProperties.WieldRating = Item.WeaponProperties.WieldRatings.wieldSingleHanded;

        // Tool Properties
        Item.ToolProperties toolProperties = item.CreateProperty<Item.ToolProperties>();
        toolProperties.SpotBonus = 40;

        items.Add(item);
    }
}
