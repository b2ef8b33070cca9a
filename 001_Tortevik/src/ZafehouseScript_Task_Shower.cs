/*
 * Runs a showering task for the survivors at an investigated location with no zombies. The
 * conditions check passes once any survivor there is eligible. Each turn tick drops ineligible
 * assigned survivors and shares the location's visible "Shower" furniture and soap tools among the
 * rest. It then writes a diary entry, resets filth, grants soap bonuses, clears the assignments
 * and starts a location-wide cooldown. Eligibility depends on a "Clean and fresh" Vigour modifier,
 * a filth threshold and two location custom values that SetDelay writes and ShowerCooldownPassed
 * reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;
internal class ZafehouseScript_Task_Shower {
    public static void Task_Shower_Initialise(
        ref int tickInterval,
        ref SurvivorManager.SurvivorPersonality personalityRequirements,
        ref Survivor.SurvivorStatistics statisticsRequirements,
        ref bool isIdleTask,
        ref Dictionary<string, object> extraParameters
    ) {
        tickInterval = 60;
        personalityRequirements = new SurvivorManager.SurvivorPersonality(SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.None, SurvivorManager.SurvivorPersonality.RIASECPriority.High, SurvivorManager.SurvivorPersonality.RIASECPriority.Low);
        statisticsRequirements = new Survivor.SurvivorStatistics(1, 1, 1, 1, null);
        isIdleTask = true;
        extraParameters.Add("Gerund", "Showering");
        // ExertionLevel is stored as an enum value and Gerund as a string; whatever reads
        // extraParameters receives them as object.
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Tiny);
    }

    public static bool Task_Shower_Conditions(ref Task _t) {
        // Returns true at the first survivor who passes CanShower. Since the cooldown is per
        // location, an active cooldown makes every survivor fail.
        if (_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated && _t.Location.Survivors.Count > 0 && _t.Location.GetZombieCount() == 0) {
            foreach (Survivor s in _t.Location.Survivors) {
                if (CanShower(s, _t)) return true;
            }
        }

        return false;
    }

    public static string Task_Shower_Status(ref Task _t) {
        return "Shower.";
    }

    public static void Task_Shower_OnTurnTick(ref Task _t) {
        // Iterates over a copy so survivors can be removed from AssignedSurvivors inside the loop.
        foreach (Survivor s in _t.AssignedSurvivors.ToList()) {
            if (!CanShower(s, _t)) 
                _t.AssignedSurvivors.Remove(s);
        }
        // Returning here skips the diary entry and SetDelay, so no cooldown starts when nobody was
        // eligible.
        if (_t.AssignedSurvivors.Count == 0) return;

        // Both queries are deferred LINQ, so every Count(), First() or ToList() below
        // re-enumerates GetAllItems.
        var availableShowers = _t.Location.GetAllItems().Where(furniture => furniture.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious)
                                                        .Where(furniture => furniture.ItemTypes.Contains(Item.GameItemTypes.Furniture))
                                                        .Where(furniture => furniture.Name == "Shower");        
        var availableSoap     = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious)
                                                        .Where(tool => tool.ItemTypes.Contains(Item.GameItemTypes.Tool))
                                                        .Where(tool => tool.GetProperty<Item.ToolProperties>().ShowerBonus > 0);
        EntryBuilder eb = new EntryBuilder(_t.Location);
        
        // With one survivor, the first visible shower and first soap are used if present, and
        // filth is reset even with no shower.
        if (_t.AssignedSurvivors.Count == 1) {
            Survivor survivor = _t.AssignedSurvivors[0];
            Item shower = null;
            Item soap = null;

            if (availableShowers.Count() > 0) shower = availableShowers.First();
            if (availableSoap.Count() > 0) soap = availableSoap.First();

            // Appending to a null string with += treats null as empty, so str starts as just the
            // appended text.
            string str = null;

            if (shower != null) {
                str += $"{survivor.Name} washed {survivor.HimHer().ToLower()}self in the shower in the {shower.GetContainingRoom().Name.ToLower()}. ";
            } else {
                str += $"{survivor.Name} couldn't find a shower so {survivor.HeShe().ToLower()} splashed water on {survivor.HimHer().ToLower()}self. At least {survivor.HeShe().ToLower()}'s clean. ";
            }

            survivor.Filth = 0;

            if (soap != null) {
                str += $"{survivor.HeShe()} is grateful for the soap. ";
                ApplySoapMod(survivor);
            }

            eb.AddString(str);
        }
        else  {
            // Shuffling decides who gets the showers: the first survivors in the shuffled order
            // take one shower each.
            SurvivorCollection survivors = new SurvivorCollection(Survivors: _t.AssignedSurvivors.ToList().Shuffled());
            SurvivorCollection cleanSurvivors = new SurvivorCollection();
            SurvivorCollection usedSoap = new SurvivorCollection();

            for (int i = 0; i < availableShowers.Count() && survivors.Count > 0; i++) {
                cleanSurvivors.Add(survivors[0]);
                // The first min(showers, soap) shower users also get soap.
                if (i < availableSoap.Count()) usedSoap.Add(survivors[0]);
                survivors.Remove(survivors[0]);
            }

            // Leftover soap goes to survivors without a shower, in shuffled order. Example: 3
            // survivors, 1 shower, 2 soap gives the first a shower with soap, supply = 1, the
            // second soap only and the third nothing.
            int supply = availableSoap.Count() - usedSoap.Count;
            for (int i = 0; i < supply && i < survivors.Count; i++) {
                usedSoap.Add(survivors[i]);
            }

            // Only showerless survivors can land here; shower users without soap are not counted.
            SurvivorCollection noSoapSurvivors = new SurvivorCollection();
            foreach (Survivor s in survivors) {
                if (!usedSoap.Contains(s)) noSoapSurvivors.Add(s);
            }


            if (cleanSurvivors.Count() > 0) {
                if (cleanSurvivors.Count() == 1) {
                    string str = null;
                    // A single clean survivor implies at least one shower exists, so index 0 is
                    // present.
                    Item shower = availableShowers.ToList()[0];
                    if (usedSoap.Contains(cleanSurvivors[0])) {
                        str += $"{cleanSurvivors[0].Name} quickly grabbed some soap and jumped into the shower in the {shower.GetContainingRoom().Name.ToLower()}. {cleanSurvivors[0].HeShe()} feels clean and fresh. ";
                    } else {
                        str += $"{cleanSurvivors[0].Name} jumped into the shower in the {shower.GetContainingRoom().Name.ToLower()}. Unfortunately, there was no soap available. ";
                    }
                    eb.AddString(str);
                } 
                else if (cleanSurvivors.Count() > 1) {
                    string str = null;
                    str += $"{cleanSurvivors.ToString()} jumped into the available showers. ";
                    if (cleanSurvivors.Count() == usedSoap.Count()) {
                        str += "They all managed to grab a bar of soap. ";
                    } else if (usedSoap.Count() > 0) {
                        str += $"{usedSoap.ToString()} managed to grab {(usedSoap.Count() == 1 ? "a bar of soap" : "a bar soap each")}. ";
                    }
                    eb.AddString(str);
                }
            }

            // After the first loop, survivors holds only those who got no shower.
            if (survivors.Count() > 0) {
                string str = null;
                str += $"{survivors.ToString()} could not find a shower so {survivors.HeSheThey().ToLower()} had to settle for splashing water on {(survivors.Count == 1 ? survivors[0].HimHer().ToLower() + "self" : "themselves")}. ";
                if (cleanSurvivors.Count > 0) {
                    str += $"{survivors.HeIsSheIsTheyAre()} annoyed at {cleanSurvivors.ToString()} for taking the {(cleanSurvivors.Count == 1 ? "shower" : "showers")}. ";
                }
                if (noSoapSurvivors.Count > 0) {
                    str += $"{noSoapSurvivors.ToString()} {noSoapSurvivors.IsAre().ToLower()} also frustrated that {noSoapSurvivors.HeSheThey().ToLower()} didn't find any soap to wash with. ";
                } else {
                    // Reached when every showerless survivor received leftover soap.
                    str += $"At least {survivors.HeSheThey().ToLower()} found some soap. ";
                }
                eb.AddString(str);
            }

            // Each showerless/shower pair gets 1 negative experience, plus 1 more if the
            // showerless one lacked soap and the shower user had it. Example: one soapless
            // survivor against two soaped shower users gives 4 applications in total.
            foreach (Survivor s in survivors) {
                foreach (Survivor s2 in cleanSurvivors) {
                    SurvivorCollection grp = new SurvivorCollection() { s, s2 };
                    grp.ApplyNegativeExperience(1f);

                    if (noSoapSurvivors.Contains(s) && usedSoap.Contains(s2)) grp.ApplyNegativeExperience(1f);
                }
            }

            // Every assigned survivor is cleaned, with or without a shower. Only soap users get
            // the modifier that CanShower checks.
            foreach (Survivor s in _t.AssignedSurvivors) {
                s.Filth = 0;
                if (usedSoap.Contains(s)) ApplySoapMod(s);
            }
        }

        // The diary is written once for the whole group. Clearing the assignments and calling
        // SetDelay starts the location cooldown that CanShower enforces for everyone there.
        eb.WriteToDiary();
        _t.AssignedSurvivors.Clear();
        SetDelay(_t);
    }

    public static bool Task_Shower_OnSimulationTick(ref Task _t) {
        // Always returns false; the work happens on the turn tick.
        return false;
    }

    public static void Task_Shower_OnFirstRun(ref Task _t) {
    }

    /// <summary>
    /// Adds ceil(base × mod) to both Vigour and Acumen under the same "Clean and fresh" key with
    /// 180 as its second argument. Example: base 12 and mod 0.1 give 1.2, rounded up to 2.
    /// </summary>
    static void ApplySoapMod(Survivor s, float mod = 0.1f) {
        int mod_value = (int)Math.Ceiling(s.Statistics.Vigour.BaseValue * mod);
        s.Statistics.Vigour.AddModifier("Clean and fresh", 180, mod_value);

        int acuity_value = (int)Math.Ceiling(s.Statistics.Acumen.BaseValue * mod);
        s.Statistics.Acumen.AddModifier("Clean and fresh", 180, acuity_value);
    }

    /// <summary>
    /// Rejects survivors who still carry "Clean and fresh" on Vigour, locations still in cooldown,
    /// and filth below 24. Survivors who washed without soap get no modifier, so only the cooldown
    /// and filth hold them back.
    /// </summary>
    static bool CanShower(Survivor s, Task _t) {
        foreach (string mod in s.Statistics.Vigour.Modifiers.Keys) {
            if (mod == "Clean and fresh") return false;
        }

        if (!ShowerCooldownPassed(_t)) return false;

        if (s.Filth < 24) return false;
        return true;
    }

    static void SetDelay(Task _t, int delay = 4) {
         // The keys are created first so the indexer assignment below works on the first call.
         // Later calls just overwrite the values.
         if (!_t.Location.CustomValues.ContainsKey("!shower_delay")) _t.Location.CustomValues.Add("!shower_delay", 0);
         _t.Location.CustomValues["!shower_delay"] = delay;

         if (!_t.Location.CustomValues.ContainsKey("!last_shower_session")) _t.Location.CustomValues.Add("!last_shower_session", default(DateTime));
         // Records the current game time. ShowerCooldownPassed measures elapsed hours from this
         // value.
         _t.Location.CustomValues["!last_shower_session"] = GameState.Time.Now;
    }

    static bool ShowerCooldownPassed(Task _t) {
        // A location with no recorded session has no cooldown.
        if (!_t.Location.CustomValues.ContainsKey("!shower_delay"))     return true;
        if (!_t.Location.CustomValues.ContainsKey("!last_shower_session")) return true;

        // The casts rely on SetDelay having stored an int and a DateTime under these keys.
        int delayValue             = (int)_t.Location.CustomValues["!shower_delay"];
        DateTime lastShowerSession = (DateTime)_t.Location.CustomValues["!last_shower_session"];

        // The comparison is strictly greater: with delay 4, exactly 4.0 hours elapsed still blocks
        // and 4.01 passes.
        if ((GameState.Time.Now - lastShowerSession).TotalHours > delayValue) return true;

        return false;
    }
}
