/*
 * Creates three special items, Katana, Kanabo and Kabuto, and adds them to the caller's
 * collection. Each is VeryGood in value, Moderate in weight and at a full 100 of 100 durability.
 * No distribution rules are attached in this method.
 */
using static Tortevik.ItemManager;
using static Tortevik.MapManager;
using Tortevik;

/// <summary>
/// Add your items to the game here.
/// 
/// Categories
/// 
/// Mundane - Shelter, Weapon, Food, Common materials
/// Unusual - Easier to find in a previously inhabited location
/// Hideous Weapon/Ammo
/// 
///
/// </summary>
public class ZafehouseScript_Item_Sengoku
{

    public static void AddItemsToGame(ref ItemCollection items)
    {

        // Katana
        Item i1 = new Item("Katana", "Katanas");
        i1.IsSpecial = true;

        i1.ItemValue = Item.GameItemValues.VeryGood;
        i1.Weight = Item.GameItemWeights.Moderate;
        i1.Durability = 100;
        i1.MaxDurability = 100;

        i1.NoiseOnUse = Loudness.Medium;

        // Both far values are 0 for this weapon and for the Kanabo. The Katana has 80 accuracy
        // near and 70 close, with 70 damage at both ranges.
        Item.WeaponProperties w1 = i1.CreateProperty<Item.WeaponProperties>();
        w1.AccuracyFar = 0;
        w1.AccuracyNear = 80;
        w1.AccuracyClose = 70;
        w1.DamageFar = 0;
        w1.DamageNear = 70;
        w1.DamageClose = 70;
        w1.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;
        w1.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Slashing;

        items.Add(i1);


        // Kanabo
        Item i2 = new Item("Kanabo", "Kanabo");
        i2.IsSpecial = true;

        i2.ItemValue = Item.GameItemValues.VeryGood;
        i2.Weight = Item.GameItemWeights.Moderate;
        i2.Durability = 100;
        i2.MaxDurability = 100;

        i2.NoiseOnUse = Loudness.Medium;

        // Compared with the Katana this deals less damage (40 near, 50 close) but is more accurate
        // close up (90), and it uses Crushing rather than Slashing.
        Item.WeaponProperties w2 = i2.CreateProperty<Item.WeaponProperties>();
        w2.AccuracyFar = 0;
        w2.AccuracyNear = 80;
        w2.AccuracyClose = 90;
        w2.DamageFar = 0;
        w2.DamageNear = 40;
        w2.DamageClose = 50;
        w2.WieldRating = Item.WeaponProperties.WieldRatings.Moderate;
        w2.MeleeDamageType = Item.WeaponProperties.MeleeDamageTypes.Crushing;

        items.Add(i2);


        // Kabuto
        Item i3 = new Item("Kabuto", "Kabuto");
        i3.IsSpecial = true;

        i3.ItemValue = Item.GameItemValues.VeryGood;
        i3.Weight = Item.GameItemWeights.Moderate;
        i3.Durability = 100;
        i3.MaxDurability = 100;
        // Worn on the head, so it gets tool properties with protection bonuses instead of weapon
        // properties.
        i3.WornOnBody = Item.BodyLocations.Head;
        i3.SpecialUse = "Provides protection for the head.";

        Item.ToolProperties at3 = i3.CreateProperty<Item.ToolProperties>();
        // Each bonus is a VariableInteger built from a pair of integers: 6 and 8 for ranged, 10
        // and 20 for melee, 40 and 60 for condition.
        at3.RangedProtectionBonus = new VariableInteger(6, 8);
        at3.MeleeProtectionBonus = new VariableInteger(10, 20);
        at3.ConditionBonus = new Tortevik.ItemManager.VariableInteger(40, 60);

        items.Add(i3);


    }
}
