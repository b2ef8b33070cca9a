using Tortevik.ItemManager;
using Tortevik.SurvivorManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.InventoryManager;
using Tortevik.RecipeManager;
using Tortevik.TaskManager;

using Event = Tortevik.DiaryManager.Event;
using FoodTooltip = Tortevik.ItemManager.Item.FoodProperties.FoodTooltip;
using Survivor = Tortevik.SurvivorManager.Survivor;
using Weather = Tortevik.MapManager.Weather;
using Location = Tortevik.LocationManager.Location;
using Room = Tortevik.LocationManager.Location.Room;
using CarrierDistributionRule = Tortevik.ItemManager.Item.ItemDistributionRule;
using Vector2 = Microsoft.Xna.Framework.Vector2;

public class ZafehouseScript_Item_Tools_Dumbbell
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        #region Dumbbell
        var item_dumbbell = new Item("Dumbbell", "Dumbbells");
        item_dumbbell.ItemValue = Item.GameItemValues.Cheap;
        item_dumbbell.Weight = Item.GameItemWeights.Heavy;
        item_dumbbell.Durability = 100;
        item_dumbbell.MaxDurability = 100;
        item_dumbbell.NoiseOnUse = Loudness.Quiet;

        var item_dumbbell_tool_properties = item_dumbbell.CreateProperty<Item.ToolProperties>();
        item_dumbbell_tool_properties.ExerciseBonus = new VariableInteger(5, 20);

        var item_dumbbell_weapon_properties = item_dumbbell.CreateProperty<Item.WeaponProperties>();
        item_dumbbell_weapon_properties.AccuracyFar = 0;
        item_dumbbell_weapon_properties.AccuracyNear = 5;
        item_dumbbell_weapon_properties.AccuracyClose = 15;
        item_dumbbell_weapon_properties.DamageFar = 0;
        item_dumbbell_weapon_properties.DamageNear = 20;
        item_dumbbell_weapon_properties.DamageClose = 40;
        item_dumbbell_weapon_properties.WieldRating = Item.WeaponProperties.WieldRatings.OneHanded;
        item_dumbbell_weapon_properties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        #region Distribution rules
        item_dumbbell.AddNewDistributionRule(
            Location.ZoningTypes.Recreational, Location.Room.Purposes.General, CarrierDistributionRule.Rarity.Rare,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Hidden,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.VisibleActively);
        item_dumbbell.AddNewDistributionRule(
            Location.ZoningTypes.Residential, Location.Room.Purposes.General, CarrierDistributionRule.Rarity.Infrequent,
            0, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Hidden,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.VisibleActively);
        #endregion
        items.Add(item_dumbbell);
        #endregion

        #region Skipping rope
        var item_skippingrope = new Item("Skipping rope", "Skipping ropes");
        item_skippingrope.ItemValue = Item.GameItemValues.Cheap;
        item_skippingrope.Weight = Item.GameItemWeights.Light;
        item_skippingrope.Durability = 100;
        item_skippingrope.MaxDurability = 100;
        item_skippingrope.NoiseOnUse = Loudness.Quiet;

        var item_skippingrope_tool_properties = item_skippingrope.CreateProperty<Item.ToolProperties>();
        item_skippingrope_tool_properties.ExerciseBonus = new VariableInteger(10, 12);

        var item_skippingrope_weapon_properties = item_skippingrope.CreateProperty<Item.WeaponProperties>();
        item_skippingrope_weapon_properties.AccuracyFar = 0;
        item_skippingrope_weapon_properties.AccuracyNear = 5;
        item_skippingrope_weapon_properties.AccuracyClose = 15;
        item_skippingrope_weapon_properties.DamageFar = 0;
        item_skippingrope_weapon_properties.DamageNear = 10;
        item_skippingrope_weapon_properties.DamageClose = 15;
        item_skippingrope_weapon_properties.WieldRating = Item.WeaponProperties.WieldRatings.OneHanded;
        item_skippingrope_weapon_properties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        #region Distribution rules
        item_skippingrope.AddNewDistributionRule(
            Location.ZoningTypes.Recreational, Location.Room.Purposes.General, CarrierDistributionRule.Rarity.Rare,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Hidden,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.VisibleActively);
        item_skippingrope.AddNewDistributionRule(
            Location.ZoningTypes.Residential, Location.Room.Purposes.General, CarrierDistributionRule.Rarity.Infrequent,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Hidden,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.VisibleActively);
        #endregion

        items.Add(item_skippingrope);
        #endregion
    }
}
