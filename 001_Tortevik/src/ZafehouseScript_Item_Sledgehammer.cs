using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.SurvivorManager;

public class ZafehouseScript_Item_Sledgehammer
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item sledgehammer = new Item(
            "Sledgehammer", "Sledgehammers");
        sledgehammer.ItemValue = Item.GameItemValues.Rare;
        sledgehammer.Weight = Item.GameItemWeights.Heavy;
        sledgehammer.Durability = 500;
        sledgehammer.MaxDurability = 500;
        sledgehammer.NoiseOnUse = Loudness.Screaming;
        Item.ToolProperties toolprops = sledgehammer.CreateProperty<Item.ToolProperties>();
        toolprops.DemolitionBonus = new VariableInteger(40, 50);
        Item.WeaponProperties weaponprops = sledgehammer.CreateProperty<Item.WeaponProperties>();
        weaponprops.AccuracyFar = 0;
        weaponprops.AccuracyNear = 15;
        weaponprops.AccuracyClose = 50;
        weaponprops.DamageFar = 0;
        weaponprops.DamageNear = 75;
        weaponprops.DamageClose = 100;
        weaponprops.WieldRating = Item.WeaponProperties.WieldRatings.Bladed;
        weaponprops.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Bashing;
        sledgehammer.InternalTextureName = "item_sledgehammer.jpg";

        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Residential,
            Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Unusual, 0, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Storage, Item.ItemDistributionRule.Rarity.Scarce, 1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);
        sledgehammer.AddNewDistributionRule(Location.ZoningTypes.Industrial,
            Location.Room.Purposes.Manufacturing, Item.ItemDistributionRule.Rarity.Rare, 1, 1,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Medium,
            Item.ItemDistributionRule.GameItemVisibilityWeight.Low,
            Item.ItemDistributionRule.GameItemVisibilityWeight.High);


        items.Add(sledgehammer);
    }
}
