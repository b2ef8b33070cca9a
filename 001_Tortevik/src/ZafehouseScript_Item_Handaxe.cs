public class ZafehouseScript_Item_Handaxe
{
    public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
    {
        // === Weapons
        Tortevik.ItemManager.Item i13 = new Tortevik.ItemManager.Item("Hand axe", "Hand axes");
        i13.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Low;
        i13.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
        i13.Durability = 100;
        i13.MaxDurability = 100;
        i13.NoiseOnUse = Tortevik.MapManager.Loudness.Low;
        Tortevik.ItemManager.Item.ToolProperties t6 = i13.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
        t6.SearchBonus = new Tortevik.ItemManager.VariableInteger(5, 10); // When used as a search tool.
        t6.BuildingBonus = new Tortevik.ItemManager.VariableInteger(5, 10);
        t6.DemolitionBonus = new Tortevik.ItemManager.VariableInteger(15, 25);
        t6.BarricadingBonus = new Tortevik.ItemManager.VariableInteger(10, 20);
        Tortevik.ItemManager.Item.WeaponProperties w3 = i13.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
        w3.AccuracyFar = 0;
        w3.AccuracyNear = 50;
        w3.AccuracyClose = 75;
        w3.DamageFar = 0;
        w3.DamageNear = 20;
        w3.DamageClose = 30;
        w3.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
        w3.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;

        // Distribution

        // Hand axe
        i13.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        i13.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        i13.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);

        items.Add(i13);
    }
}
