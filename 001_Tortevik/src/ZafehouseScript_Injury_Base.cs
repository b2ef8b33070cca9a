using System.Collections.Generic;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;

public class ZafehouseScript_Injury_Base
{
    public static void AddInjuriesToGame(ref List<Injury> injuries)
    {
        Injury ailleg = new Injury();
        ailleg.Name = "Amputated left leg";
        ailleg.Description = "An amputated leg.";
        ailleg.InjuryDurationInHours = 1344000f;
        ailleg.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        ailleg.Unique = true;
        ailleg.PairName = "Amputated legs";
        ailleg.PairsWith = "Amputated right leg";
        ailleg.NegatesInjuries.Add("Broken left leg");
        ailleg.NegatesInjuries.Add("Broken left ankle");
        ailleg.NegatesInjuries.Add("Amputated left foot");
        ailleg.InjuryEffects.Add(new Injury.InjuryEffect(ailleg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.65f, -1, false));
        ailleg.InjuryEffects.Add(new Injury.InjuryEffect(ailleg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(ailleg);

        Injury aileg = new Injury();
        aileg.Name = "Amputated right leg";
        aileg.Description = "An amputated leg.";
        aileg.InjuryDurationInHours = 1344000f;
        aileg.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        aileg.Unique = true;
        aileg.PairName = "Amputated legs";
        aileg.PairsWith = "Amputated left leg";
        aileg.NegatesInjuries.Add("Broken right leg");
        aileg.NegatesInjuries.Add("Broken right ankle");
        aileg.NegatesInjuries.Add("Amputated right foot");
        aileg.InjuryEffects.Add(new Injury.InjuryEffect(aileg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.65f, -1, false));
        aileg.InjuryEffects.Add(new Injury.InjuryEffect(aileg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(aileg);

        Injury aiharm = new Injury();
        aiharm.Name = "Amputated right arm";
        aiharm.Description = "An amputated arm.";
        aiharm.InjuryDurationInHours = 1344000f;
        aiharm.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        aiharm.Unique = true;
        aiharm.PairName = "Amputated arms";
        aiharm.PairsWith = "Amputated left arm";
        aiharm.NegatesInjuries.Add("Broken right arm");
        aiharm.NegatesInjuries.Add("Broken right hand");
        aiharm.NegatesInjuries.Add("Amputated right hand");
        aiharm.InjuryEffects.Add(new Injury.InjuryEffect(aiharm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        aiharm.InjuryEffects.Add(new Injury.InjuryEffect(aiharm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        aiharm.InjuryEffects.Add(new Injury.InjuryEffect(aiharm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(aiharm);

        Injury ailarm = new Injury();
        ailarm.Name = "Amputated left arm";
        ailarm.Description = "An amputated arm.";
        ailarm.InjuryDurationInHours = 1344000f;
        ailarm.InjuryMagnitude = Injury.InjuryMagnitudes.Fatal;
        ailarm.Unique = true;
        ailarm.PairName = "Amputated arms";
        ailarm.PairsWith = "Amputated right arm";
        ailarm.NegatesInjuries.Add("Broken left arm");
        ailarm.NegatesInjuries.Add("Broken left hand");
        ailarm.NegatesInjuries.Add("Amputated left hand");
        ailarm.InjuryEffects.Add(new Injury.InjuryEffect(ailarm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        ailarm.InjuryEffects.Add(new Injury.InjuryEffect(ailarm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        ailarm.InjuryEffects.Add(new Injury.InjuryEffect(ailarm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.5f, -1, false));
        injuries.Add(ailarm);

        Injury brleg = new Injury();
        brleg.Name = "Broken left leg";
        brleg.Description = "A broken leg.";
        brleg.InjuryDurationInHours = 24f * 42f;
        brleg.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brleg.Unique = true;
        brleg.PairName = "Broken legs";
        brleg.PairsWith = "Broken right leg";
        brleg.ZombieInfectionChance = 2;
        brleg.InjuryEffects.Add(new Injury.InjuryEffect(brleg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.45f, -1, true));
        brleg.InjuryEffects.Add(new Injury.InjuryEffect(brleg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brleg);

        Injury breg = new Injury();
        breg.Name = "Broken right leg";
        breg.Description = "A broken leg.";
        breg.InjuryDurationInHours = 24f * 42f;
        breg.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        breg.Unique = true;
        breg.PairName = "Broken legs";
        breg.PairsWith = "Broken left leg";
        breg.ZombieInfectionChance = 2;
        breg.InjuryEffects.Add(new Injury.InjuryEffect(breg, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.45f, -1, true));
        breg.InjuryEffects.Add(new Injury.InjuryEffect(breg, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(breg);

        Injury brleg2 = new Injury();
        brleg2.Name = "Broken left ankle";
        brleg2.Description = "A broken ankle.";
        brleg2.InjuryDurationInHours = 24f * 42f;
        brleg2.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brleg2.Unique = true;
        brleg2.PairName = "Broken ankles";
        brleg2.PairsWith = "Broken right ankle";
        brleg2.ZombieInfectionChance = 2;
        brleg2.InjuryEffects.Add(new Injury.InjuryEffect(brleg2, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.25f, -1, true));
        brleg2.InjuryEffects.Add(new Injury.InjuryEffect(brleg2, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.15f, -1, true));
        injuries.Add(brleg2);

        Injury breg2 = new Injury();
        breg2.Name = "Broken right ankle";
        breg2.Description = "A broken ankle.";
        breg2.InjuryDurationInHours = 24f * 42f;
        breg2.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        breg2.Unique = true;
        breg2.PairName = "Broken ankles";
        breg2.PairsWith = "Broken left ankle";
        breg2.ZombieInfectionChance = 2;
        breg2.InjuryEffects.Add(new Injury.InjuryEffect(breg2, Injury.InjuryEffect.InjuryEffectTypes.MovementModifier, 0.25f, -1, true));
        breg2.InjuryEffects.Add(new Injury.InjuryEffect(breg2, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.15f, -1, true));
        injuries.Add(breg2);

        Injury brharm2 = new Injury();
        brharm2.Name = "Broken left hand";
        brharm2.Description = "A broken hand.";
        brharm2.InjuryDurationInHours = 24f * 42f;
        brharm2.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brharm2.Unique = true;
        brharm2.PairName = "Broken hands";
        brharm2.PairsWith = "Broken right hand";
        brharm2.ZombieInfectionChance = 2;
        brharm2.InjuryEffects.Add(new Injury.InjuryEffect(brharm2, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.2f, -1, true));
        brharm2.InjuryEffects.Add(new Injury.InjuryEffect(brharm2, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.4f, -1, true));
        brharm2.InjuryEffects.Add(new Injury.InjuryEffect(brharm2, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.2f, -1, true));
        injuries.Add(brharm2);

        Injury brhreg2 = new Injury();
        brhreg2.Name = "Broken right hand";
        brhreg2.Description = "A broken hand.";
        brhreg2.InjuryDurationInHours = 24f * 42f;
        brhreg2.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        brhreg2.Unique = true;
        brhreg2.PairName = "Broken hands";
        brhreg2.PairsWith = "Broken left hand";
        brhreg2.ZombieInfectionChance = 2;
        brhreg2.InjuryEffects.Add(new Injury.InjuryEffect(brhreg2, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.2f, -1, true));
        brhreg2.InjuryEffects.Add(new Injury.InjuryEffect(brhreg2, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.4f, -1, true));
        brhreg2.InjuryEffects.Add(new Injury.InjuryEffect(brhreg2, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.2f, -1, true));
        injuries.Add(brhreg2);

        Injury brharm = new Injury();
        brharm.Name = "Broken left arm";
        brharm.Description = "A broken arm.";
        brharm.InjuryDurationInHours = 24f * 56;
        brharm.InjuryMagnitude = Injury.InjuryMagnitudes.Critical;
        brharm.Unique = true;
        brharm.PairName = "Broken arms";
        brharm.PairsWith = "Broken right arm";
        brharm.ZombieInfectionChance = 5;
        brharm.InjuryEffects.Add(new Injury.InjuryEffect(brharm, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        brharm.InjuryEffects.Add(new Injury.InjuryEffect(brharm, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        brharm.InjuryEffects.Add(new Injury.InjuryEffect(brharm, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brharm);

        Injury brharm2_1 = new Injury();
        brharm2_1.Name = "Broken right arm";
        brharm2_1.Description = "A broken arm.";
        brharm2_1.InjuryDurationInHours = 24f * 56;
        brharm2_1.InjuryMagnitude = Injury.InjuryMagnitudes.Critical;
        brharm2_1.Unique = true;
        brharm2_1.PairName = "Broken arms";
        brharm2_1.PairsWith = "Broken left arm";
        brharm2_1.ZombieInfectionChance = 5;
        brharm2_1.InjuryEffects.Add(new Injury.InjuryEffect(brharm2_1, Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier, 0.5f, -1, true));
        brharm2_1.InjuryEffects.Add(new Injury.InjuryEffect(brharm2_1, Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier, 0.5f, -1, true));
        brharm2_1.InjuryEffects.Add(new Injury.InjuryEffect(brharm2_1, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.3f, -1, true));
        injuries.Add(brharm2_1);

        Injury lacerations = new Injury();
        lacerations.Name = "Lacerations";
        lacerations.Description = "Small cuts and tears.";
        lacerations.InjuryDurationInHours = 24f * 7f;
        lacerations.InjuryMagnitude = Injury.InjuryMagnitudes.Minor;
        lacerations.Unique = false;
        lacerations.ZombieInfectionChance = 25;
        lacerations.InjuryEffects.Add(new Injury.InjuryEffect(lacerations, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.1f, -1, true));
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

        Injury concussion = new Injury();
        concussion.Name = "Concussion";
        concussion.Description = "A concussion.";
        concussion.InjuryDurationInHours = 24f * 3f;
        concussion.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
        concussion.Unique = true;
        concussion.ZombieInfectionChance = 0;
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.WitsModifier, 0.25f, -1, true));
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.AcumenModifier, 0.25f, -1, true));
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.UnconsciousnessChance, 25f, -1, true));
        concussion.InjuryEffects.Add(new Injury.InjuryEffect(concussion, Injury.InjuryEffect.InjuryEffectTypes.InstantDeathChance, 5f, -1f, false, true, 100, new VariableInteger(8, 12), true));
        injuries.Add(concussion);

        Injury gunshot1 = new Injury();
        gunshot1.Name = "Minor gunshot wound";
        gunshot1.Description = "A gunshot wound.";
        gunshot1.InjuryDurationInHours = 24f * 7f;
        gunshot1.InjuryMagnitude = Injury.InjuryMagnitudes.Serious;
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
        gunshot3.InjuryEffects.Add(new Injury.InjuryEffect(gunshot3, Injury.InjuryEffect.InjuryEffectTypes.MaxStaminaModifier, 0.75f, -1, true));
        gunshot3.InjuryEffects.Add(new Injury.InjuryEffect(gunshot3, Injury.InjuryEffect.InjuryEffectTypes.ActivityModifier, 0.6f, -1, true));
        injuries.Add(gunshot3);
    }
}
