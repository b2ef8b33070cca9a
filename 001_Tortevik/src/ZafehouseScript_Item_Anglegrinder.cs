using System.Windows.Forms;
using Tortevik;
using Tortevik.ClothingManager;
using Tortevik.GameState;
using Tortevik.GameState.DataTypes;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.PlayerCharacter;

public class ZafehouseScript_Item_Anglegrinder
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item item = new Item("Angle grinder", "Angle grinders");

        item.ItemValue = Item.GameItemValues.valuePrecious;
        item.Weight = Item.GameItemWeights.weightHeavy;
        item.Durability = 100;
        item.MaxDurability = 100;
        item.NoiseOnUse = Loudness.loudnessVeryLoud;

        // Tool properties
        Item.ToolProperties toolProperties = item.CreateProperty<Item.ToolProperties>();
        toolProperties.BuildingBonus = new VariableInteger(20, 40);
        toolProperties.BarricadingBonus = new VariableInteger(20, 30);

        // Weapon properties
        Item.WeaponProperties weaponProperties = item.CreateProperty<Item.WeaponProperties>();

        weaponProperties.AccuracyFar = 0;
        weaponProperties.AccuracyNear = 25;
        weaponProperties.AccuracyClose = 75;

        weaponProperties.DamageFar = 0;
        weaponProperties.DamageNear = 10;
        weaponProperties.DamageClose = 5;

        weaponProperties.WieldRating = Item.WeaponProperties.WieldRatings.wieldTwoHanded;
        weaponProperties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Blunt;

        // Distribution
        item.AddNewDistributionRule(Location.ZoningTypes.ltResidentialHouse, Location.Room.Purposes.rtStorage, Item.ItemDistributionRule.Rarity.CommonForRoom, 0, 1);
        item.AddNewDistributionRule(Location.ZoningTypes.ltIndustrial, Location.Room.Purposes.rtStorage, Item.ItemDistributionRule.Rarity.RareForRoom, 1, 1);
        item.AddNewDistributionRule(Location.ZoningTypes.ltIndustrial, Location.Room.Purposes.rtConstruction, Item.ItemDistributionRule.Rarity.UncommonForRoom, 1, 1);

        items.Add(item);
    }
}
