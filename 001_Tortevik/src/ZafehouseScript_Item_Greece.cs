/*
 * Registers three special, high-value items in the shared item collection: two melee weapons and
 * one piece worn on the arms that carries protection ranges. Each item is built in the same order.
 * Its base fields are set first. Then one property object is obtained from CreateProperty and its
 * fields are filled in. Only then is the item passed to items.Add, so every value is in place
 * before it joins the collection.
 */
using static Tortevik.ItemManager;
using Tortevik;
public class ZafehouseScript_Item_Greece
{
    public static void AddItemsToGame(ref ItemCollection items)
    {
        Item kopis = new Item("Kopis", "Kopis");
        kopis.IsSpecial = true;
        kopis.ItemValue = Item.GameItemValues.Great;
        kopis.Weight = Item.GameItemWeights.Light;
        // Durability starts equal to MaxDurability, 100 of 100, as it does for Dory and Hoplon.
        kopis.Durability = 100;
        kopis.MaxDurability = 100;
        kopis.NoiseOnUse = MapManager.Loudness.Low;

        // The weapon stats are written through the object CreateProperty returns, after it has
        // been created from the item.
        Item.WeaponProperties kopisStats = kopis.CreateProperty<Item.WeaponProperties>();
        // Far accuracy and far damage are 0 here and for Dory, so only the near and close values
        // carry non-zero numbers.
        kopisStats.AccuracyFar = 0;
        kopisStats.AccuracyNear = 80;
        kopisStats.AccuracyClose = 70;
        kopisStats.DamageFar = 0;
        kopisStats.DamageNear = 70;
        kopisStats.DamageClose = 70;
        kopisStats.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        kopisStats.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Slashing;

        items.Add(kopis);
        //-----------------------------------------------------------//

        Item dory = new Item("Dory", "Dory");
        dory.IsSpecial = true;
        dory.ItemValue = Item.GameItemValues.Great;
        dory.Weight = Item.GameItemWeights.Moderate;
        dory.Durability = 100;
        dory.MaxDurability = 100;
        dory.NoiseOnUse = MapManager.Loudness.Low;

        Item.WeaponProperties doryStats = dory.CreateProperty<Item.WeaponProperties>();
        doryStats.AccuracyFar = 0;
        doryStats.AccuracyNear = 50;
        doryStats.AccuracyClose = 60;
        doryStats.DamageFar = 0;
        doryStats.DamageNear = 70;
        doryStats.DamageClose = 50;
        doryStats.WieldRating = Item.WeaponProperties.WieldRatings.Easy;
        doryStats.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Piercing;

        items.Add(dory);
        //-----------------------------------------------------------//

        Item hoplon = new Item("Hoplon", "Hoplons");
        hoplon.IsSpecial = true;
        hoplon.ItemValue = Item.GameItemValues.Great;
        hoplon.Weight = Item.GameItemWeights.Light;
        hoplon.Durability = 100;
        hoplon.MaxDurability = 100;
        // Unlike Kopis and Dory, Hoplon gets a body location and a ToolProperties object instead
        // of WeaponProperties, and no NoiseOnUse is set.
        hoplon.WornOnBody = Item.BodyLocations.Arms;
        hoplon.SpecialUse = "A large protective barrier designed to deflect melee blows and control crowds.";

        Item.ToolProperties hoplonStats = hoplon.CreateProperty<Item.ToolProperties>();
        // Each bonus is a VariableInteger built from a low and a high bound, for example 20 and 25
        // for melee protection.
        hoplonStats.RangedProtectionBonus = new VariableInteger(8, 12);
        hoplonStats.MeleeProtectionBonus = new VariableInteger(20, 25);
        hoplonStats.ConditionBonus = new VariableInteger(60, 80);

        items.Add(hoplon);
    }
}
