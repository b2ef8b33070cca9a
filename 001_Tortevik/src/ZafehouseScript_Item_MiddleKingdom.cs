/// <summary>
/// Adds three special weapons, the sickle, the qiang and the chain whip, to the shared item
/// collection passed in by reference. Each one follows the same pattern. The item is created and
/// marked special, with Great value, durability 100 out of 100 and Medium noise. A weapon property
/// block is then attached and filled in, and the item is added to the collection before the next
/// one is started. None of the three gets distribution rules here.
/// </summary>
public class ZafehouseScript_Item_MiddleKingdom
{ 
    public static void AddItemsToGame(ref Tortevik.ItemManager.ItemCollection items)
    {
        // === Weapons
        // Sickle
        Tortevik.ItemManager.Item sickle = new Tortevik.ItemManager.Item("Sickle", "Sickles");
        sickle.IsSpecial = true;
        sickle.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Great;
        sickle.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
        sickle.Durability = 100;
        sickle.MaxDurability = 100;
        sickle.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
        // The sickle has the highest numbers of the three. It does 70 damage at both near and
        // close range, and its near accuracy of 80 is higher than its close accuracy of 70.
        Tortevik.ItemManager.Item.WeaponProperties sp1 = sickle.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
        sp1.AccuracyFar = 0;
        sp1.AccuracyNear = 80;
        sp1.AccuracyClose = 70;
        sp1.DamageFar = 0;
        sp1.DamageNear = 70;
        sp1.DamageClose = 70;
        sp1.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
        sp1.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
        items.Add(sickle);

        // Qiang
        Tortevik.ItemManager.Item qiang = new Tortevik.ItemManager.Item("Qiang", "Qiangs");
        qiang.IsSpecial = true;
        qiang.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Great;
        // The qiang is Heavy, while the sickle and the chain whip are both Moderate.
        qiang.Weight = Tortevik.ItemManager.Item.GameItemWeights.Heavy;
        qiang.Durability = 100;
        qiang.MaxDurability = 100;
        qiang.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
        Tortevik.ItemManager.Item.WeaponProperties qp1 = qiang.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
        qp1.AccuracyFar = 0;
        qp1.AccuracyNear = 60;
        qp1.AccuracyClose = 50;
        qp1.DamageFar = 0;
        qp1.DamageNear = 70;
        qp1.DamageClose = 50;
        qp1.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Moderate;
        qp1.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Slashing;
        items.Add(qiang);

        // Chain whip
        Tortevik.ItemManager.Item chainWhip = new Tortevik.ItemManager.Item("Chain whip", "Chain whips");
        chainWhip.IsSpecial = true;
        chainWhip.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Great;
        chainWhip.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
        chainWhip.Durability = 100;
        chainWhip.MaxDurability = 100;
        chainWhip.NoiseOnUse = Tortevik.MapManager.Loudness.Medium;
        // The chain whip favours near range over close: near damage is 80 against 40 close, and
        // near accuracy is 60 against 30 close. It is the only one of the three rated Hard to
        // wield.
        Tortevik.ItemManager.Item.WeaponProperties cwp1 = chainWhip.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
        cwp1.AccuracyFar = 0;
        cwp1.AccuracyNear = 60;
        cwp1.AccuracyClose = 30;
        cwp1.DamageFar = 0;
        cwp1.DamageNear = 80;
        cwp1.DamageClose = 40;
        cwp1.WieldRating = Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Hard;
        cwp1.MeleeDamageType = Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing;
        items.Add(chainWhip);
    }
}
