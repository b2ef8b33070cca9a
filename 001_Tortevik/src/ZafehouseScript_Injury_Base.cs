/*
 * Builds the base injury catalogue by appending Injury objects to the caller's list. Each gets a
 * name, description, duration in hours, magnitude, uniqueness flag, optional infection chance and
 * a set of InjuryEffects. Left and right variants share a PairName and name each other through
 * PairsWith. Amputations list, by exact name, the injuries they negate, so those strings must
 * equal the Name values they refer to. The list is only appended to, never cleared or checked, so
 * a second call adds a second set of entries with the same names.
 */
using System.Collections.Generic;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;

public class ZafehouseScript_Injury_Base
{
    /// <summary>
    /// The list is never reassigned despite ref; a null list would throw at the first Add.
    /// </summary>
    public static void AddInjuriesToGame(ref List<Injury> injuries)
    {
        // Each injury passes itself as the first argument of every effect, so the object must
        // exist before its effects are built.
        Injury amputatedLeftLeg = new Injury();
        amputatedLeftLeg.Name = "Amputated left leg";
        amputatedLeftLeg.Description = "An amputated leg.";
        // 1344000 hours is 56,000 days, a thousand times the 1344 hours of a broken arm; all four
        // amputations share this value.
        amputatedLeftLeg.InjuryDurationInHours = 1344000f;
        // Fatal is used only by the four amputations and the critical gunshot wound.
        amputatedLeftLeg.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        amputatedLeftLeg.Unique = true;
        // Left and right legs name each other and share "Amputated legs", so renaming one side
        // means updating both entries.
        amputatedLeftLeg.PairName = "Amputated legs";
        amputatedLeftLeg.PairsWith = "Amputated right leg";
        // Negation is matched by name, and the left leg lists only left-side leg injuries,
        // mirroring the right leg's list below.
        amputatedLeftLeg.NegatesInjuries.Add("Broken left leg");
        amputatedLeftLeg.NegatesInjuries.Add("Broken left ankle");
        amputatedLeftLeg.NegatesInjuries.Add("Amputated left foot");
        // Movement 0.65 and activity 0.5 are the highest values among leg injuries; both pass
        // false as the last argument where the broken legs pass true.
        amputatedLeftLeg.InjuryEffects.Add(new Injury.InjuryEffect(amputatedLeftLeg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.65f, -1, false));
        amputatedLeftLeg.InjuryEffects.Add(new Injury.InjuryEffect(amputatedLeftLeg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(amputatedLeftLeg);

        // Mirrors the left leg with every side name swapped; the two entries must be changed
        // together.
        Injury amputatedRightLeg = new Injury();
        amputatedRightLeg.Name = "Amputated right leg";
        amputatedRightLeg.Description = "An amputated leg.";
        amputatedRightLeg.InjuryDurationInHours = 1344000f;
        amputatedRightLeg.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        amputatedRightLeg.Unique = true;
        amputatedRightLeg.PairName = "Amputated legs";
        amputatedRightLeg.PairsWith = "Amputated left leg";
        amputatedRightLeg.NegatesInjuries.Add("Broken right leg");
        amputatedRightLeg.NegatesInjuries.Add("Broken right ankle");
        amputatedRightLeg.NegatesInjuries.Add("Amputated right foot");
        amputatedRightLeg.InjuryEffects.Add(new Injury.InjuryEffect(amputatedRightLeg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.65f, -1, false));
        amputatedRightLeg.InjuryEffects.Add(new Injury.InjuryEffect(amputatedRightLeg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(amputatedRightLeg);

        // The right arm is defined before the left, the reverse of the legs; this only changes
        // positions in the list.
        Injury amputatedRightArm = new Injury();
        amputatedRightArm.Name = "Amputated right arm";
        amputatedRightArm.Description = "An amputated arm.";
        amputatedRightArm.InjuryDurationInHours = 1344000f;
        amputatedRightArm.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        amputatedRightArm.Unique = true;
        amputatedRightArm.PairName = "Amputated arms";
        amputatedRightArm.PairsWith = "Amputated left arm";
        amputatedRightArm.NegatesInjuries.Add("Broken right arm");
        amputatedRightArm.NegatesInjuries.Add("Broken right hand");
        amputatedRightArm.NegatesInjuries.Add("Amputated right hand");
        // Melee and accuracy effects pass true as the last argument, while the activity effect
        // below passes false like the leg amputations.
        amputatedRightArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedRightArm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        amputatedRightArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedRightArm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        amputatedRightArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedRightArm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(amputatedRightArm);

        // Mirrors the right arm, negating the left arm, left hand and left hand amputation by
        // name.
        Injury amputatedLeftArm = new Injury();
        amputatedLeftArm.Name = "Amputated left arm";
        amputatedLeftArm.Description = "An amputated arm.";
        amputatedLeftArm.InjuryDurationInHours = 1344000f;
        amputatedLeftArm.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        amputatedLeftArm.Unique = true;
        amputatedLeftArm.PairName = "Amputated arms";
        amputatedLeftArm.PairsWith = "Amputated right arm";
        amputatedLeftArm.NegatesInjuries.Add("Broken left arm");
        amputatedLeftArm.NegatesInjuries.Add("Broken left hand");
        amputatedLeftArm.NegatesInjuries.Add("Amputated left hand");
        amputatedLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedLeftArm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        amputatedLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedLeftArm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        amputatedLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(amputatedLeftArm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(amputatedLeftArm);

        // Duration is 24 × 42 = 1008 hours, or 42 days, the same span used for ankles and hands.
        Injury brokenLeftLeg = new Injury();
        brokenLeftLeg.Name = "Broken left leg";
        brokenLeftLeg.Description = "A broken leg.";
        brokenLeftLeg.InjuryDurationInHours = 24f * 42f;
        brokenLeftLeg.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenLeftLeg.Unique = true;
        brokenLeftLeg.PairName = "Broken legs";
        brokenLeftLeg.PairsWith = "Broken right leg";
        // Broken legs, ankles and hands use an infection chance of 2 and arms use 5; the
        // amputations set none, so they keep whatever value Injury starts with.
        brokenLeftLeg.ZombieInfectionChance = 2;
        // Effects scale with the bone: legs give 0.45 movement and 0.3 activity, ankles 0.25 and
        // 0.15.
        brokenLeftLeg.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftLeg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.45f, -1, true));
        brokenLeftLeg.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftLeg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brokenLeftLeg);

        // Mirrors the broken left leg with sides swapped.
        Injury brokenRightLeg = new Injury();
        brokenRightLeg.Name = "Broken right leg";
        brokenRightLeg.Description = "A broken leg.";
        brokenRightLeg.InjuryDurationInHours = 24f * 42f;
        brokenRightLeg.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenRightLeg.Unique = true;
        brokenRightLeg.PairName = "Broken legs";
        brokenRightLeg.PairsWith = "Broken left leg";
        brokenRightLeg.ZombieInfectionChance = 2;
        brokenRightLeg.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightLeg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.45f, -1, true));
        brokenRightLeg.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightLeg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brokenRightLeg);

        // Ankles share the leg's 42 days and Serious magnitude but have roughly half its effect
        // values.
        Injury brokenLeftAnkle = new Injury();
        brokenLeftAnkle.Name = "Broken left ankle";
        brokenLeftAnkle.Description = "A broken ankle.";
        brokenLeftAnkle.InjuryDurationInHours = 24f * 42f;
        brokenLeftAnkle.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenLeftAnkle.Unique = true;
        brokenLeftAnkle.PairName = "Broken ankles";
        brokenLeftAnkle.PairsWith = "Broken right ankle";
        brokenLeftAnkle.ZombieInfectionChance = 2;
        brokenLeftAnkle.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftAnkle, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.25f, -1, true));
        brokenLeftAnkle.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftAnkle, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.15f, -1, true));
        injuries.Add(brokenLeftAnkle);

        // Mirrors the broken left ankle with sides swapped.
        Injury brokenRightAnkle = new Injury();
        brokenRightAnkle.Name = "Broken right ankle";
        brokenRightAnkle.Description = "A broken ankle.";
        brokenRightAnkle.InjuryDurationInHours = 24f * 42f;
        brokenRightAnkle.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenRightAnkle.Unique = true;
        brokenRightAnkle.PairName = "Broken ankles";
        brokenRightAnkle.PairsWith = "Broken left ankle";
        brokenRightAnkle.ZombieInfectionChance = 2;
        brokenRightAnkle.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightAnkle, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.25f, -1, true));
        brokenRightAnkle.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightAnkle, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.15f, -1, true));
        injuries.Add(brokenRightAnkle);

        // Hands give accuracy 0.2, melee 0.4 and activity 0.2, milder than the broken arm's 0.5,
        // 0.5 and 0.3.
        Injury brokenLeftHand = new Injury();
        brokenLeftHand.Name = "Broken left hand";
        brokenLeftHand.Description = "A broken hand.";
        brokenLeftHand.InjuryDurationInHours = 24f * 42f;
        brokenLeftHand.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenLeftHand.Unique = true;
        brokenLeftHand.PairName = "Broken hands";
        brokenLeftHand.PairsWith = "Broken right hand";
        brokenLeftHand.ZombieInfectionChance = 2;
        brokenLeftHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftHand, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.2f, -1, true));
        brokenLeftHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftHand, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.4f, -1, true));
        brokenLeftHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftHand, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.2f, -1, true));
        injuries.Add(brokenLeftHand);

        // Mirrors the broken left hand with sides swapped.
        Injury brokenRightHand = new Injury();
        brokenRightHand.Name = "Broken right hand";
        brokenRightHand.Description = "A broken hand.";
        brokenRightHand.InjuryDurationInHours = 24f * 42f;
        brokenRightHand.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brokenRightHand.Unique = true;
        brokenRightHand.PairName = "Broken hands";
        brokenRightHand.PairsWith = "Broken left hand";
        brokenRightHand.ZombieInfectionChance = 2;
        brokenRightHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightHand, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.2f, -1, true));
        brokenRightHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightHand, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.4f, -1, true));
        brokenRightHand.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightHand, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.2f, -1, true));
        injuries.Add(brokenRightHand);

        // The broken arm is the only broken bone at Critical magnitude.
        Injury brokenLeftArm = new Injury();
        brokenLeftArm.Name = "Broken left arm";
        brokenLeftArm.Description = "A broken arm.";
        // 24f × 56 promotes the int 56 to float, giving 1344 hours, or 56 days.
        brokenLeftArm.InjuryDurationInHours = 24f * 56;
        brokenLeftArm.InjuryMagnitude = Injury.InjuryMagnitudes.Critical;
        brokenLeftArm.Unique = true;
        brokenLeftArm.PairName = "Broken arms";
        brokenLeftArm.PairsWith = "Broken right arm";
        brokenLeftArm.ZombieInfectionChance = 5;
        brokenLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftArm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        brokenLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftArm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        brokenLeftArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenLeftArm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brokenLeftArm);

        // Mirrors the broken left arm with sides swapped.
        Injury brokenRightArm = new Injury();
        brokenRightArm.Name = "Broken right arm";
        brokenRightArm.Description = "A broken arm.";
        brokenRightArm.InjuryDurationInHours = 24f * 56;
        brokenRightArm.InjuryMagnitude = Injury.InjuryMagnitudes.Critical;
        brokenRightArm.Unique = true;
        brokenRightArm.PairName = "Broken arms";
        brokenRightArm.PairsWith = "Broken left arm";
        brokenRightArm.ZombieInfectionChance = 5;
        brokenRightArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightArm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        brokenRightArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightArm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        brokenRightArm.InjuryEffects.Add(new Injury.InjuryEffect(brokenRightArm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brokenRightArm);

        // Lacerations and contusions are the only Minor entries, each lasting 24 × 7 = 168 hours.
        Injury lacerations = new Injury();
        lacerations.Name = "Lacerations";
        lacerations.Description = "Small cuts and tears.";
        lacerations.InjuryDurationInHours = 24f * 7f;
        lacerations.InjuryMagnitude = Injury.InjuryMagnitudes.Minor;
        // Non-unique, unlike the broken bones, amputations and concussion.
        lacerations.Unique = false;
        // 25 is the highest infection chance in the catalogue, five times the contusions' 5.
        lacerations.ZombieInfectionChance = 25;
        lacerations.InjuryEffects.Add(new Injury.InjuryEffect(lacerations, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.1f, -1, true));
        // The stamina value of 0.5 matches the major gunshot wound's.
        lacerations.InjuryEffects.Add(new Injury.InjuryEffect(lacerations, Injury.InjuryEffect.InjuryEffectTypes.MaxStaminaModifier, 0.5f, -1, true));
        injuries.Add(lacerations);

        Injury contusions = new Injury();
        contusions.Name = "Contusions";
        contusions.Description = "Some bruising.";
        contusions.InjuryDurationInHours = 24f * 7f;
        contusions.InjuryMagnitude = Injury.InjuryMagnitudes.Minor;
        contusions.Unique = false;
        contusions.ZombieInfectionChance = 5;
        contusions.InjuryEffects.Add(new Injury.InjuryEffect(contusions, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.15f, -1, true));
        contusions.InjuryEffects.Add(new Injury.InjuryEffect(contusions, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.1f, -1, true));
        injuries.Add(contusions);

        // At 24 × 3 = 72 hours, concussion is the shortest injury here and the only one with wits,
        // acumen, unconsciousness or instant-death effects.
        Injury concussion = new Injury();
        concussion.Name = "Concussion";
        concussion.Description = "A concussion.";
        concussion.InjuryDurationInHours = 24f * 3f;
        concussion.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        concussion.Unique = true;
        // A zero infection chance is shared with all three gunshot tiers.
        concussion.ZombieInfectionChance = 0;
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.WitsModifier, 0.25f, -1, true));
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.AcumenModifier, 0.25f, -1, true));
        // Values of 25f here and 5f below are on a different scale from the fractional modifiers
        // used elsewhere.
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.UnconsciousnessChance, 25f, -1, true));
        // Only effect built with the longer constructor: it passes -1f as a float and adds further
        // arguments, ending with a VariableInteger(8, 12) and true.
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.InstantDeathChance, 5f, -1f, false, true, 100, new VariableInteger(8, 12), true));
        injuries.Add(concussion);

        // Gunshot tiers rise in steps: each adds 7 days (168, 336, 504 hours), 0.25 max stamina
        // and 0.2 activity, and magnitude goes from Serious to Critical to Fatal.
        Injury gunshot1 = new Injury();
        gunshot1.Name = "Minor gunshot wound";
        gunshot1.Description = "A gunshot wound.";
        gunshot1.InjuryDurationInHours = 24f * 7f;
        gunshot1.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        // All three gunshot tiers are non-unique.
        gunshot1.Unique = false;
        gunshot1.ZombieInfectionChance = 0;
        gunshot1.InjuryEffects.Add(new Injury.InjuryEffect(gunshot1, Injury.InjuryEffect.InjuryEffectTypes.MaxStaminaModifier, 0.25f, -1, true));
        gunshot1.InjuryEffects.Add(new Injury.InjuryEffect(gunshot1, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.2f, -1, true));
        injuries.Add(gunshot1);

        Injury gunshot2 = new Injury();
        gunshot2.Name = "Major gunshot wound";
        gunshot2.Description = "A gunshot wound.";
        gunshot2.InjuryDurationInHours = 24f * 14f;
        gunshot2.InjuryMagnitude = Injury.InjuryMagnitudes.Critical;
        gunshot2.Unique = false;
        gunshot2.ZombieInfectionChance = 0;
        gunshot2.InjuryEffects.Add(new Injury.InjuryEffect(gunshot2, Injury.InjuryEffect.InjuryEffectTypes.MaxStaminaModifier, 0.5f, -1, true));
        gunshot2.InjuryEffects.Add(new Injury.InjuryEffect(gunshot2, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.4f, -1, true));
        injuries.Add(gunshot2);

        Injury gunshot3 = new Injury();
        gunshot3.Name = "Critical gunshot wound";
        gunshot3.Description = "A gunshot wound.";
        gunshot3.InjuryDurationInHours = 24f * 21f;
        gunshot3.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        gunshot3.Unique = false;
        gunshot3.ZombieInfectionChance = 0;
        // The critical tier's 0.75 stamina and 0.6 activity are the highest stamina and activity
        // values in the catalogue.
        gunshot3.InjuryEffects.Add(new Injury.InjuryEffect(gunshot3, Injury.InjuryEffect.InjuryEffectTypes.MaxStaminaModifier, 0.75f, -1, true));
        gunshot3.InjuryEffects.Add(new Injury.InjuryEffect(gunshot3, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.6f, -1, true));
        injuries.Add(gunshot3);
    }
}
