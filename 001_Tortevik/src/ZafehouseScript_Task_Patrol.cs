/*
 * Runs a patrol task that spots and may fight zombies next to the task's location, then reports
 * what happened in the diary. Initialise, Conditions, Status and the dynamic-variable methods set
 * up the task and its "patrol_strategy" choice, which stores "report" or "engage". On each
 * simulation tick, spot counts and battle results are saved in the location's CustomValues under
 * "!patrol_spot_result" and "!battle_results". On each turn tick, EnterPatrolReport reads and
 * clears those entries, may repair the fence, and writes one diary entry. A death in battle
 * triggers an extra report straight away.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;

internal class ZafehouseScript_Task_Patrol
{
    /// <summary>
    /// Lower and upper bounds for the fence level that TryAndRepairFence writes back after a
    /// repair.
    /// </summary>
    static int minFenceBuild = 1;
    static int maxFenceBuild = 5;
    /// <summary>
    /// Compared against the fence level divided by FortificationManager.completedFortLevel, not
    /// against the raw level.
    /// </summary>
    static float minFenceLevelForRepair = 0.75f; //Patrolling survivors will consider attempting repairs if the fence is relatively complete
    
    /// <summary>
    /// Fills the task definition through ref parameters. extraParameters must not already hold
    /// these three keys, because Dictionary.Add throws on a duplicate key.
    /// </summary>
    public static void Task_Patrol_Initialise(
        ref int tickInterval,
        ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements,
        ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements,
        ref bool isIdleTask,
        ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 10;

        personalityRequirements = new SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium);

        statisticsRequirements = new Survivor.SurvivorStatistics(1, 2, -1, 3, (Survivor)null);

        isIdleTask = false;
        extraParameters.Add("ConditionsText", "No special requirements.");
        extraParameters.Add("Gerund", "Patrolling outside");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
    }
    /// <summary>
    /// Checks the globally selected location rather than _t.Location, so the task is offered only
    /// while the selected location is Investigated.
    /// </summary>
    public static bool Task_Patrol_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        if (GameState.Locations.SelectedLocation.DiscoveryState == LocationManager.DiscoveryStates.Investigated)
        {
            return true;
        }
        return false;
    }
    /// <summary>
    /// The %patrol_strategy% placeholder uses the same name as the tag registered in
    /// Task_Patrol_DynamicVariable_Custom.
    /// </summary>
    public static string Task_Patrol_Status(ref Tortevik.TaskManager.Task _t)
    {
        return "Patrol outside and %patrol_strategy%.";
    }
    /// <summary>
    /// Registers the strategy variable. The default display text "report back" and the default
    /// object "report" must match one of the pairs added by DynamicVariablePopulator.
    /// </summary>
    public static void Task_Patrol_DynamicVariable_Custom(
        ref string tag,
        ref TaskManager.Task.DynamicOption handler,
        ref TaskManager.Task.DynamicOptionPopulator populator,
        ref string defaultValue,
        ref object defaultObject)
    {
        tag = "patrol_strategy";
        defaultValue = "report back";
        defaultObject = "report";

        populator = new TaskManager.Task.DynamicOptionPopulator(DynamicVariablePopulator);
        handler = new TaskManager.Task.DynamicOption(DynamicVariableHandler);
    }
    /// <summary>
    /// Keys are the display texts and values are the stored objects that OnSimulationTick compares
    /// against ("report" and "engage").
    /// </summary>
    public static void DynamicVariablePopulator(ref TaskManager.Task _t, ref Dictionary<string, object> options)
    {
        options.Add("report back", "report");
        options.Add("attack zombies", "engage");
    }
    /// <summary>
    /// Turns the stored object back into its display text. Any value other than "report", including
    /// "engage", shows as "attack zombies". The cast requires the stored object to be a string.
    /// </summary>
    public static void DynamicVariableHandler(ref TaskManager.Task _t, ref object data, ref string newValue)
    {
        string value = (string)data;

        if (value == "report")
        {
            value = "report back";
        }
        else
        {
            value = "attack zombies";
        }
        newValue = value;
    }
    /// <summary>
    /// Runs the patrol report with turn_check set, so an empty or fully dead patrol only drains the
    /// stored results. It then always writes a second high-priority entry with relationship
    /// changes.
    /// </summary>
    public static void Task_Patrol_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
        EnterPatrolReport(_t, true);

        EntryBuilder narrative = new EntryBuilder(_t.Location);
        narrative.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        narrative.WriteToDiary(DiaryEntry.DiaryEntryPriorities.High);
    }
    /// <summary>
    /// Returns false on every path. Spotting happens whenever zombies are adjacent, but fighting
    /// depends on the strategy and the conscience roll below.
    /// </summary>
    public static bool Task_Patrol_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        var zombies = _t.Location.GetAdjacentZombies();

        if (zombies.Count == 0)
        {
            return false;
        }

        //Check for zombies. These patrolling survivors are doing it properly
        //Participants passively spot all zombies in adjacent tiles
        int new_spot_count = PatrolSpotCheck(_t, _t.AssignedSurvivors);
        SetPatrolSpotResult(_t, new_spot_count);

        string strategy = _t.GetDynamicVariableObject<string>("patrol_strategy");
        bool conscience_fight_override = false;
        bool will_engage = false;

        //If conscience override procs, all survivors will attack zombies
        foreach (Survivor s in _t.AssignedSurvivors)
        {
            var calc = new TaskCalculator(_t, base_diff: 90f, max_diff: 95f);
            calc.AddSurvivorEffectivenessBonus(s);
            calc.AddRelationshipPenalty(0.5f);

            if (GameState.Time.IsDay)
            {
                if (strategy == "report")
                {
                    // Only the two known strategies receive a daytime modifier. At night, and for
                    // any other strategy value, the calculator uses just the survivor and
                    // relationship terms.
                    calc.AddCustomModifier("Daytime penalty for reporter", 1.2f);
                }
                else if (strategy == "engage")
                {
                    calc.AddCustomModifier("Daytime bonus for attack patrol", 0.8f);
                }
            }

            conscience_fight_override = calc.Roll();

            if (conscience_fight_override)
            {
                break;
            }
        }

        // Decision table: a successful roll with "report" returns without fighting, and with
        // "engage" fights. A failed roll with "report" fights, and with "engage" returns. Any
        // other strategy value leaves will_engage false.
        if (conscience_fight_override)
        {
            if (strategy == "report")
            {
                return false; //They realised they were being irrational when they got back, go back to normal activities
            }
            else if (strategy == "engage")
            {
                will_engage = true;
            }
        }
        else
        { //RIP
            if (strategy == "report")
            {
                will_engage = true; //Paralysis, lad
            }
            else if (strategy == "engage")
            {
                return false; //Well that was cowardly - just revert to doing things properly
            }
        }

        if (will_engage)
        {
            // The loop always breaks after its first pass. At most one battle happens per tick,
            // and PatrolCombat widens it to every zombie around that first target. ToList copies
            // the collection before iterating.
            foreach (Zombie z_target in zombies.ToList())
            {
                BattleManager.BattleResult patrol_result = PatrolCombat(_t, z_target);
                SetBattleResult(_t, patrol_result);

                if (patrol_result.SurvivorsKilled.Count > 0)
                {
                    // The report is written before the survivors are cleared, so the battle
                    // narrative still sees the assigned survivors.
                    EnterPatrolReport(_t); //Write a report in the timeline, regardless of turn timings
                    _t.AssignedSurvivors.Clear();
                }
                
                break;
            }
        }

        // This also runs right after the clear above. By then, the earlier report call has already
        // removed the stored battle list and reset the spot counter.
        if (_t.AssignedSurvivors.Count == 0)
        {
            EnterPatrolReport(_t); //Write a report in the timeline, regardless of turn timings
        }

        return false;
    }
    public static void Task_Patrol_OnFirstRun(ref Tortevik.TaskManager.Task _t)
    {
        return;
    }
    /// <summary>
    /// Fights every zombie in the target's town bit and the bits next to it, not only the chosen
    /// zombie. The static cause-of-death string must be set before the simulation runs so that
    /// deaths get this label.
    /// </summary>
    static BattleManager.BattleResult PatrolCombat(TaskManager.Task _t, Zombie z)
    {
        var adjacent_zombies = new ZombieManager.ZombieCollection();
        adjacent_zombies.AddRange(z.CurrentTownBit.GetAllZombiesInBitAndAdjacentBits());

        BattleManager.ImpromptuBattleCauseOfDeath = "Task | Killed while on patrol";
        var result = BattleManager.DoImpromptuBattleSimulation(_t.AssignedSurvivors, adjacent_zombies, _t.Location);
        
        // Cleanup uses the same assigned-survivor collection that fought, so it must run before
        // anything clears AssignedSurvivors.
        BattleManager.CleanUpAfterImpromptuBattle(_t.AssignedSurvivors, false); //Remove items from survivors - losing if unsuccessful, returning if successful
        
        return result;
    }
    static bool AssignWeapons(TaskManager.Task _t, Survivor s, string weapon_property)
    {
        return false;
    }
    /// <summary>
    /// Builds the narrative for one combined battle result and applies experience as a side effect.
    /// With "report", assigned survivors lose 0.2; otherwise they gain 0.1. A win gives location
    /// survivors 0.1. Every location survivor loses 1 per death. Returns null when no survivor
    /// remains to describe. With "report", any survivor still alive also ends the patrol by
    /// clearing AssignedSurvivors.
    /// </summary>
    static string GetBattleNarrativeText(TaskManager.Task _t, BattleManager.BattleResult br)
    {
        string outputText = null;

        string strategy = _t.GetDynamicVariableObject<string>("patrol_strategy");
        var bnr = new BattleManager.BattleNarrativeParser(br, _t.Location);

        var battle_survivors = new SurvivorManager.SurvivorCollection();
        battle_survivors.AddRange(br.SurvivorsAlive);
        battle_survivors.AddRange(br.SurvivorsKilled);

        //Might show up as alive on the battle result, but possibly died during the narrative phase
        foreach (Survivor sx in br.SurvivorsAlive)
        {
            if (sx.Dead)
            {
                battle_survivors.Remove(sx);
            }
        }

        if (battle_survivors.Count == 0)
        {
            return null;
        }

        CombatHelpers.PlayBattleAudio(br, bnr, battle_survivors, _t.Location);

        //Frame for zombie casualties
        int num_zombies = bnr.GetTotalZombiesInvolved();
        // Zero or one zombie both read "a zombie". Only counts above one use the spelled-out
        // number.
        string num_zombies_string = "a zombie";

        if (num_zombies > 1)
        {
            num_zombies_string = Utility.ToWord(num_zombies).ToLower() + " zombies";
        }

        if (strategy == "report")
        {
            outputText = battle_survivors.ToString() + " " + battle_survivors.WasWere().ToLower() + " attacked by " + num_zombies_string + " while on patrol. ";
            _t.AssignedSurvivors.ApplyNegativeExperience(0.2f, _t);
        }
        else
        {
            outputText = outputText + battle_survivors.ToString() + " attacked " + num_zombies_string + " while on patrol. ";
            _t.AssignedSurvivors.ApplyPositiveExperience(0.1f, _t);
        }

        if (br.SurvivorsWon == false)
        {
            string them_word = "them";

            if (battle_survivors.Count == 1)
            {
                them_word = battle_survivors[0].HimHer();
            }

            outputText += "\n\nThat was the last we saw of " + them_word.ToLower() + ". ";
        }
        else
        {
            var subject = "They";

            if (battle_survivors.Count == 1)
            {
                subject = battle_survivors[0].HeShe();
            }

            // Example: 1 involved gives "it". With 5 involved and 5 killed, nothing remains, so
            // "them" stays. With 5 involved and 1 killed, the text is "one of them". With 5
            // involved and 3 killed, 2 remain, giving "some of them". With 2 involved, any
            // remainder gives "one of them".
            var victims_phrase = "them";

            if (num_zombies == 1)
            {
                victims_phrase = "it";
            }
            else if (num_zombies - bnr.GetTotalZombiesKilled() > 0)
            {
                int last_one_alive = num_zombies - bnr.GetTotalZombiesKilled();

                if (num_zombies == 2)
                {
                    victims_phrase = "one of them";
                }
                else if (num_zombies > 2 && bnr.GetTotalZombiesKilled() == 1)
                {
                    victims_phrase = "one of them";
                }
                else if (num_zombies > 2 && bnr.GetTotalZombiesKilled() > 1 && last_one_alive == 1)
                {
                    victims_phrase = "some of them";
                }
                else if (num_zombies > 2 && bnr.GetTotalZombiesKilled() > 1 && last_one_alive > 1)
                {
                    victims_phrase = "some of them";
                }
            }

            outputText = outputText + subject + " took care of " + victims_phrase + ". ";

            //Frame with statements about the killing blows
            outputText += GetKillingBlowsString(bnr, battle_survivors);
            _t.Location.Survivors.ApplyPositiveExperience(0.1f, _t); //Location XP is for patrol success, even if the strategy wasn't to find and kill

            if (br.SurvivorsKilled.Count > 0)
            {
                outputText += "\n\nUnfortunately, " + br.SurvivorsKilled.ToString() + " didn't come back. ";
            }
        }

        // Scales with deaths. Two survivors killed apply a negative experience of 2 to everyone at
        // the location.
        _t.Location.Survivors.ApplyNegativeExperience(1 * br.SurvivorsKilled.Count, _t);

        //Tell on the survivors who survived the battle
        var alive_survivors = new SurvivorCollection();

        foreach (Survivor s in battle_survivors)
        {
            if (!s.Dead)
            {
                alive_survivors.Add(s);
            }
        }

        // Injuries are listed for the battle result's alive list, not for the alive_survivors list
        // built just above.
        string injuryText = GetLatestInjuriesString(br, bnr, br.SurvivorsAlive);

        if (injuryText != null && injuryText != "")
        {
            outputText += injuryText;
        }

        // A reporting patrol that survives an attack stops. Clearing AssignedSurvivors here also
        // changes what later text in the same report sees.
        if (strategy == "report" && alive_survivors.Count > 0)
        {
            string possessive = "their";

            if (alive_survivors.Count == 1)
            {
                possessive = alive_survivors[0].HisHer();
            }

            outputText += "\n\n" + alive_survivors.ToString() + " stopped " + possessive.ToLower() + " patrol because of the attack. ";
            _t.AssignedSurvivors.Clear();
        }

        return outputText;
    }
    /// <summary>
    /// Uses two phrasings. With more than one kill, it makes one summary sentence about weapons.
    /// With zero or one kill, it describes each survivor's single killing blow by limb and
    /// favourite weapon.
    /// </summary>
    static string GetKillingBlowsString(BattleManager.BattleNarrativeParser bnr, SurvivorManager.SurvivorCollection s_s)
    {
        if (bnr.GetTotalZombiesKilled() > 1)
        {
            int num_zombies_killed = bnr.GetTotalZombiesKilled();
            var weapons_used = new Tortevik.ItemManager.ItemCollection();

            foreach (Survivor s in s_s)
            {
                var kill_blows = bnr.ListKillingZombieBlowsBySurvivor(s);
                
                // Both branches break, so only each survivor's first killing blow is checked. Its
                // weapon is kept only if no earlier survivor already used it.
                foreach (BattleManager.BattleNarrativeParser.KillingBlow blow in kill_blows)
                {
                    if (weapons_used.Contains(blow.WeaponUsed))
                    {
                        break;
                    }

                    weapons_used.Add(blow.WeaponUsed);
                    break;
                }
            }

            string count_word = Utility.ToWord(num_zombies_killed).ToLower();

            // Example: 4 involved and 4 killed gives "all". 4 involved and 2 killed uses the
            // spelled-out "2".
            if (num_zombies_killed == bnr.GetTotalZombiesInvolved())
            {
                count_word = "all";
            }

            string weapons_string = null;
            string possessive = "their";
            if (s_s.Count == 1)
            {
                possessive = s_s[0].HisHer().ToLower();
            }

            // No recorded weapon, or a single fist weapon, reads as bare hands. Any mix that
            // includes fists is listed by ToGroupedString instead.
            if (weapons_used.Count == 0 || (weapons_used.Count == 1 && weapons_used[0].IsFistWeapon))
            {
                weapons_string = "With " + possessive +" bare hands, ";
            }
            else {
                weapons_string = "Using " + weapons_used.ToGroupedString().ToLower() + ", ";
            }

            weapons_string += s_s.HeSheThey().ToLower() + " struck down " + count_word + " of them. ";
            return weapons_string;
        }

        var kill_phrases = new List<string>();
        int num_zombies = bnr.GetTotalZombiesInvolved();
        string zombie_ref = "a zombie";

        if (num_zombies == 1)
        {
            zombie_ref = "the zombie";
        }

        foreach (Survivor s in s_s)
        {
            var limbs_hit = new List<string>();
            var kill_blows = bnr.ListKillingZombieBlowsBySurvivor(s);

            foreach (var blow in kill_blows)
            {
                limbs_hit.Add(blow.LimbHit.Name.ToLower());
            }

            string subject = s.Name;

            if (s_s.Count == 1)
            {
                subject = s.HeShe();
            }

            // Only survivors with exactly one killing blow get a phrase. Others contribute
            // nothing, and if no phrase is built, no "killing" suffix is added.
            if (limbs_hit.Count == 1)
            {
                kill_phrases.Add(subject + " struck " + zombie_ref + " in its " + HelperFunctions.GetStringSeq(limbs_hit) + " with a " + bnr.GetSurvivorMostPopularWeapon(s).Name.ToLower());
            }
        }

        string outputText = HelperFunctions.GetStringSeq(kill_phrases);

        if (kill_phrases.Count == 1)
        {
            outputText += ", killing it instantly. ";
        }
        else if (kill_phrases.Count > 1)
        {
            outputText += ", killing them instantly. ";
        }
        
        return outputText;
    }
    /// <summary>
    /// Gathers each survivor's injury descriptions from zombie attacks and turns them into one
    /// sentence per injured survivor. Returns null when nobody has an injury to report.
    /// </summary>
    static string GetLatestInjuriesString(
        BattleManager.BattleResult br,
        BattleManager.BattleNarrativeParser bnr,
        SurvivorManager.SurvivorCollection s_s)
    {
        string outputText = null;

        foreach (Survivor s in s_s)
        {
            var injuries_received = new List<string>();

            if (br.SurvivorBattleResults.ContainsKey(s) && br.SurvivorBattleResults[s].AttacksFromZombiesResults.Count > 0)
            {
                foreach (Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
                {
                    if (dr.Injuries.Count > 0)
                    {
                        foreach (SurvivorManager.Injury injury in dr.Injuries)
                        {
                            // Descriptions are normalised by trimming trailing periods and
                            // lowercasing before the duplicate check. "Broken arm." and "broken
                            // arm" therefore appear once, and null, empty or single-space
                            // descriptions are skipped.
                            if (injury.Description != null && injury.Description != "" && injury.Description != " " && !injuries_received.Contains(injury.Description.TrimEnd('.').ToLower()))
                            {
                                injuries_received.Add(injury.Description.TrimEnd('.').ToLower());
                            }
                        }
                    }
                }
            }

            string injuryString = null;

            if (injuries_received.Count > 0)
            {
                injuryString = HelperFunctions.GetStringSeq(injuries_received);
                // Appending to a null string in C# treats it as empty, so the first sentence needs
                // no special start.
                outputText += s.Name + " received " + injuryString + ". ";
            }
        }

        return outputText;
    }
    /// <summary>
    /// Every survivor rolls once against every unspotted adjacent zombie. The count is of
    /// successful rolls, so two survivors who both spot the same zombie add 2.
    /// </summary>
    static int PatrolSpotCheck(TaskManager.Task _t, SurvivorCollection s_s)
    {
        var adjacent_zombies = _t.Location.GetAdjacentZombies(Location.ZombieFilters.Unspotted);
        int new_spot_count = 0;

        if (adjacent_zombies.Count == 0)
        {
            return new_spot_count;
        }

        foreach (Survivor s in s_s)
        {
            foreach (Zombie z in adjacent_zombies)
            {
                var calc = new TaskCalculator(_t, base_diff: 25f, max_diff: 95f);

                calc.AddSurvivorEffectivenessBonus(s);

                //Tell on survivors who resort to using tools to do their job. They need the tools to boost their effectiveness
                calc.AddSurvivorToolBonus(s, "SpotBonus");
                calc.AddRelationshipPenalty(0.5f);

                if (calc.Roll())
                {
                    z.Spot();
                    new_spot_count++;
                }
            }
        }

        return new_spot_count;
    }
    /// <summary>
    /// The key is created with 0 even when nothing was spotted, so the report later finds 0 and
    /// returns null. Experience is given only when at least one new spot occurred.
    /// </summary>
    static void SetPatrolSpotResult(TaskManager.Task _t, int new_spots)
    {
        if (!_t.Location.CustomValues.ContainsKey("!patrol_spot_result"))
        { //Initialise if key is missing
            _t.Location.CustomValues.Add("!patrol_spot_result", 0);
        }

        if (new_spots > 0)
        {
            int all_spots = (int)_t.Location.CustomValues["!patrol_spot_result"];
            _t.Location.CustomValues["!patrol_spot_result"] = all_spots + new_spots;
            _t.AssignedSurvivors.ApplyPositiveExperience(0.1f, _t);
        }
    }
    /// <summary>
    /// Reads the spot counter and resets it to 0, so each spot is reported once. A missing key or a
    /// zero count gives null.
    /// </summary>
    static string GetPatrolSpotResult(TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!patrol_spot_result"))
        {
            return null;
        }

        int total_spots = (int)_t.Location.CustomValues["!patrol_spot_result"];
        string spotted_phrase = "A zombie";

        if (total_spots == 0)
        {
            return null;
        }
        else if (total_spots > 1)
        {
            spotted_phrase = Utility.ToWord(total_spots) + " zombies";
        }

        string outputText = _t.AssignedSurvivors.ToString() + " spotted " + spotted_phrase.ToLower() + " ";
        string whose = "their";

        if (_t.AssignedSurvivors.Count == 1)
        {
            whose = _t.AssignedSurvivors[0].HisHer().ToLower();
        }
        else if (_t.AssignedSurvivors.Count == 0)
        {
            whose = "the last";
            outputText = spotted_phrase + " were spotted ";
        }
        outputText += "during " + whose + " patrol. ";

        // Counts the spotted adjacent zombies at the time of writing, which can differ from the
        // accumulated total above.
        outputText += "Right now we can see " + Utility.ToWord(_t.Location.GetAdjacentZombies(Location.ZombieFilters.Spotted).Count).ToLower() + ". ";

        _t.Location.CustomValues["!patrol_spot_result"] = 0; //Reset counter

        return outputText;
    }
    /// <summary>
    /// Appends to a list kept under the location's CustomValues. Several battles between reports
    /// pile up here until GetBattleResult combines them.
    /// </summary>
    static void SetBattleResult(TaskManager.Task _t, BattleManager.BattleResult br)
    {
        if (!_t.Location.CustomValues.ContainsKey("!battle_results"))
        { //Initialise if key is missing
            _t.Location.CustomValues.Add("!battle_results", new List<BattleManager.BattleResult>());
        }

        var existing_battles = (List<BattleManager.BattleResult>)_t.Location.CustomValues["!battle_results"];
        existing_battles.Add(br);

        _t.Location.CustomValues["!battle_results"] = existing_battles;
    }
    /// <summary>
    /// Merges every stored battle into one result, so a single narrative covers all fights since
    /// the last report. The key is removed afterwards, so a repeat call returns null.
    /// </summary>
    static string GetBattleResult(TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!battle_results"))
        {
            return null;
        }

        var all_battles = (List<BattleManager.BattleResult>)_t.Location.CustomValues["!battle_results"];

        var combined_result = BattleManager.CombineBattleResults(all_battles);
        var narrative_text = GetBattleNarrativeText(_t, combined_result);

        _t.Location.CustomValues.Remove("!battle_results"); //Remove key so we don't report the same battle twice
        return narrative_text;
    }
    /// <summary>
    /// Returns an empty string rather than null whenever no repair happens, and may raise the fence
    /// level as a side effect.
    /// </summary>
    static string TryAndRepairFence(TaskManager.Task _t)
    {
        if (_t.Location.ActiveTasks.Where(t => t.Name == "BuildFortifications").Count() > 0)
        {
            return ""; //Do not repair. Location has a fort-building task going on
        }

        //Survivors only try to repair the fence if it's at least 75% built
        int existing_fence_level = FortificationManager.GetFortificationTypeLevel(_t.Location, FortificationManager.FortificationTypes.FENCE);

        // Both values are cast to float first, so the ratio is not cut down by integer division.
        if (((float) existing_fence_level / (float)FortificationManager.completedFortLevel) < minFenceLevelForRepair)
        {
            return ""; //Fence not relatively complete - do not repair
        }

        //Ignore all customisation for this survivor, assuming nobody else would be able to do a better repair job
        var fortBuildTask = TaskManager.TaskDatabase["BuildFortifications"].Clone();

        //Find the survivors who could be trusted to do some repairs
        float effective_weight = _t.AssignedSurvivors.Select(s => TaskManager.CalculateSurvivorEffectivenessForTask(fortBuildTask, s)).DefaultIfEmpty(1).Average();

        //We should determine whether they actually have the chance to repair something on their fortification patrols
        if (GameManager.Random.NextDouble() < (effective_weight / 10)) //Divide by 10 to get a 40% chance max, if effective weight is 4
        {
            // Random.Next excludes its upper bound. For an effective weight of 3.2, the chance is
            // 0.32 and Next(1, 4) adds 1 to 3 levels. When the ceiling equals 1, Next(1, 1)
            // returns 1.
            int new_level = existing_fence_level + GameManager.Random.Next(1, (int)Math.Ceiling(effective_weight));
            new_level = new_level.Clamp(minFenceBuild, maxFenceBuild); //Max 5. But don't let survivors repairs a fully-wooden fort to a stone level

            FortificationManager.SetFortificationTypeLevel(_t.Location, FortificationManager.FortificationTypes.FENCE, new_level);
            return _t.AssignedSurvivors.ToString() + " performed some minor repairs to the fence while patrolling. ";
        }
        else
        {
            //Do nothing.
            return "";
        }
    }
    /// <summary>
    /// With turn_check, a patrol with no living survivors only drains the stored battle and spot
    /// results and writes nothing. Otherwise it writes one entry with fence text, followed by
    /// either the battle narrative or the spot text.
    /// </summary>
    static void EnterPatrolReport(TaskManager.Task _t, bool turn_check = false)
    {
        if (turn_check) { //Runs every turn, in this case. Check for valid scenarios to run and return early if we're in one
            if (_t.AssignedSurvivors.Count == 0 || _t.AssignedSurvivors.Where(s => !s.Dead).Count() == 0)
            {
                GetBattleResult(_t); //Clear out the battle result, if any
                GetPatrolSpotResult(_t);
                return;
            }
        }

        EntryBuilder narrative = new EntryBuilder(_t.Location);
        // Fence repair runs before the battle narrative, because that narrative can clear
        // AssignedSurvivors.
        var fence_text = TryAndRepairFence(_t);
        narrative.AddString(fence_text);

        var battle_text = GetBattleResult(_t);
        // Always called, even when the battle text replaces it, so the spot counter is reset every
        // time a report is written.
        var spot_text = GetPatrolSpotResult(_t);

        if (battle_text == null)
        {
            narrative.AddString(spot_text);
        }
        else
        {
            narrative.AddString(battle_text);
        }

        narrative.WriteToDiary(DiaryEntry.DiaryEntryPriorities.High);
        return;
    }
}
