/// <summary>
/// Defines three special items, a broad axe, a round shield and a gambeson, and appends each to the
/// collection passed by reference. Each item is built the same way: construct it with two names,
/// set its value, its weight and a durability of 100 out of 100, then attach a property block with
/// CreateProperty and fill it in. The axe gets WeaponProperties with accuracy and damage for far,
/// near and close range. The shield and gambeson are worn items whose ToolProperties hold
/// protection and condition bonuses.
/// </summary>
public class ZafehouseScript_Item_Viking {
  public static void AddItemsToGame(ref global::Tortevik.ItemManager.ItemCollection items) {
    // Broad Axe
    Tortevik.ItemManager.Item broad_axe =
      new Tortevik.ItemManager.Item("Broad axe", "broad axes");
    broad_axe.IsSpecial = true;
    broad_axe.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Good;
    broad_axe.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
    broad_axe.Durability = 100;
    broad_axe.MaxDurability = 100;
    // NoiseOnUse is set only on the axe, the one item here with weapon properties.
    broad_axe.NoiseOnUse = Tortevik.MapManager.Loudness.High;

    Tortevik.ItemManager.Item.WeaponProperties weapon_properties =
      broad_axe.CreateProperty<Tortevik.ItemManager.Item.WeaponProperties>();
    // Far accuracy and damage are both 0, so the axe only has figures at near and close range,
    // with close the strongest at 60 accuracy and 90 damage.
    weapon_properties.AccuracyFar = 0;
    weapon_properties.AccuracyNear = 50;
    weapon_properties.AccuracyClose = 60;
    weapon_properties.DamageFar    = 0;
    weapon_properties.DamageNear   = 70;
    weapon_properties.DamageClose  = 90;
    weapon_properties.WieldRating  = global::Tortevik.ItemManager.Item.WeaponProperties.WieldRatings.Hard;
    weapon_properties.MeleeDamageType = global::Tortevik.ItemManager.Item.WeaponProperties.MeleeDamageTypes.Slashing;
    items.Add(broad_axe);

    // Round Shield
    Tortevik.ItemManager.Item round_shield =
      new Tortevik.ItemManager.Item("Round shield", "Round shields");
    round_shield.IsSpecial = true;
    round_shield.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Good;
    round_shield.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
    round_shield.Durability = 100;
    round_shield.MaxDurability = 100;
    // WornOnBody sets the body slot: the shield takes Arms and the gambeson takes Chest.
    round_shield.WornOnBody = Tortevik.ItemManager.Item.BodyLocations.Arms;
    round_shield.SpecialUse = "A large protective barrier designed to deflect melee blows and control crowds.";

    Tortevik.ItemManager.Item.ToolProperties shield_properties =
      round_shield.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
    // Each bonus is a VariableInteger built from two integers, with the smaller one first.
    shield_properties.RangedProtectionBonus = new global::Tortevik.ItemManager.VariableInteger(8, 12);
    shield_properties.MeleeProtectionBonus = new global::Tortevik.ItemManager.VariableInteger(20, 25);
    shield_properties.ConditionBonus = new Tortevik.ItemManager.VariableInteger(60, 80);
    items.Add(round_shield);

    // Gambeson
    Tortevik.ItemManager.Item gambeson =
      new Tortevik.ItemManager.Item("Gambeson", "Gambesons");
    gambeson.IsSpecial = true;
    gambeson.ItemValue = Tortevik.ItemManager.Item.GameItemValues.Good;
    gambeson.Weight = Tortevik.ItemManager.Item.GameItemWeights.Moderate;
    gambeson.Durability = 100;
    gambeson.MaxDurability = 100;
    gambeson.WornOnBody = Tortevik.ItemManager.Item.BodyLocations.Chest;
    gambeson.SpecialUse = "Provides heavy protection from projectile and melee attacks.";

    Tortevik.ItemManager.Item.ToolProperties gambeson_properties =
      gambeson.CreateProperty<Tortevik.ItemManager.Item.ToolProperties>();
    // The gambeson's ranged bonus of 25 to 35 is well above the shield's 8 to 12, while its
    // condition bonus of 40 to 60 is below the shield's 60 to 80.
    gambeson_properties.RangedProtectionBonus = new global::Tortevik.ItemManager.VariableInteger(25, 35);
    gambeson_properties.MeleeProtectionBonus = new Tortevik.ItemManager.VariableInteger(25, 35);
    gambeson_properties.ConditionBonus = new Tortevik.ItemManager.VariableInteger(40, 60);


    items.Add(gambeson);

  }
}
