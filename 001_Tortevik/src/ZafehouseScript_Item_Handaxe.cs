/// <summary>
/// Defines the hand axe as a single item that works both as a tool and as a melee weapon, and
/// registers it in the shared item collection passed in by reference. The item is built in stages.
/// First come its value, weight, durability and noise. Then a tool property block and a weapon
/// property block are created on the item and filled in. Three rules then say where it can appear,
/// and only after all of that is the item added to the collection.
/// </summary>
public class ZafehouseScript_Item_Handaxe
{
    public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
    {
        // === Weapons
        Tortevik.ItemManager.Item handAxe = new Tortevik.ItemManager.Item("Hand axe", "Hand axes");
        handAxe.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Low;
        handAxe.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
        handAxe.Durability = 100;
        handAxe.MaxDurability = 100;
        handAxe.NoiseOnUse = Tortevik.MapManager.Loudness.Low;
        // The tool block sets four paired bonuses. Demolition has the highest pair, 15 and 25, and
        // search and building share the lowest, 5 and 10.
        Tortevik.ItemManager.Item.ToolProperties toolProps = handAxe.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
        toolProps.SearchBonus = new Tortevik.ItemManager.VariableInteger(5, 10); // When used as a search tool.
        toolProps.BuildingBonus = new Tortevik.ItemManager.VariableInteger(5, 10);
        toolProps.DemolitionBonus = new Tortevik.ItemManager.VariableInteger(15, 25);
        toolProps.BarricadingBonus = new Tortevik.ItemManager.VariableInteger(10, 20);
        Tortevik.ItemManager.Item.WeaponProperties w3 = handAxe.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
        // Far accuracy and far damage are both 0, and the close figures (75 accuracy, 30 damage)
        // are higher than the near ones (50, 20).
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
        handAxe.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Residential, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Uncommon, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        // This is the same storage rule as the residential one above, but for commercial zoning
        // and at Rare. The next rule repeats it for shopfloors.
        handAxe.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Storage, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);
        handAxe.AddNewDistributionRule(Tortevik.LocationManager.Location.ZoningTypes.Commercial, Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, Tortevik.ItemManager.Item.ItemDistributionRule.Rarity.Rare, 1, 1,
                                    Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never, Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never);

        items.Add(handAxe);
    }
}
