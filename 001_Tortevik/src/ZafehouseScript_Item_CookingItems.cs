/*
 * Builds five kitchen items (a frying pan, a butter knife, a wooden spoon, a saucepan and a
 * carving knife) and appends each to the item collection the caller passes in. Every item goes
 * through the same steps. It is constructed with singular and plural names, given noise, value,
 * weight and durability, and given tool properties with a CookingBonus range. It then gets weapon
 * properties with accuracy and damage for three distances, four distribution rules, and finally an
 * Add into the collection. No state is kept in this class; the passed collection is the only thing
 * changed.
 */
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using ToolProperties = Tortevik.ItemManager.Item.ToolProperties;
using WeaponProperties = Tortevik.ItemManager.Item.WeaponProperties;

/// <summary>
/// Holds only a static entry point, with no fields and no instances.
/// </summary>
public class ZafehouseScript_Item_CookingItems
{
    /// <summary>
    /// The collection is taken by ref but is only added to and never reassigned. Items are added in
    /// the order they are built here, frying pan first and carving knife last.
    /// </summary>
    public static void AddItemsToGame(ref ItemCollection items)
    {
		#region FryingPan
        // The two strings are the singular and plural forms of the item's name.
        Item fryingPan = new Item("Frying pan", "Frying pans");
		fryingPan.NoiseOnUse = Loudness.Low;
		fryingPan.ItemValue = Item.GameItemValues.Average;
		fryingPan.Weight = Item.GameItemWeights.Light;
		// Every item in this file sets Durability and MaxDurability to the same value, 100.
		fryingPan.Durability = 100;
		fryingPan.MaxDurability = 100;

        // Both CreateProperty calls are made on the same item, so the pan is set up as a tool and
        // as a weapon. Each call returns the property object that the following lines fill in.
        ToolProperties toolPropertiesFryingPan = fryingPan.CreateProperty<ToolProperties>();
        // CookingBonus is a range. At 30 to 40 the pan has the highest range in this file, against
        // 5 to 10 for the butter knife.
        toolPropertiesFryingPan.CookingBonus = new VariableInteger(30, 40);
		
        // Weapon values
        WeaponProperties weaponPropertiesFryingPan = fryingPan.CreateProperty<WeaponProperties>();
        // Accuracy and damage are each given for Far, Near and Close. Far accuracy and Far damage
        // are 0 for all five items here.
        weaponPropertiesFryingPan.AccuracyFar = 0;
        weaponPropertiesFryingPan.AccuracyNear = 25;
        weaponPropertiesFryingPan.AccuracyClose = 50;
        weaponPropertiesFryingPan.DamageFar = 0;
        weaponPropertiesFryingPan.DamageNear = 10;
        weaponPropertiesFryingPan.DamageClose = 10;
		// Easy is used for every item in this file except the saucepan, which is Hard.
		weaponPropertiesFryingPan.WieldRating = WeaponProperties.WieldRatings.Easy;
        weaponPropertiesFryingPan.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Crushing;
		
        // Arguments are zoning type, room purpose, rarity, a pair of integers and then three
        // visibility weights. In every call in this file the first integer of the pair never
        // exceeds the second.
        fryingPan.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		// This Industrial Hygiene rule is the only Rare one per item. It has the largest pair, 10
		// and 20, and it moves High from the first weight to the second.
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		// This differs from the Residential Eat rule only in zoning and in a High second weight,
		// so the pair stays at 1 and 1.
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		
		// Added only after all properties and rules are set, so the collection receives the
		// finished item.
		items.Add(fryingPan);
		#endregion
		#region ButterKnife
        Item butterKnife = new Item("Butter knife", "Butter knives");
		butterKnife.NoiseOnUse = Loudness.Low;
		butterKnife.ItemValue = Item.GameItemValues.Average;
		butterKnife.Weight = Item.GameItemWeights.VeryLight;
		butterKnife.Durability = 100;
		butterKnife.MaxDurability = 100;

        ToolProperties toolPropertiesButterKnife = butterKnife.CreateProperty<ToolProperties>();
        // A CookingBonus of 5 to 10 is the lowest range of the five items.
        toolPropertiesButterKnife.CookingBonus = new VariableInteger(5, 10);
		
        // Weapon values
        WeaponProperties weaponPropertiesButterKnife = butterKnife.CreateProperty<WeaponProperties>();
        weaponPropertiesButterKnife.AccuracyFar = 0;
        weaponPropertiesButterKnife.AccuracyNear = 25;
        // Close accuracy of 75 is higher than the pan's 50, while damage drops to 5 at Near and
        // Close.
        weaponPropertiesButterKnife.AccuracyClose = 75;
        weaponPropertiesButterKnife.DamageFar = 0;
        weaponPropertiesButterKnife.DamageNear = 5;
        weaponPropertiesButterKnife.DamageClose = 5;
        // Piercing is used for the butter knife only; the other four kitchen items are Crushing or
        // Slashing.
        weaponPropertiesButterKnife.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Piercing;
		weaponPropertiesButterKnife.WieldRating = WeaponProperties.WieldRatings.Easy;
		
        butterKnife.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		// For the butter knife the Commercial Eat pair is 5 and 10, compared with 1 and 1 for the
		// pan.
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 5, 10, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		
		items.Add(butterKnife);
		#endregion
		#region WoodenSpoon
        Item woodenSpoon = new Item("Wooden spoon", "Wooden spoons");
		woodenSpoon.NoiseOnUse = Loudness.Low;
		woodenSpoon.ItemValue = Item.GameItemValues.Average;
		woodenSpoon.Weight = Item.GameItemWeights.VeryLight;
		woodenSpoon.Durability = 100;
		woodenSpoon.MaxDurability = 100;

        ToolProperties toolPropertiesWoodenSpoon = woodenSpoon.CreateProperty<ToolProperties>();
        // A CookingBonus of 10 to 15 sits between the butter knife and the carving knife.
        toolPropertiesWoodenSpoon.CookingBonus = new VariableInteger(10, 15);
		
        // Weapon values
        WeaponProperties weaponPropertiesWoodenSpoon = woodenSpoon.CreateProperty<WeaponProperties>();
        weaponPropertiesWoodenSpoon.AccuracyFar = 0;
        weaponPropertiesWoodenSpoon.AccuracyNear = 25;
        weaponPropertiesWoodenSpoon.AccuracyClose = 75;
        weaponPropertiesWoodenSpoon.DamageFar = 0;
        // Damage of 2 at Near and Close is the lowest in this file.
        weaponPropertiesWoodenSpoon.DamageNear = 2;
        weaponPropertiesWoodenSpoon.DamageClose = 2;
        weaponPropertiesWoodenSpoon.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Crushing;
		weaponPropertiesWoodenSpoon.WieldRating = WeaponProperties.WieldRatings.Easy;
		
        woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		// The Commercial Eat pair here is 1 and 3.
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 3, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		
		items.Add(woodenSpoon);
		#endregion
		#region Saucepan
        Item saucepan = new Item("Saucepan", "Saucepans");
		saucepan.ItemValue = Item.GameItemValues.Average;
		// Moderate is the heaviest weight among these five items.
		saucepan.Weight = Item.GameItemWeights.Moderate;
		saucepan.Durability = 100;
		saucepan.MaxDurability = 100;
		saucepan.NoiseOnUse = Loudness.Low;
		
        ToolProperties toolPropertiesSaucepan = saucepan.CreateProperty<ToolProperties>();
        // A CookingBonus of 20 to 30 is second only to the frying pan.
        toolPropertiesSaucepan.CookingBonus = new VariableInteger(20, 30);
		
        // Weapon values
        WeaponProperties weaponPropertiesSaucepan = saucepan.CreateProperty<WeaponProperties>();
        weaponPropertiesSaucepan.AccuracyFar = 0;
        weaponPropertiesSaucepan.AccuracyNear = 25;
        weaponPropertiesSaucepan.AccuracyClose = 50;
        weaponPropertiesSaucepan.DamageFar = 0;
        weaponPropertiesSaucepan.DamageNear = 10;
        weaponPropertiesSaucepan.DamageClose = 10;
        weaponPropertiesSaucepan.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Crushing;
		// Hard is the only WieldRating in this file that is not Easy.
		weaponPropertiesSaucepan.WieldRating = WeaponProperties.WieldRatings.Hard;
		
        saucepan.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		
		items.Add(saucepan);
		#endregion
		#region CarvingKnife
        // The carving knife follows the same steps, except that NoiseOnUse is set after the tool
        // property rather than with the other basic fields.
        Item carvingKnife = new Item("Carving knife", "Carving knives");
		carvingKnife.ItemValue = Item.GameItemValues.Average;
		carvingKnife.Weight = Item.GameItemWeights.VeryLight;
		carvingKnife.Durability = 100;
		carvingKnife.MaxDurability = 100;
		
        ToolProperties toolPropertiesCarvingKnife = carvingKnife.CreateProperty<ToolProperties>();
        toolPropertiesCarvingKnife.CookingBonus = new VariableInteger(10, 20);
		carvingKnife.NoiseOnUse = Loudness.Low;
		
        // Weapon values
        WeaponProperties weaponPropertiesCarvingKnife = carvingKnife.CreateProperty<WeaponProperties>();
        weaponPropertiesCarvingKnife.AccuracyFar = 0;
        // Near accuracy of 50 is the only value above 25 at that distance in this file.
        weaponPropertiesCarvingKnife.AccuracyNear = 50;
        weaponPropertiesCarvingKnife.AccuracyClose = 75;
        weaponPropertiesCarvingKnife.DamageFar = 0;
        weaponPropertiesCarvingKnife.DamageNear = 10;
        // Close damage here is a VariableInteger range of 5 to 15, while every other damage value
        // in the file is a plain number.
        weaponPropertiesCarvingKnife.DamageClose = new VariableInteger(5, 15);
        // Slashing appears only on the carving knife.
        weaponPropertiesCarvingKnife.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Slashing;
		weaponPropertiesCarvingKnife.WieldRating = WeaponProperties.WieldRatings.Easy;
		
        // Unlike the other four items, the carving knife's Residential Eat rule has a High second
        // weight.
        carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Residential, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Sleep, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Industrial, Location.Room.Purposes.Hygiene, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.Low, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
        // The Commercial Eat pair is 1 and 2, the same as for the saucepan.
        carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Commercial, Location.Room.Purposes.Eat, Item.ItemDistributionRule.Rarity.Uncommon, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.High, Item.ItemDistributionRule.GameItemVisibilityWeight.Low);
		
		items.Add(carvingKnife);
		#endregion
    }
}
