/*
 * Defines two exercise items, a dumbbell and a skipping rope, that can also be wielded as melee
 * weapons. For each one it sets the base item fields and a Low noise-on-use level. It then
 * attaches a tool property block holding an exercise bonus and a weapon property block with
 * accuracy and damage at three ranges. Two distribution rules, one commercial and one residential,
 * are registered before the item is appended to the caller's collection.
 */
using static Tortevik.ItemManager;
using static Tortevik.MapManager;

using Survivor = Tortevik.SurvivorManager.Survivor;
using Location = Tortevik.LocationManager.Location;
using Room = Tortevik.LocationManager.Location.Room;
using CarrierDistributionRule = Tortevik.ItemManager.Item.ItemDistributionRule;

public class ZafehouseScript_Item_Tools_Dumbbell
{
    /// <summary>
    /// Appends exactly two items, the dumbbell first and then the skipping rope.
    /// </summary>
    public static void AddItemsToGame(ref ItemCollection items)
    {
        #region Dumbbell
        var item_dumbbell = new Item("Dumbbell", "Dumbbells");
        item_dumbbell.ItemValue = Item.GameItemValues.Low;
        // Heavy weight sets the dumbbell apart from the Light skipping rope defined below.
        item_dumbbell.Weight = Item.GameItemWeights.Heavy;
        item_dumbbell.Durability = 100;
        item_dumbbell.MaxDurability = 100;
        item_dumbbell.NoiseOnUse = Loudness.Low;

        var item_dumbbell_tool_properties = item_dumbbell.CreateProperty<Item.ToolProperties>();
        // The exercise bonus is a pair from 5 to 20, a wider spread than the rope's 10 to 12.
        item_dumbbell_tool_properties.ExerciseBonus = new VariableInteger(5, 20);

        var item_dumbbell_weapon_properties = item_dumbbell.CreateProperty<Item.WeaponProperties>();
        // Accuracy and damage are both 0 at Far, so the dumbbell has no effect at that range;
        // damage doubles from Near (20) to Close (40).
        item_dumbbell_weapon_properties.AccuracyFar = 0;
        item_dumbbell_weapon_properties.AccuracyNear = 5;
        item_dumbbell_weapon_properties.AccuracyClose = 15;
        item_dumbbell_weapon_properties.DamageFar = 0;
        item_dumbbell_weapon_properties.DamageNear = 20;
        item_dumbbell_weapon_properties.DamageClose = 40;
        // Easy wield rating with crushing damage; the rope below uses the same two settings.
        item_dumbbell_weapon_properties.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        item_dumbbell_weapon_properties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        #region Distribution rules
        // The Commercial rule is Rare with a pair of 1 and 1, a single fixed amount.
        item_dumbbell.AddNewDistributionRule(
            Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // This is the only pair in the file that starts at 0, which leaves room for a count of
        // zero in residential zones.
        item_dumbbell.AddNewDistributionRule(
            Location.ZoningTypes.Residential, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            0, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        #endregion
        items.Add(item_dumbbell);
        #endregion

        #region Skipping rope
        var item_skippingrope = new Item("Skipping rope", "Skipping ropes");
        item_skippingrope.ItemValue = Item.GameItemValues.Low;
        item_skippingrope.Weight = Item.GameItemWeights.Light;
        item_skippingrope.Durability = 100;
        item_skippingrope.MaxDurability = 100;
        item_skippingrope.NoiseOnUse = Loudness.Low;

        var item_skippingrope_tool_properties = item_skippingrope.CreateProperty<Item.ToolProperties>();
        // The 10 to 12 pair keeps the rope's exercise bonus within a narrow band.
        item_skippingrope_tool_properties.ExerciseBonus = new VariableInteger(10, 12);

        var item_skippingrope_weapon_properties = item_skippingrope.CreateProperty<Item.WeaponProperties>();
        item_skippingrope_weapon_properties.AccuracyFar = 0;
        item_skippingrope_weapon_properties.AccuracyNear = 5;
        item_skippingrope_weapon_properties.AccuracyClose = 15;
        item_skippingrope_weapon_properties.DamageFar = 0;
        // The rope's damage of 10 Near and 15 Close is well below the dumbbell's 20 and 40,
        // although the accuracy values are the same.
        item_skippingrope_weapon_properties.DamageNear = 10;
        item_skippingrope_weapon_properties.DamageClose = 15;
        item_skippingrope_weapon_properties.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        item_skippingrope_weapon_properties.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        #region Distribution rules
        item_skippingrope.AddNewDistributionRule(
            Location.ZoningTypes.Commercial, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Rare,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        // Both rope rules use a pair of 1 and 1; only the rarity differs, Uncommon here versus
        // Rare in the Commercial rule.
        item_skippingrope.AddNewDistributionRule(
            Location.ZoningTypes.Residential, Location.Room.Purposes.All, CarrierDistributionRule.Rarity.Uncommon,
            1, 1,
            CarrierDistributionRule.GameItemVisibilityWeight.Low,
            CarrierDistributionRule.GameItemVisibilityWeight.Never,
            CarrierDistributionRule.GameItemVisibilityWeight.High);
        #endregion

        items.Add(item_skippingrope);
        #endregion
    }
}
