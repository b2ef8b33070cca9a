using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using ToolProperties = Tortevik.ItemManager.Item.ToolProperties;
using WeaponProperties = Tortevik.ItemManager.Item.WeaponProperties;

public class ZafehouseScript_Item_CookingItems
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
		#region FryingPan
        Item fryingPan = new Item("Frying pan", "Frying pans");
		fryingPan.NoiseOnUse = Loudness.Quiet;
		fryingPan.ItemValue = Item.GameItemValues.Medium;
		fryingPan.Weight = Item.GameItemWeights.Light;
		fryingPan.Durability = 100;
		fryingPan.MaxDurability = 100;

        ToolProperties toolPropertiesFryingPan = fryingPan.CreateProperty<ToolProperties>();
        toolPropertiesFryingPan.CookingBonus = new VariableInteger(30, 40);
		
        // Weapon values
        WeaponProperties weaponPropertiesFryingPan = fryingPan.CreateProperty<WeaponProperties>();
        weaponPropertiesFryingPan.AccuracyFar = 0;
        weaponPropertiesFryingPan.AccuracyNear = 25;
        weaponPropertiesFryingPan.AccuracyClose = 50;
        weaponPropertiesFryingPan.DamageFar = 0;
        weaponPropertiesFryingPan.DamageNear = 10;
        weaponPropertiesFryingPan.DamageClose = 10;
		weaponPropertiesFryingPan.WieldRating = WeaponProperties.WieldRatings.OneHand;
        weaponPropertiesFryingPan.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Bludgeon;
		
        fryingPan.AddNewDistributionRule(Location.ZoningTypes.ResOrLight, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.HotelInn, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		fryingPan.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		
		items.Add(fryingPan);
		#endregion
		#region ButterKnife
        Item butterKnife = new Item("Butter knife", "Butter knives");
		butterKnife.NoiseOnUse = Loudness.Quiet;
		butterKnife.ItemValue = Item.GameItemValues.Medium;
		butterKnife.Weight = Item.GameItemWeights.VeryLight;
		butterKnife.Durability = 100;
		butterKnife.MaxDurability = 100;

        ToolProperties toolPropertiesButterKnife = butterKnife.CreateProperty<ToolProperties>();
        toolPropertiesButterKnife.CookingBonus = new VariableInteger(5, 10);
		
        // Weapon values
        WeaponProperties weaponPropertiesButterKnife = butterKnife.CreateProperty<WeaponProperties>();
        weaponPropertiesButterKnife.AccuracyFar = 0;
        weaponPropertiesButterKnife.AccuracyNear = 25;
        weaponPropertiesButterKnife.AccuracyClose = 75;
        weaponPropertiesButterKnife.DamageFar = 0;
        weaponPropertiesButterKnife.DamageNear = 5;
        weaponPropertiesButterKnife.DamageClose = 5;
        weaponPropertiesButterKnife.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Pierce;
		weaponPropertiesButterKnife.WieldRating = WeaponProperties.WieldRatings.OneHand;
		
        butterKnife.AddNewDistributionRule(Location.ZoningTypes.ResOrLight, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.HotelInn, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		butterKnife.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonLow, 5, 10, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		
		items.Add(butterKnife);
		#endregion
		#region WoodenSpoon
        Item woodenSpoon = new Item("Wooden spoon", "Wooden spoons");
		woodenSpoon.NoiseOnUse = Loudness.Quiet;
		woodenSpoon.ItemValue = Item.GameItemValues.Medium;
		woodenSpoon.Weight = Item.GameItemWeights.VeryLight;
		woodenSpoon.Durability = 100;
		woodenSpoon.MaxDurability = 100;

        ToolProperties toolPropertiesWoodenSpoon = woodenSpoon.CreateProperty<ToolProperties>();
        toolPropertiesWoodenSpoon.CookingBonus = new VariableInteger(10, 15);
		
        // Weapon values
        WeaponProperties weaponPropertiesWoodenSpoon = woodenSpoon.CreateProperty<WeaponProperties>();
        weaponPropertiesWoodenSpoon.AccuracyFar = 0;
        weaponPropertiesWoodenSpoon.AccuracyNear = 25;
        weaponPropertiesWoodenSpoon.AccuracyClose = 75;
        weaponPropertiesWoodenSpoon.DamageFar = 0;
        weaponPropertiesWoodenSpoon.DamageNear = 2;
        weaponPropertiesWoodenSpoon.DamageClose = 2;
        weaponPropertiesWoodenSpoon.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Bludgeon;
		weaponPropertiesWoodenSpoon.WieldRating = WeaponProperties.WieldRatings.OneHand;
		
        woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.ResOrLight, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.HotelInn, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		woodenSpoon.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 3, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		
		items.Add(woodenSpoon);
		#endregion
		#region Saucepan
        Item saucepan = new Item("Saucepan", "Saucepans");
		saucepan.ItemValue = Item.GameItemValues.Medium;
		saucepan.Weight = Item.GameItemWeights.Medium;
		saucepan.Durability = 100;
		saucepan.MaxDurability = 100;
		saucepan.NoiseOnUse = Loudness.Quiet;
		
        ToolProperties toolPropertiesSaucepan = saucepan.CreateProperty<ToolProperties>();
        toolPropertiesSaucepan.CookingBonus = new VariableInteger(20, 30);
		
        // Weapon values
        WeaponProperties weaponPropertiesSaucepan = saucepan.CreateProperty<WeaponProperties>();
        weaponPropertiesSaucepan.AccuracyFar = 0;
        weaponPropertiesSaucepan.AccuracyNear = 25;
        weaponPropertiesSaucepan.AccuracyClose = 50;
        weaponPropertiesSaucepan.DamageFar = 0;
        weaponPropertiesSaucepan.DamageNear = 10;
        weaponPropertiesSaucepan.DamageClose = 10;
        weaponPropertiesSaucepan.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Bludgeon;
		weaponPropertiesSaucepan.WieldRating = WeaponProperties.WieldRatings.TwoHand;
		
        saucepan.AddNewDistributionRule(Location.ZoningTypes.ResOrLight, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.HotelInn, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		saucepan.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		
		items.Add(saucepan);
		#endregion
		#region CarvingKnife
        Item carvingKnife = new Item("Carving knife", "Carving knives");
		carvingKnife.ItemValue = Item.GameItemValues.Medium;
		carvingKnife.Weight = Item.GameItemWeights.VeryLight;
		carvingKnife.Durability = 100;
		carvingKnife.MaxDurability = 100;
		
        ToolProperties toolPropertiesCarvingKnife = carvingKnife.CreateProperty<ToolProperties>();
        toolPropertiesCarvingKnife.CookingBonus = new VariableInteger(10, 20);
		carvingKnife.NoiseOnUse = Loudness.Quiet;
		
        // Weapon values
        WeaponProperties weaponPropertiesCarvingKnife = carvingKnife.CreateProperty<WeaponProperties>();
        weaponPropertiesCarvingKnife.AccuracyFar = 0;
        weaponPropertiesCarvingKnife.AccuracyNear = 50;
        weaponPropertiesCarvingKnife.AccuracyClose = 75;
        weaponPropertiesCarvingKnife.DamageFar = 0;
        weaponPropertiesCarvingKnife.DamageNear = 10;
        weaponPropertiesCarvingKnife.DamageClose = new VariableInteger(5, 15);
        weaponPropertiesCarvingKnife.MeleeDamageType = WeaponProperties.MeleeDamageTypes.Cut;
		weaponPropertiesCarvingKnife.WieldRating = WeaponProperties.WieldRatings.OneHand;
		
        carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Outskirts, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 1, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		carvingKnife.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.HotelInn, Item.ItemDistributionRule.Rarity.UncommonHigh, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		carvingKnife.AddNewDistributionRule(Location.ZoningTypes.Employment, Location.Room.Purposes.BathToilet, Item.ItemDistributionRule.Rarity.Rare, 10, 20, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
        carvingKnife.AddNewDistributionRule(Location.ZoningTypes.CommercialHigher, Location.Room.Purposes.Kitchen, Item.ItemDistributionRule.Rarity.UncommonLow, 1, 2, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyVisible, Item.ItemDistributionRule.GameItemVisibilityWeight.Visible, Item.ItemDistributionRule.GameItemVisibilityWeight.MostlyHidden);
		
		items.Add(carvingKnife);
		#endregion
    }
}
