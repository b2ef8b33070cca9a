using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.BattleManager;
using static Tortevik.BattleManager.BattleResult;
using static Tortevik.GameManager.Collections;
using static Tortevik.ItemManager;
using static Tortevik.ItemManager.Item;
using static Tortevik.LocationManager;
using static Tortevik.LocationManager.Location;
using static Tortevik.SurvivorManager;
using static Tortevik.SurvivorManager.Injury;
using static Tortevik.TaskManager;
using static Tortevik.ZombieManager;
/// <summary>
/// Helpers that turn battle results into narration, audio and follow-up effects.
/// </summary>
public class CombatHelpers
{
    /// <summary>
    /// Picks a random phrase describing how the given injury was inflicted on a survivor.
    /// </summary>
    public static string InjuryDescriber(string inj, Survivor s)
    {
        // The table is built on every call because several phrases embed the survivor's own
        // pronouns, taken from s.HimHer() or s.HisHer() at call time. The key must match an injury
        // name exactly, including case and the singular or plural form, e.g. "Contusions" rather
        // than "Contusion".
        Dictionary<string, string[]> injuries_dict = new Dictionary<string, string[]>
        {
            {"Laceration",
                new string[]
                    {
                    "lacerated",
                    "cut",
                    "gouged",
                    "slashed"
                    }
            },
            {"Lacerations",
                new string[]
                    {
                    "gored",
                    "mutilated"
                    }
            },
            {"Contusion",
                new string[]
                    {
                    "struck",
                    "thumped"
                    }
            },
            {"Contusions",
                new string[]
                    {
                    "crushed",
                    "trampled"
                    }
            },
            {"Concussion",
                new string[]
                    {
                    "bashed " + s.HimHer().ToLower() + " in the head"
                    }
            },
            {"Concussions",
                new string[]
                    {
                    "smashed " + s.HisHer().ToLower() + " skull in"
                    }
            },
            {"Broken left arm",
                new string[]
                    {
                    "broke an arm"
                    }
            },
            {"Broken right arm",
                new string[]
                    {
                    "broke an arm"
                    }
            },
            {"Broken arms",
                new string[]
                    {
                    "snapped " + s.HisHer().ToLower() + " arms"
                    }
            },
            {"Broken left leg",
                new string[]
                    {
                    "broke a leg"
                    }
            },
            {"Broken right leg",
                new string[]
                    {
                    "broke a leg"
                    }
            },
            {"Broken legs",
                new string[]
                    {
                    "snapped " + s.HisHer().ToLower() + " legs"
                    }
            },
            {"Broken left hand",
                new string[]
                    {
                    "smashed " + s.HisHer().ToLower() + " hand"
                    }
            },
            {"Broken right hand",
                new string[]
                    {
                    "smashed " + s.HisHer().ToLower() + " hand"
                    }
            },
            {"Broken hands",
                new string[]
                    {
                    "smashed " + s.HisHer().ToLower() + " hands"
                    }
            }
        };
        // A null name or a name with no entry, such as any ankle injury, yields null rather than a
        // phrase, so callers must handle a missing description.
        if (inj != null && injuries_dict.ContainsKey(inj))
        return injuries_dict[inj][GameManager.Random.Next(injuries_dict[inj].Length - 1)];
        else
        {
            return null;
        }
    }

    /// <summary>
    /// Determines how many zombies die before combat when patrollers are sent out during a fight or active defense.
    /// </summary>
    public static string PreBattleThinRanksByPatrol (Task active_patrol_task)
    {
        // Collects the figures of this pass and writes them to the debugger once the kills are
        // applied.
        DebugHelper dh = new DebugHelper("PreBattleThinRanksByPatrol");

        var patrol_s = active_patrol_task.AssignedSurvivors;
        var location = active_patrol_task.Location;
        // The cap on free kills is one per started group of ten spotted zombies: 23 spotted gives
        // ceil(2.3) = 3, 10 gives 1, and none gives 0, which means nothing is killed however many
        // rolls succeed.
        var z_s_obvious = (int)System.Math.Ceiling(location.GetAdjacentZombies(Location.ZombieFilters.Spotted).Count / 10.0f);  //1 free kill per 10 obvious zombies tops

        int total_hits = 0;
        int misses = 0;

        foreach (var patroller in patrol_s)
        {
            // Dead patrollers get no weapon and no rolls, so they add nothing to hits or misses.
            if (!patroller.Dead)
            {
                // Arms each living patroller for near range before rolling, so the AccuracyNear
                // tool bonus added below reflects the weapon chosen from the obvious items at the
                // location.
                BattleManager.EquipBestWeaponForSurvivor(patroller, location, null, SurvivorBattleResult.CombatDistances.Near, true, location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious));

                // Each living patroller rolls once per spotted zombie, so two patrollers facing
                // eight spotted zombies make sixteen rolls, and the hit total can far exceed the
                // cap set above.
                for (int j = 0; j < location.GetAdjacentZombies(Location.ZombieFilters.Spotted).Count; j++)
                {
                    // A fresh calculator per roll keeps bonuses from piling up across rolls,
                    // because each pass adds the tool, effectiveness and relationship terms again.
                    var calculator = new TaskCalculator(active_patrol_task, 100, 95);
                    calculator.AddSurvivorToolBonus(patroller, "AccuracyNear");
                    calculator.AddSurvivorEffectivenessBonus(patroller);
                    calculator.AddRelationshipPenalty(0.5f);

                    // Besides deciding the hit, this call also adjusts relationships, so every
                    // roll has a side effect on the survivors whether it hits or misses.
                    bool patroller_success = calculator.RollAndAdjustRelationships();

                    if (patroller_success)
                    {
                        total_hits++;
                    }
                    else
                    {
                        misses++;
                    }
                }
            }
        }
        
        // Runs after all rolls so that the weapons equipped for the pass are handled once, for the
        // whole patrol.
        BattleManager.CleanUpAfterImpromptuBattle(patrol_s);
        dh.Add("Total possible patrol takedowns", total_hits);

        // The kills actually applied are the smaller of the cap and the hits: with a cap of 3 and
        // 7 hits, 3 die; with a cap of 3 and 1 hit, 1 dies.
        var min_effective = System.Math.Min(z_s_obvious, total_hits);
        dh.Add("Actual patrol takedowns", System.Math.Min(z_s_obvious, total_hits));
        // Kills go to the front of the spotted list, re-read from the location on each pass of the
        // loop.
        for (int i = 0; i < min_effective; i++)
        {
            location.GetAdjacentZombies(Location.ZombieFilters.Spotted)[i].Kill();
        }

        dh.Add("Misses", misses);
        dh.OutputToDebugger();

        // Text is only produced when at least one zombie died; a patrol that killed nothing
        // returns null, so callers get no line for it.
        if (min_effective > 0)
        {
            // Pronouns come from the whole patrol collection, so the sentence agrees with one
            // patroller or several, and the kill count is spelled out as a lowercase word.
            return "\n" + patrol_s.ToString() + " rushed back inside from " + patrol_s.HisHerTheir().ToLower() + " patrol, saying " + patrol_s.HeSheThey().ToLower() + " killed " + Utility.ToWord(min_effective).ToLower() + " on the way." + "\n";
        }

        return null;

    }

    /// <summary>
    /// Plays combat audio when battles occur where survivors and zombies engage with ranged weapons.
    /// </summary>
    public static void PlaySnipingWeaponSound(ref Task _t, Item weapon)
    {
        // A null tag means the weapon has no sound mapping, and then nothing is played.
        var wepAudioTag = GetSurvivorStrikeAudio(weapon);
        // Full volume only when the player is viewing the task's location; from anywhere else the
        // shot is played at low volume.
        var volume = GameState.Locations.SelectedLocation == _t.Location ? AudioManager.VolumeLevels.Full : AudioManager.VolumeLevels.Low;

        if (wepAudioTag != null)
            AudioManager.Play(wepAudioTag, volume, false);
    }

    /// <summary>
    /// Returns the names of the major injuries in a survivor's attacks against survivors from a battle.
    /// </summary>
    public static string GetMajorBlowsFromSurvivor(BattleResult br, Survivor s)
    {
        // The survivor must have an entry in SurvivorBattleResults; the dictionary indexer throws
        // for a survivor who was not in the battle.
        var curr_sbr = br.SurvivorBattleResults[s];

        List<string> blow_ins = new List<string>();

        foreach (var att in curr_sbr.AttacksAgainstSurvivorResults)
        {
            foreach (var inj in att.Injuries)
            {
                // Only Serious, Critical and Fatal injuries count as major; lesser magnitudes are
                // left out of the result.
                if (inj.InjuryMagnitude == InjuryMagnitudes.Serious
                    || inj.InjuryMagnitude == InjuryMagnitudes.Critical || inj.InjuryMagnitude == InjuryMagnitudes.Fatal)
                {
                    // Injury names are kept once each, in first-seen order, so two serious
                    // lacerations give one "Laceration".
                    if (!blow_ins.Contains(inj.Name))
                    {
                        blow_ins.Add(inj.Name);
                    }
                }
            }
        }
        // Several names are joined by GetStringSeq, a single name is returned as it is, and an
        // empty list gives null.
        if (blow_ins.Count > 1)
        {
            return HelperFunctions.GetStringSeq(blow_ins);
        }
        else if (blow_ins.Count == 1)
        {
            return blow_ins[0];
        }
        else
            return null;
    }

    /// <summary>
    /// Returns the occupation that gets a combat bonus at the location's type, if one of the survivors has it.
    /// </summary>
    public static string CheckLocationOccupationCombatBonuses (Location loc, SurvivorCollection s_s)
    {
        // Stays null unless a survivor's occupation matches the location type, and null is the
        // signal ApplyLocationOccupationCombatBonuses checks.
        string loc_bonus_occp = null;

        // Each location type maps to a list, so a type could accept several occupations; only
        // these four types can ever give a bonus.
        var loc_types_to_occps = new Dictionary<LocationTypes, List<string>>
        {
            {LocationTypes.PoliceStation,
                new List<string>{
                    "Police officer"
                }

            },
            {LocationTypes.Library,
                new List<string>{
                    "Librarian"
                }

            },
            {LocationTypes.Church,
                new List<string>{
                    "Priest"
                }

            },
            {LocationTypes.Bar,
                new List<string>{
                    "Bartender"
                }

            }
        };
        // Location types with no entry skip the survivor scan and return null.
        if (loc_types_to_occps.ContainsKey(loc.LocationType))
        {
            // The loop does not stop at the first match, so the occupation returned is that of the
            // last matching survivor in collection order.
            foreach (var s in s_s)
            {
                if (loc_types_to_occps[loc.LocationType].Contains(s.Occupation.Name))
                {
                    loc_bonus_occp = s.Occupation.Name;
                }
            }
        }
        return loc_bonus_occp;
    }

    public static bool ApplyLocationOccupationCombatBonuses(Location loc, SurvivorCollection s_s)
    {
        // The bonus is all-or-nothing for the group: one survivor with the matching occupation is
        // enough to buff everyone in s_s.
        string bonus_occp = CheckLocationOccupationCombatBonuses(loc, s_s);

        if (bonus_occp != null)
        {
            // Records which occupation triggered the bonus before the modifiers are added.
            DebugManager.Log.Write(bonus_occp + " at location");

            foreach(var s in s_s)
            {
                // The modifier value is the base value scaled and rounded up: a base Grit of 7
                // gives ceil(8.4) = 9.
                int buff_grit = (int)Math.Ceiling(s.Statistics.Grit.BaseValue * 1.2f);
                // The modifier is named after the occupation, "<occupation> at location", which
                // ties it to the occupation that triggered it.
                s.Statistics.Grit.AddModifier(bonus_occp + " at location", 10, buff_grit);

                // Wits is scaled by 1.5 rather than 1.2: a base Wits of 7 gives ceil(10.5) = 11.
                int buff_wits = (int)Math.Ceiling(s.Statistics.Wits.BaseValue * 1.5f);
                s.Statistics.Wits.AddModifier(bonus_occp + " at location", 10, buff_wits);
            }
            // True tells the caller that modifiers were added to every survivor in s_s.
            return true;
        }
        return false;
    }

    public static void PlayBattleAudio(BattleResult br, BattleNarrativeParser bnr, SurvivorCollection s_s_involved, Location loc, bool play_breach = true)
    {
        // Each queue entry is a pair of track tag and delay in milliseconds, both kept as strings;
        // the delay is parsed back to an int when the queue is played.
        var queue = new List<List<string>>();
        // The number of zombies reported by the narrative parser decides which breach sound opens
        // the queue.
        var number_of_zombies_involved = bnr.GetTotalZombiesInvolved();

        if (play_breach)
        {
            // More than five zombies gives the large breach, one to five the small breach, and
            // zero the breach attempt, so exactly one breach track is queued whenever play_breach
            // is set.
            if (number_of_zombies_involved > 5)
            {
                queue.Add(new List<string> { "com_2_breach_lg", "1" });
            }
            else if (number_of_zombies_involved <= 5 && number_of_zombies_involved >= 1)
            {
                queue.Add(new List<string> { "com_1_breach_sm", "1" });

            }
            else if (number_of_zombies_involved == 0)
            {
                queue.Add(new List<string> { "com_10_breach_attempt", "1" });
            }
        }

        if (play_breach)
        {
            // The footsteps track follows the breach with a 300 ms delay and is also skipped when
            // play_breach is false.
            queue.Add(new List<string> { "com_3_footsteps_and_doors", "300" });

        }

        // The weapon and injury tags come from GetWeaponAudioQueue in its default, scaled mode, so
        // at most about ten tracks plus a trap sound are added here.
        var weapon_queue = GetWeaponAudioQueue(br, s_s_involved);

        GameManager.Functions.ShuffleList(ref weapon_queue); //So that each pass there isn't the same rhythm

        foreach (var track in weapon_queue)
        {
            // Random.Next with an exclusive upper bound gives each weapon track a delay from 100
            // to 699 ms.
            var add_delay = GameManager.Random.Next(100, 700).ToString();

            queue.Add(new List<string> { track, add_delay });

        }

        // Breach and footsteps tracks go out first, in the order they were added, and the shuffled
        // weapon tracks follow.
        foreach (var pair in queue)
        {
            var track = pair[0];
            var delay = Convert.ToInt32(pair[1]);
            var tune_level = AudioManager.VolumeLevels.Full;

            // Whatever the location, the whole battle is turned down to low volume when the player
            // is viewing somewhere else.
            if (GameState.Locations.SelectedLocation != loc)
            {
                tune_level = AudioManager.VolumeLevels.Low;
            }

            AudioManager.QueuePlay(track, delay, tune_level);
        }
    }

    public static List<string> GetWeaponAudioQueue(BattleResult br, SurvivorCollection s_s_involved, bool human_on_human = false, bool raw_number = false)
    {
        // Maps each audio tag to a hit count; a tag enters with the value 1 and later sightings of
        // the same tag are skipped, so the counts stay at 1.
        var weapon_dictionary = new Dictionary<string, int>();

        // Zombie battles draw sound from two sources: the injuries zombies dealt, mapped by
        // GetInjuryAudio, and the weapons survivors used on zombies, mapped by
        // GetSurvivorStrikeAudio.
        if (!human_on_human)
        {
            foreach (var curr_survivor in s_s_involved)
            {
                // Survivors passed in without a result entry are skipped rather than failing.
                if (br.SurvivorBattleResults.ContainsKey(curr_survivor))
                {
                    foreach (var attack in br.SurvivorBattleResults[curr_survivor].AttacksFromZombiesResults)
                    {
                        //Add an effect for each injury
                        foreach (var injury in attack.Injuries)
                        {
                            var ip = GetInjuryAudio(injury.Name);

                            if (ip != null && !weapon_dictionary.ContainsKey(ip))
                            {

                                weapon_dictionary.Add(ip, 0);
                                weapon_dictionary[ip] = weapon_dictionary[ip] + 1;

                            }
                        }
                    }

                    foreach (var attack in br.SurvivorBattleResults[curr_survivor].AttacksAgainstZombiesResults)
                    {
                        var wep = GetSurvivorStrikeAudio(attack.WeaponUsed);

                        if (wep != null && !weapon_dictionary.ContainsKey(wep))
                        {
                            weapon_dictionary.Add(wep, 0);
                            weapon_dictionary[wep] = weapon_dictionary[wep] + 1;

                        }
                    }
                }
            }
        }

        else
        {
            // Human fights take sound only from weapons, both those swung at this survivor and
            // those this survivor used, so injuries add no tracks in this mode.
            foreach (var curr_survivor in s_s_involved)
            {
                if (br.SurvivorBattleResults.ContainsKey(curr_survivor))
                {
                    foreach (var attack in br.SurvivorBattleResults[curr_survivor].AttacksFromSurvivorResults)
                    {
                        var wep = GetSurvivorStrikeAudio(attack.WeaponUsed);

                        if (wep != null && !weapon_dictionary.ContainsKey(wep))
                        {
                            weapon_dictionary.Add(wep, 0);
                            weapon_dictionary[wep] = weapon_dictionary[wep] + 1;

                        }
                    }

                    foreach (var attack in br.SurvivorBattleResults[curr_survivor].AttacksAgainstSurvivorResults)
                    {
                        var wep = GetSurvivorStrikeAudio(attack.WeaponUsed);

                        if (wep != null && !weapon_dictionary.ContainsKey(wep))
                        {
                            weapon_dictionary.Add(wep, 0);
                            weapon_dictionary[wep] = weapon_dictionary[wep] + 1;

                        }
                    }
                }
            }
        }

        // Expands the dictionary into a flat list with each tag repeated once per counted hit, and
        // sums those hits for the scaling below.
        var weapon_queue = new List<string>();

        var total_unique_hits = 0;

        foreach (var pair in weapon_dictionary)
        {
            total_unique_hits += pair.Value;

            for (int i = 0; i < pair.Value; i++)
            {
                weapon_queue.Add(pair.Key);
            }
        }

        // Raw mode returns the unscaled list and leaves out the trap sound, which is only added on
        // the scaled path.
        if (raw_number)
        {
            return weapon_queue;
        }
        //Too many effects for each battle, reduce number

        var number_of_components = 10;

        // With fewer hits than ten the target becomes the number of distinct tags, so three tags
        // with one hit each keep one track each.
        if (total_unique_hits < number_of_components)
        {
            number_of_components = weapon_dictionary.Count;
        }

        var formatted_weapon_dictionary = new Dictionary<string, int>();

        foreach (var pair in weapon_dictionary)
        {
            // Each tag's share of the hits is scaled to the target and rounded: with twelve
            // distinct tags the target stays ten and each gets round(10/12) = 1, so all twelve are
            // kept.
            var new_value = (int)System.Math.Round((float)pair.Value / (float)total_unique_hits * number_of_components);
            formatted_weapon_dictionary[pair.Key] = new_value;
        }

        var final_queue = new List<string>();

        foreach (var pair in formatted_weapon_dictionary)
        {
            for (int i = 0; i < pair.Value; i++)
            {
                final_queue.Add(pair.Key);
            }
        }

        // One trap sound is added whenever any trap fired, however many did.
        if (br.FiredTraps.Count > 0)
        {
            final_queue.Add("com_6_trap_firing");
        }

        return final_queue;
    }

    public static void PlayBattleAudioForHumansVHumans(BattleResult br, SurvivorCollection s_s_involved, Location loc, bool play_breach = true)
    {
        // Human fights use the same tag and delay pairs as PlayBattleAudio, but with no breach
        // sound chosen by enemy count.
        var queue = new List<List<string>>();

        var number_of_enemies_alive = br.EnemySurvivorsAlive.Count;
        var number_of_enemies_killed = br.EnemySurvivorsKilled.Count;

        if (play_breach)
        {
            // The footsteps track here waits only 100 ms, shorter than the 300 ms used in zombie
            // battles.
            queue.Add(new List<string> { "com_3_footsteps_and_doors", "100" });
        }

        // Passing true selects the survivor-versus-survivor branch of GetWeaponAudioQueue, so only
        // weapon sounds are queued.
        var weapon_queue = GetWeaponAudioQueue(br, s_s_involved, true);

        GameManager.Functions.ShuffleList(ref weapon_queue); //So that each pass there isn't the same rhythm

        foreach (var track in weapon_queue)
        {
            // Each weapon track gets a random delay from 100 to 699 ms, as in PlayBattleAudio.
            var add_delay = GameManager.Random.Next(100, 700).ToString();

            queue.Add(new List<string> { track, add_delay });

        }

        foreach (var pair in queue)
        {
            var track = pair[0];
            var delay = Convert.ToInt32(pair[1]);
            var tune_level = AudioManager.VolumeLevels.Full;

            // Low volume whenever the player is viewing a different location than the fight.
            if (GameState.Locations.SelectedLocation != loc)
            {
                tune_level = AudioManager.VolumeLevels.Low;
            }

            AudioManager.QueuePlay(track, delay, tune_level);
        }
    }

    public static SurvivorCollection GetSurvivorsInvolvedInBattle(BattleResult br)
    {
        // The result lists living survivors first, then those killed, with no check for a survivor
        // in both lists.
        var survivors_alive = br.SurvivorsAlive;
        var survivors_killed = br.SurvivorsKilled;

        var both = new SurvivorCollection();
        both.AddRange(survivors_alive);
        both.AddRange(survivors_killed);

        return both;
    }

    public static string GetInjuryAudio(string injury)
    {
        // Three sounds cover every mapped injury: tearing for lacerations, thumping for contusions
        // and concussions, and snapping for all broken limbs, including ankles.
        Dictionary<string, string> en = new Dictionary<string, string>
        {
            {"Laceration","com_7_zom_tearing"},
            {"Lacerations","com_7_zom_tearing"},
            {"Contusion","com_9_zom_thumping"},
            {"Contusions","com_9_zom_thumping"},
            {"Concussion","com_9_zom_thumping"},
            {"Concussions","com_9_zom_thumping"},


            {"Broken left arm","com_8_zom_snapping"},
            {"Broken right arm","com_8_zom_snapping"},
            {"Broken arms","com_8_zom_snapping"},
            {"Broken left leg","com_8_zom_snapping"},
            {"Broken right leg","com_8_zom_snapping"},
            {"Broken legs","com_8_zom_snapping"},
            {"Broken left hand","com_8_zom_snapping"},
            {"Broken right hand","com_8_zom_snapping"},
            {"Broken hands","com_8_zom_snapping"},
            {"Broken left ankle","com_8_zom_snapping"},
            {"Broken right ankle","com_8_zom_snapping"},
            {"Broken ankles","com_8_zom_snapping"},
        };

        // A null or unmapped injury name returns null, which GetWeaponAudioQueue treats as "no
        // sound".
        if (injury == null || !en.ContainsKey(injury))
        {
            return null;
        }

        return en[injury];
    }

    public static string GetSurvivorStrikeAudio(Item weapon)
    {
        // A melee weapon's damage type picks one of several variants at random; Burning has no
        // entry, so burning weapons get no sound from this table.
        Dictionary<WeaponProperties.MeleeDamageTypes, string[]> melee_mapping = new Dictionary<WeaponProperties.MeleeDamageTypes, string[]>
            {
                {

                    WeaponProperties.MeleeDamageTypes.Crushing,
                new[]
                {
                    "com_4_blunt_weapon",
                    "com_4_blunt_weapon_a",
                    "com_4_blunt_weapon_c",
                    "com_4_blunt_weapon_d"
                }
                },

                {
                    WeaponProperties.MeleeDamageTypes.Slashing,
                new[]
                {
                    "com_5_sharp_weapon",
                    "com_5_sharp_weapon_a"
                }
                },
                {
                    WeaponProperties.MeleeDamageTypes.Piercing,
                new[]
                {
                    "com_5_sharp_weapon"
                }
                },
            };

        Dictionary<WeaponProperties.AmmunitionTypes, string[]> ammo_mapping = new Dictionary<WeaponProperties.AmmunitionTypes, string[]>
            {
                {
                    WeaponProperties.AmmunitionTypes.Crossbow,
                new[]
                {
                    "crossbow"
                }
                },
                {
                    WeaponProperties.AmmunitionTypes.Rifle,
                new[]
                {
                    "rifle"
                }
                },
                {
                    WeaponProperties.AmmunitionTypes.Pistol,
                new[]
                {
                    "pistol"
                }
                },
                {
                    WeaponProperties.AmmunitionTypes.Shotgun,
                new[]
                {
                    "shotgun"
                }
                }
            };

        // Only pistols have a silenced variant; a silenced weapon of any other ammunition type
        // matches no branch and gets no sound unless an override below applies.
        Dictionary<WeaponProperties.AmmunitionTypes, string[]> silenced_ammo_mapping = new Dictionary<WeaponProperties.AmmunitionTypes, string[]>
            {
                {
                    WeaponProperties.AmmunitionTypes.Pistol,
                new[]
                {
                    "pistol_silenced"
                }
                },
            };

        // The weapon must carry WeaponProperties; every branch below reads them.
        var weapon_props = weapon.GetProperty<WeaponProperties>();
        string sound = null;

        // Melee weapons are checked first, so a melee weapon never reaches the ammunition tables.
        if (weapon_props.IsMelee && melee_mapping.ContainsKey(weapon_props.MeleeDamageType))
        {
            sound = melee_mapping[weapon_props.MeleeDamageType][GameManager.Random.Next(melee_mapping[weapon_props.MeleeDamageType].Length - 1)];
        }
        else if (weapon.PrimaryItemType == Item.GameItemTypes.Weapon
            && melee_mapping.ContainsKey(weapon_props.MeleeDamageType))
        {
            sound = melee_mapping[weapon_props.MeleeDamageType][GameManager.Random.Next(melee_mapping[weapon_props.MeleeDamageType].Length - 1)];
        }
        else if (!weapon_props.IsMelee && !weapon_props.IsSilenced && ammo_mapping.ContainsKey(weapon_props.AmmunitionType))
        {
            sound = ammo_mapping[weapon_props.AmmunitionType][GameManager.Random.Next(ammo_mapping[weapon_props.AmmunitionType].Length - 1)];
        }
        else if (!weapon_props.IsMelee && weapon_props.IsSilenced && silenced_ammo_mapping.ContainsKey(weapon_props.AmmunitionType))
        {
            sound = silenced_ammo_mapping[weapon_props.AmmunitionType][GameManager.Random.Next(silenced_ammo_mapping[weapon_props.AmmunitionType].Length - 1)];
        }

        // The overrides run after the table lookups and replace whatever they chose: any weapon
        // whose name contains "machine gun", in any case, plays the machine-gun sound.
        if (weapon.Name.ToLower().Contains("machine gun"))
        {
            sound = "machinegun";
        }
        // The SMG check comes last, so an SMG whose name also contains "machine gun" ends up with
        // the SMG sound.
        if (weapon_props.IsSMG)
        {
            sound = "smg";
        }

        // Null when no table matched and neither override applied.
        return sound;

    }
    public static int GetAllZombiesPassedThroughEntrances(BattleResult br)
    {
        // Adds up ZombiesPassedThrough over every barricade result, giving the battle-wide number
        // of zombies that got past the entrances; no barricade results gives 0.
        int pass_throughs = 0;

        foreach (var br_result in br.BarricadeResults)
        {
            pass_throughs += br_result.Value.ZombiesPassedThrough;
        }

        return pass_throughs;
    }

    public static Dictionary<Room, string> GetFiredTrapStringPerRoom(BattleResult br, ScoreCollection<Room> battle_rooms)
    {
        // Only rooms whose summary is non-null are added, so rooms where no trap fired have no key
        // at all.
        Dictionary<Room, string> fired_traps_summary_by_room = new Dictionary<Room, string>();

        foreach (var room in battle_rooms)
        {
            var summary = GetFiredTrapStringInRoom(br, room);

            if (summary != null)
            {
                fired_traps_summary_by_room.Add(room, summary);
            }
        }

        return fired_traps_summary_by_room;
    }

    /// <summary>
    /// Used to debug the overall Fired Trap summary outputs
    /// </summary>
    private static void OutputTrapReportForRoom(List<BattleResult.TrapResult> fired_traps, Room room)
    {
        // Writes one console line per fired trap result in the room, with one extra line for each
        // damage result on it.
        foreach (var tr in fired_traps.Where(t => t.Room == room))
        {
            var msg = " | room " + tr.Room.Name + " | " + tr.Name + " | targets hit " + tr.TargetsHit.Count + " | zdr count " + tr.ZombieDamageResults.Count;

            foreach (var zdr in tr.ZombieDamageResults)
            {
                msg = msg + "\n";

                msg = msg + " | zdr affected limbs " + zdr.AffectedLimbs.Count;
                msg = msg + " | killed z " + zdr.ZombieKilled.ToString(); ;
            }

            msg.StringToConsole();
        }
    }

    private static string GetFiredTrapStringInRoom(BattleResult br, Room room)
    {
        // Distinct traps that fired in this room; a room with none returns null at once.
        var trap_count = br.FiredTraps.Where(t => t.Room == room).Select(trap_result => trap_result.Trap).Distinct().ToList();

        if (trap_count.Count == 0)
        { return null; }

        var trap_dictionary = new Dictionary<Room.Trap, List<DamageResult>>();

        foreach (var trap in trap_count)
        {
            // Gathers, for each trap, every zombie damage result from all of its firings in this
            // room, so a trap that fired twice has both firings' results in one list.
            trap_dictionary.Add(trap,
            br.FiredTraps.Where(t => t.Room == room).SelectMany(trap_result => trap_result.ZombieDamageResults, (trap_result, zdr) => new { trap_result, zdr }).Where(c => c.trap_result.Trap == trap).Select(c => c.zdr).ToList());
        }

        // Orders the traps by how many damage results each has, and the first key is taken as the
        // trap with the most hits.
        var trap_dictionary_ordered_by_hits = trap_dictionary.OrderByDescending(kp => kp.Value.Select(zdr => zdr.Zombie).Count());

        var trap_w_most_hits = trap_dictionary_ordered_by_hits.Select(kp => kp.Key).First();

        string summary = null;

        // A single trap gets the more detailed wording of GetTrapBattleSummaryForSingleTrap.
        if (trap_dictionary.Count == 1)
        {
            return GetTrapBattleSummaryForSingleTrap(trap_w_most_hits, trap_dictionary[trap_w_most_hits]);
        }

        var total_traps_used = trap_dictionary.Count;
        // Kills count distinct zombies across all traps, so one zombie killed by two traps counts
        // once.
        var total_zdr_kills = trap_dictionary.SelectMany(kp => kp.Value, (kp, zdr) => new { kp, zdr }).
        Where(c => c.zdr.ZombieKilled).Select(c => c.zdr.Zombie).Distinct().Count();

        // Injured counts distinct zombies with at least one affected limb in a result that did not
        // kill them; a zombie hurt by one trap and killed by another is counted in both totals.
        var total_zdr = trap_dictionary.SelectMany(kp => kp.Value, (kp, zdr) => new { kp, zdr }).
        Where(c => c.zdr.AffectedLimbs.Count > 0 && !c.zdr.ZombieKilled).Select(c => c.zdr.Zombie).Distinct().Count();

        // The summary starts as null, and concatenating null with a string in C# yields just the
        // string, so it opens with the spelled-out trap count.
        summary = summary + Utility.ToWord(total_traps_used) + " traps were";
        if (total_zdr + total_zdr_kills == 0)
        {
            summary = summary + " triggered, but didn't do any damage. ";
        }
        // The four checks cover every mix of injured and killed totals, so exactly one ending is
        // added: with three injured and one killed the sentence reads that three were injured and
        // one other was taken down.
        if (total_zdr > 0 && total_zdr_kills > 0)
        {
            summary = summary + " triggered, injuring " + Utility.ToWord(total_zdr).ToLower() + " of them and taking down " + HelperFunctions.NounToPluralWithCount(total_zdr_kills, "other", "others").ToLower() + ". ";
        }
        if (total_zdr_kills == 0 && total_zdr > 0)
        {
            summary = summary + " triggered, injuring " + Utility.ToWord(total_zdr).ToLower() + " of them. ";
        }
        if (total_zdr_kills > 0 && total_zdr == 0)
        {
            summary = summary + " triggered, taking down " + Utility.ToWord(total_zdr_kills).ToLower() + " of them. ";
        }

        return summary;
    }

    private static string GetTrapBattleSummaryForSingleTrap(Room.Trap trap, List<DamageResult> trap_results)
    {
        // Counts every damage result, with no filter, as the number of times the trap hit
        // something, and a trap with no results returns null.
        var zdrs_with_hits = trap_results.Select(zdr => zdr).Count();

        if (zdrs_with_hits == 0)
        {
            return null;
        }

        // The counts below use distinct zombies, so a zombie hit twice by the trap counts once as
        // injured or killed.
        var zdrs_with_kills_count = trap_results.Where(zdr => zdr.ZombieKilled).Select(zdr => zdr.Zombie).Distinct().Count();

        var zdrs_without_kills_count = trap_results.Where(zdr => zdr.AffectedLimbs.Count > 0 && !zdr.ZombieKilled).Select(zdr => zdr.Zombie).Distinct().Count();

        string[] hurt_words_list = {
            "striking",
            "maiming",
            "damaging",
            "hurting"
        };

        string[] kill_words_list = {
            "killing",
            "taking down",
            "wiping out",
            "cutting down"
        };

        // The opening names the trap in lowercase after "A", whatever its name.
        var summary = "A " + trap.Name.ToLower() + " fired";
        // The "N times" clause only appears for more than one damage result: four results gives
        // "fired four times".
        if (zdrs_with_hits > 1)
        {
            summary = summary + " " + Utility.ToWord(zdrs_with_hits).ToLower() + " times";
        }
        if (zdrs_without_kills_count + zdrs_with_kills_count == 0)
        {
            summary = summary + ", but didn't do any damage. ";
        }
        // Verbs are picked at random from the hurt and kill lists, so the same outcome reads
        // differently from one battle to the next.
        if (zdrs_with_kills_count > 0 && zdrs_without_kills_count > 0)
        {
            summary = summary + ", " + hurt_words_list[GameManager.Random.Next(0, hurt_words_list.Length - 1)] + " " + Utility.ToWord(zdrs_without_kills_count).ToLower() + " of them and " + kill_words_list[GameManager.Random.Next(0, kill_words_list.Length - 1)] + " " + HelperFunctions.NounToPluralWithCount(zdrs_with_kills_count, "other", "others").ToLower() + ". ";
        }
        if (zdrs_with_kills_count == 0 && zdrs_without_kills_count > 0)
        {
            summary = summary + ", " + hurt_words_list[GameManager.Random.Next(0, hurt_words_list.Length - 1)] + " " + Utility.ToWord(zdrs_without_kills_count).ToLower() + " of them. ";
        }
        if (zdrs_with_kills_count > 0 && zdrs_without_kills_count == 0)
        {
            summary = summary + ", " + kill_words_list[GameManager.Random.Next(0, kill_words_list.Length - 1)] + " " + Utility.ToWord(zdrs_with_kills_count).ToLower() + " of them. ";
        }
        return summary;
    }

    public static Dictionary<Room, SurvivorCollection> PerishedSurvivorsByRoom(BattleResult br)
    {
        // Groups killed survivors by the room they died in, as recorded in SurvivorDeathRoom.
        var survivors_night_has_taken_by_room = new Dictionary<Room, SurvivorCollection>();

        var perished_survivors = br.SurvivorsKilled;

        foreach (var s in perished_survivors)
        {
            // Every killed survivor must have an entry in SurvivorDeathRoom, since the indexer
            // throws for a missing key.
            Room room = br.SurvivorDeathRoom[s];
            // A killed survivor whose death room is null is left out of every room group.
            if (room != null)
            {
                if (!survivors_night_has_taken_by_room.ContainsKey(room))
                {
                    survivors_night_has_taken_by_room.Add(room, new SurvivorCollection());
                }

                survivors_night_has_taken_by_room[room].Add(s);
            }
        }

        return survivors_night_has_taken_by_room;
    }

    public static Dictionary<Room, List<Zombie>> KilledZombiesByRoom(BattleResult br, SurvivorCollection s_s, Location loc)
    {
        // Groups the zombies these survivors killed by the room each zombie died in; only attacks
        // flagged ZombieKilled are counted.
        var survivors_zombie_slayings_by_room = new Dictionary<Room, List<Zombie>>();

        foreach (var curr_survivor in s_s)
        {
            // Survivors with no result entry are skipped.
            if (br.SurvivorBattleResults.ContainsKey(curr_survivor))
            {
                //Attacks on Zombies
                foreach (var attack in br.SurvivorBattleResults[curr_survivor].AttacksAgainstZombiesResults)
                {
                    var zombie = attack.Zombie;

                    //Key Kill
                    if (attack.ZombieKilled)
                    {
                        Room room = zombie.BattleProperties.DiedInRoom;
                        // A killed zombie with no recorded death room is left out of the grouping.
                        if (room != null)
                        {
                            //If the room is already listed
                            if (survivors_zombie_slayings_by_room.ContainsKey(room))
                            {
                                //Add this killing blow to the existing room
                                survivors_zombie_slayings_by_room[room].Add(zombie);
                            }
                            //Else create the room and this killing blow
                            else
                            {
                                survivors_zombie_slayings_by_room[room] = new List<Zombie>();
                                survivors_zombie_slayings_by_room[room].Add(zombie);
                            }
                        }
                    }
                }
            }

        }

        return survivors_zombie_slayings_by_room;
    }

    public static List<string> SurvivorBySurvivorCombatReport(BattleResult br, BattleNarrativeParser bnr, SurvivorCollection s_s, Dictionary<Room, SurvivorCollection> perished_survivors_by_room, bool single_room_only = false)
    {
        // Reports for survivors who lived and those who died are kept apart so that deaths come
        // after the others in the returned list.
        var unperished_report = new List<string>();
        var perished_report = new List<string>();

        foreach (var curr_survivor in s_s)
        {
            // Each survivor's killing blows are grouped by the room the zombie died in, and blows
            // on zombies with no death room are dropped.
            var killing_blows_by_room = new Dictionary<Room, List<BattleNarrativeParser.KillingBlow>>();
            foreach (var kb in bnr.ListKillingZombieBlowsBySurvivor(curr_survivor))
            {
                if (kb.KilledZombie.BattleProperties.DiedInRoom != null)
                {
                    var room = kb.KilledZombie.BattleProperties.DiedInRoom;
                    if (!killing_blows_by_room.ContainsKey(room))
                    {
                        killing_blows_by_room.Add(room, new List<BattleNarrativeParser.KillingBlow>());
                    }

                    killing_blows_by_room[room].Add(kb);
                }
            }
            bool is_perished = false;
            Room perished_room = null;

            // Takes the first room whose group holds this survivor; a survivor with no group is
            // treated as alive, whatever else the battle records.
            foreach (var pair in perished_survivors_by_room)
            {
                if (pair.Value.Contains(curr_survivor))
                {
                    is_perished = true;
                    perished_room = pair.Key;
                    break;
                }
            }

            string report = null;

            // Several rooms give one combined sentence listing weapons, verbs and room phrases;
            // the room they died in is skipped here because its blows are told in the death
            // sentence below.
            if (killing_blows_by_room.Count > 1)
            {
                var room_names = new List<string>();
                var weapon_adjective = new List<string>();
                var weapon_names = new List<string>();
                var limb_names = new List<string>();

                var weapon_adjective_gerund = new List<string>();

                foreach (var pair in killing_blows_by_room)
                {
                    if (pair.Key != perished_room)
                    {
                        foreach (var pair_kb in pair.Value)
                        {
                            // Each distinct weapon adds its verb and gerund once, while a limb
                            // name is added for every blow.
                            if (!weapon_names.Contains(pair_kb.WeaponUsed.Name))
                            {
                                var adj = AttackAdjective(pair_kb.WeaponUsed, false);
                                var adj_gerund = AttackAdjective(pair_kb.WeaponUsed, true);

                                if (!weapon_adjective.Contains(adj))
                                    weapon_adjective.Add(adj);

                                if (!weapon_adjective_gerund.Contains(adj_gerund))
                                    weapon_adjective_gerund.Add(adj_gerund);

                                weapon_names.Add(pair_kb.WeaponUsed.Name);
                            }

                            limb_names.Add(pair_kb.LimbHit.Name);
                        }

                        // The first room phrases use "N zombies"; once two room phrases already
                        // exist, later ones use only the number word.
                        var room_sent = HelperFunctions.NounToPluralWithCount(pair.Value.Count, "zombie", "zombies");

                        if (room_names.Count > 1)
                        {
                            room_sent = Utility.ToWord(pair.Value.Count);
                        }

                        // Room names are left out in single-room reports, where the room is
                        // already known from context.
                        if (!single_room_only)
                        {
                            room_sent = room_sent + " in the " + pair.Key.Name.ToLower();

                        }

                        room_names.Add(room_sent);
                    }
                }

                // The weapon list is lowercased, so the "bare hands" check only matches when that
                // is the sole weapon name.
                var weapons_string = HelperFunctions.GetStringSeq(weapon_names).ToLower();
                if (weapons_string == "bare hands")
                {
                    weapons_string = "Using only " + curr_survivor.HimHer().ToLower() + " " + weapons_string;
                }
                else
                {
                    // The opening phrase is picked at random from a fixed set of openers.
                    weapons_string = new[] { "Equipped with", "Using", "Wielding", "Armed with" }[GameManager.Random.Next(0, 4 - 1)] + " a " + weapons_string;
                }
                report += weapons_string + ", " + curr_survivor.Name + " " + HelperFunctions.GetStringSeq(weapon_adjective).ToLower() + " " + HelperFunctions.GetStringSeq(room_names).ToLower() + ". ";
            }

            else if (killing_blows_by_room.Count == 1)
            {
                // A single room is only reported when it is not the room the survivor died in;
                // otherwise the report stays null until the death sentence below.
                foreach (var pair in killing_blows_by_room)
                {
                    if (pair.Key != perished_room)
                    {
                        if (!single_room_only)
                        {
                            report = report + "In the " + pair.Key.Name.ToLower() + ", ";
                        }

                        report = report + GetKillingBlowStringPerSurvivor(br, bnr, curr_survivor, pair.Value);
                    }
                }
            }

            // The death sentence starts with the survivor's name when nothing was written before,
            // or with a pronoun when it continues an earlier sentence.
            if (is_perished)
            {
                string current_report = null;

                if (report == null)
                {
                    current_report = current_report + curr_survivor.Name;
                }
                else
                {
                    current_report = current_report + curr_survivor.HeShe();
                }
                // The injury phrase has its trailing spaces and full stop removed so the room and
                // a fresh full stop can follow.
                current_report = current_report + CoreFunctions.SingleSurvivorInjuryString(br, curr_survivor, false).TrimEnd(' ').TrimEnd('.');

                if (!single_room_only)
                {
                    current_report = current_report + " in the " + perished_room.Name.ToLower();
                }

                current_report = current_report + ". ";

                // Blows struck in the room of death are told after the death, opening with "Before
                // he died" or "Before she died".
                if (killing_blows_by_room.ContainsKey(perished_room))
                {
                    current_report = current_report + "Before " + curr_survivor.HeShe().ToLower() + " died, " + GetKillingBlowStringPerSurvivor(br, bnr, curr_survivor, killing_blows_by_room[perished_room]);
                }

                report = report + current_report;

                perished_report.Add(report);
            }
            else
            {
                // Entries for survivors who lived may be null when they struck no killing blow
                // outside their own death room.
                unperished_report.Add(report);
            }
        }

        var sentences_combined = new List<string>();
        // Single-room mode joins all non-null reports of survivors who lived into one string;
        // otherwise each report stays its own entry, null ones included, and the death reports
        // always follow.
        if (single_room_only)
        {
            string unperished_combined = null;
            foreach (string str in unperished_report)
            {
                if (str != null)
                    unperished_combined = unperished_combined + str;
            }

            if (unperished_combined != null)
            {
                sentences_combined.Add(unperished_combined);
            }
            sentences_combined.AddRange(perished_report);
        }
        else
        {
            sentences_combined.AddRange(unperished_report);
            sentences_combined.AddRange(perished_report);
        }

        return sentences_combined;
    }

    public static string GetKillingBlowStringPerSurvivor(BattleResult br, BattleNarrativeParser bnr, Survivor s, List<BattleNarrativeParser.KillingBlow> kbs)
    {
        // Builds one sentence naming the survivor, such as "Sam bashed three zombies with a bat.",
        // from the killing blows given.
        string report = null;
        var weapon_names = new List<string>();
        var limb_names = new List<string>();

        var weapon_adjective = new List<string>();
        var weapon_adjective_gerund = new List<string>();

        foreach (var kb in kbs)
        {
            // Verbs and gerunds are collected once per distinct weapon name, while limb_names
            // grows by one for every blow.
            if (!weapon_names.Contains(kb.WeaponUsed.Name))
            {
                var adj = AttackAdjective(kb.WeaponUsed, false);
                var adj_gerund = AttackAdjective(kb.WeaponUsed, true);

                if (!weapon_adjective.Contains(adj))
                    weapon_adjective.Add(adj);

                if (!weapon_adjective_gerund.Contains(adj_gerund))
                    weapon_adjective_gerund.Add(adj_gerund);


                weapon_names.Add(kb.WeaponUsed.Name);
            }

            limb_names.Add(kb.LimbHit.Name);
        }

        // The number of blows is taken as the number of zombies killed, so three blows read as
        // three zombies.
        var limb_count = limb_names.Count;

        var weapons_string = HelperFunctions.GetStringSeq(weapon_names).ToLower();
        // Bare hands take the survivor's possessive pronoun; any other weapon list is given "a".
        if (weapons_string == "bare hands")
        {
            weapons_string = s.HisHer().ToLower() + " " + weapons_string;

        }
        else
        {
            weapons_string = "a " + weapons_string;
        }

        // Several kills are told as a count; one kill names the limb struck and may add the
        // earlier non-killing blows on that zombie.
        if (limb_count > 1)
        {
            report = report + s.Name + " " + HelperFunctions.GetStringSeq(weapon_adjective).ToLower() + " " + Utility.ToWord(limb_count).ToLower() + " " + HelperFunctions.NounToPlural(limb_count, "zombie", "zombies") + " with " + weapons_string.ToLower() + ". ";
        }
        else if (limb_count == 1)
        {
            // With exactly one blow, the zombie it killed is looked up for the blows that did not
            // kill it.
            var killed_zombie = kbs[0].KilledZombie;

            var nonkilling_blow = GetAllNonKillingBlowsOnZombie(br, s, killed_zombie);

            if (nonkilling_blow != null)
            {
                // Earlier hits are appended with the gerund, giving a clause such as ", after
                // slicing its left arm".
                nonkilling_blow = ", after " + HelperFunctions.GetStringSeq(weapon_adjective_gerund).ToLower() + " its " + nonkilling_blow.ToLower();
            }
            else
                nonkilling_blow = "";

            report = report + s.Name + " " + HelperFunctions.GetStringSeq(weapon_adjective).ToLower() + " a zombie's " + HelperFunctions.GetStringSeq(limb_names).ToLower() + " with " + weapons_string.ToLower() + nonkilling_blow + ". ";
        }

        // Null when kbs is empty, since neither branch runs.
        return report;
    }

    public static string GetKillingBlowStringPerSurvivorPerRoom(BattleResult br, BattleNarrativeParser bnr, Survivor s, List<BattleNarrativeParser.KillingBlow> kbs, Room room)
    {
        // Builds a verb phrase with no subject and no final full stop, such as "shot two zombies
        // in the hall with a pistol", for a caller to embed in its own sentence.
        string report = null;
        var weapon_names = new List<string>();
        var limb_names = new List<string>();

        var weapon_adjective = new List<string>();
        var weapon_adjective_gerund = new List<string>();

        foreach (var kb in kbs)
        {
            if (!weapon_names.Contains(kb.WeaponUsed.Name))
            {
                var adj = AttackAdjective(kb.WeaponUsed, false);
                var adj_gerund = AttackAdjective(kb.WeaponUsed, true);

                if (!weapon_adjective.Contains(adj))
                    weapon_adjective.Add(adj);

                if (!weapon_adjective_gerund.Contains(adj_gerund))
                    weapon_adjective_gerund.Add(adj_gerund);


                weapon_names.Add(kb.WeaponUsed.Name);
            }

            limb_names.Add(kb.LimbHit.Name);
        }

        var limb_count = limb_names.Count;

        var weapons_string = HelperFunctions.GetStringSeq(weapon_names).ToLower();
        // Bare hands take the survivor's object pronoun here, while
        // GetKillingBlowStringPerSurvivor uses the possessive one.
        if (weapons_string == "bare hands")
        {
            weapons_string = s.HimHer().ToLower() + " " + weapons_string;

        }
        else
        {
            weapons_string = "a " + weapons_string;
        }

        if (limb_count > 1)
        {
            report = report + HelperFunctions.GetStringSeq(weapon_adjective).ToLower() + " " + Utility.ToWord(limb_count).ToLower() + " " + HelperFunctions.NounToPlural(limb_count, "zombie", "zombies") + " in the " + room.Name.ToLower() + " with " + weapons_string.ToLower();
        }
        else if (limb_count == 1)
        {
            var killed_zombie = kbs[0].KilledZombie;

            // Non-killing blows are looked up, but the phrase built below does not include them.
            var nonkilling_blow = GetAllNonKillingBlowsOnZombie(br, s, killed_zombie);

            if (nonkilling_blow != null)
            {
                nonkilling_blow = ", after " + HelperFunctions.GetStringSeq(weapon_adjective_gerund).ToLower() + " its " + nonkilling_blow.ToLower();
            }
            else
                nonkilling_blow = "";

            report = report + HelperFunctions.GetStringSeq(weapon_adjective).ToLower() + " a zombie's " + HelperFunctions.GetStringSeq(limb_names).ToLower() + " in the " + room.Name.ToLower() + " with " + weapons_string.ToLower();
        }

        return report;
    }

    public static string GetAllNonKillingBlowsOnZombie(BattleResult br, Survivor s, Zombie z)
    {

        // Collects the distinct limb names this survivor damaged on this zombie in attacks that
        // did not kill it; the survivor must have a result entry or the indexer throws.
        List<string> limb_names = new List<string>();

        foreach (var att in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
        {
            if (att.Zombie == z && !att.ZombieKilled)
            {
                foreach (var af in att.AffectedLimbs)
                {
                    if (!limb_names.Contains(af.DamagedLimb.Name))
                    {
                        limb_names.Add(af.DamagedLimb.Name);
                    }
                }
            }
        }

        // Several limbs are joined by GetStringSeq, one is returned as it is, and none gives null,
        // which callers use to leave out the "after" clause.
        if (limb_names.Count > 1)
        {
            return HelperFunctions.GetStringSeq(limb_names);
        }
        else if (limb_names.Count == 1)
        {
            return limb_names[0];
        }
        else
            return null;
    }

    public static ScoreCollection<Room> BattleRoomsSortedByCarnage(BattleResult br, Dictionary<Room, SurvivorCollection> perished_s_s, Dictionary<Room, List<Zombie>> killed_z_s)
    {
        // A room's score is the number of survivors who died there plus the number of zombies
        // killed there: one death and four kills give 5.
        var score_by_room = new Dictionary<Room, int>();

        foreach (var pair in perished_s_s)
        {
            if (!score_by_room.ContainsKey(pair.Key))
            {
                // Each room appears once in the perished dictionary, so this branch sets the death
                // count as the room's starting score.
                score_by_room.Add(pair.Key, pair.Value.Count);
            }
            else
            {
                score_by_room[pair.Key] = score_by_room[pair.Key] + (pair.Value.Count * 3);
            }
        }

        foreach (var pair in killed_z_s)
        {
            var room = pair.Key;
            var killed_zombies_count = pair.Value.Count;

            // Rooms with kills but no deaths start from their kill count; rooms already scored
            // from deaths add the kills to it.
            if (!score_by_room.ContainsKey(room))
            {
                score_by_room.Add(room, killed_zombies_count);
            }

            else
            {
                score_by_room[room] = score_by_room[room] + (killed_zombies_count);
            }
        }

        // The scores go into a ScoreCollection, which the returned type name suggests does the
        // ordering by carnage.
        var order = new ScoreCollection<Room>();

        foreach (var pair in score_by_room)
        {
            order.Add(pair.Key, pair.Value);
        }

        return order;
    }

    /// <summary>
    /// Runs an impromptu battle simulation between the survivors and a zombie group at the location.
    /// </summary>
    public static BattleResult PatrolCombatOnZombieGroup(Location loc, SurvivorCollection s_s, ZombieCollection z_s)
    {
        // Runs the impromptu simulation with these survivors, zombies and location, and returns
        // its result unchanged.
        var br = BattleManager.DoImpromptuBattleSimulation(s_s, z_s, loc, -1);

        return br;
    }

    public static ZombieCollection GetZombieGroupToAttack(Location loc, Zombie z, int max_size, int min_size = 1)
    {
        // The group is every zombie in z's town bit and the adjacent bits, so z itself and its
        // close neighbours are all included.
        var z_s = new ZombieCollection();

        //Add all zombies within the bit and all adjacent bits to Z_s

        z_s.AddRange(z.CurrentTownBit.GetAllZombiesInBitAndAdjacentBits());

        //If the zombie group is larger than the max_size, return null. If the requested min Z_s size is too big, return null
        if (z_s.Count >= min_size && z_s.Count <= max_size)
        {
            // The group is only returned when its size is within the inclusive range min_size to
            // max_size: with max 5 and min 1, a group of 7 or 0 gives null.
            return z_s;
        }
        else
            return null;
    }

    public static string AttackAdjective(Item weapon, bool gerund = false)
    {
        // Maps each weapon category to past-tense verbs, with matching gerunds in the table below
        // kept in the same order and number.
        Dictionary<String, String[]> normal_dict = new Dictionary<String, String[]>
        {
            {"blunt",
            new string[]{
                "bashed",
                "clobbered",
                "smashed",
                "struck"
            }
            },
            {"blade",
            new string[]{
                "hacked",
                "sliced",
                "chopped"
            }
            },
            {"stabber",
            new string[]{
                "stabbed",
                "poked",
                "skewered",
                "messed up"
            }
            },
            {"firearm",
            new string[]{
                "shot",
                "blasted"
            }
            },
            {"burner",
            new string[]{
                "burned"
            }
            }
        };

        Dictionary<String, String[]> gerund_dict = new Dictionary<String, String[]>
        {
            {"blunt",
            new string[]{
                "bashing",
                "clobbering",
                "smashing",
                "striking"
            }
            },
            {"blade",
            new string[]{
                "hacking",
                "slicing",
                "chopping"
            }
            },
            {"stabber",
            new string[]{
                "stabbing",
                "poking",
                "skewering",
                "messing up"
            }
            },
            {"firearm",
            new string[]{
                "shooting",
                "blasting"
            }
            },
            {"burner",
            new string[]{
                "burning"
            }
            }
        };

        // Any weapon that matches no branch below, including a melee weapon with Crushing damage,
        // is treated as blunt.
        var adverb = "blunt";

        var weapon_props = weapon.GetProperty<WeaponProperties>();

        // Every non-melee weapon counts as a firearm, whatever its ammunition type.
        if (!weapon_props.IsMelee)
        {
            adverb = "firearm";
        }
        else if (weapon_props.MeleeDamageType == WeaponProperties.MeleeDamageTypes.Piercing)
        {
            adverb = "stabber";
        }
        else if (weapon_props.MeleeDamageType == WeaponProperties.MeleeDamageTypes.Slashing)
        {
            adverb = "blade";
        }
        else if (weapon_props.MeleeDamageType == WeaponProperties.MeleeDamageTypes.Burning)
        {
            adverb = "burner";
        }

        if (gerund)
        {
            // The gerund index is drawn from the normal table's length, which matches because both
            // tables hold the same number of words per category.
            return gerund_dict[adverb][GameManager.Random.Next(normal_dict[adverb].Length - 1)];
        }
        else
        {
            return normal_dict[adverb][GameManager.Random.Next(normal_dict[adverb].Length - 1)];
        }
    }

    public static void OutputMissesAndNearMisses(BattleResult br)
    {
        //Check how many times survivors got away with a miss or a near miss per battle
        int misses = 0;
        // Counts zombie attacks on survivors that were near misses or plain misses and lists which
        // survivors had each, for the debugger only.
        int near_misses = 0;

        SurvivorCollection s_s_with_nm = new SurvivorCollection();
        SurvivorCollection s_s_with_m = new SurvivorCollection();

        foreach (var ss in br.SurvivorBattleResults.Keys)
        {
            foreach (var att in br.SurvivorBattleResults[ss].AttacksFromZombiesResults)
            {
                // Near miss is checked first, so an attack flagged as both counts only as a near
                // miss.
                if (att.NearMiss)
                {
                    near_misses++;
                    if (!s_s_with_nm.Contains(ss))
                    {
                        s_s_with_nm.Add(ss);
                    }

                }
                else if (att.Missed)
                {
                    misses++;
                    if (!s_s_with_m.Contains(ss))
                    {
                        s_s_with_m.Add(ss);
                    }
                }
            }
        }

        // Writes both counts and both survivor lists to the debugger; nothing is returned.
        var mise = new DebugHelper("Miss/NearMiss report");
        mise.Add("All near misses", near_misses.ToString());
        mise.Add("All ss with near misses", s_s_with_nm.ToString());
        mise.Add("All misses", misses.ToString());
        mise.Add("All ss with misses", s_s_with_m.ToString());
        mise.OutputToDebugger();
    }

    public static string GetLatestInjuriesString(BattleResult br, BattleNarrativeParser bnr, SurvivorCollection s_s, string debug_key = null)
    {
        string report = null;

        // Survivors who had near misses are sorted into three groups, which decide the gear
        // sentences added at the end.
        var unscathed_ss_with_nmisses = new SurvivorCollection();
        var injured_ss_with_nmisses = new SurvivorCollection();
        var injured_ss_without_nmisses = new SurvivorCollection();

        foreach (var ss in s_s)
        {
            var injuries = new List<string>();
            var curr_survivor_near_misses = 0;

            // Survivors with no result entry or no zombie attacks on them give no text and join no
            // group.
            if (br.SurvivorBattleResults.ContainsKey(ss) && br.SurvivorBattleResults[ss].AttacksFromZombiesResults.Count > 0)
            {
                foreach (var att in br.SurvivorBattleResults[ss].AttacksFromZombiesResults)
                {
                    if (att.Injuries.Count > 0)
                    {
                        foreach (Injury injury in att.Injuries)
                        {
                            // Descriptions are normalised by stripping trailing full stops and
                            // lowercasing, and null, empty or single-space ones are skipped, so
                            // "Bruised ribs." and "bruised ribs" count once.
                            if (injury.Description != null && injury.Description != "" && injury.Description != " "
                                && !injuries.Contains(injury.Description.TrimEnd('.').ToLower()))
                            {
                                injuries.Add(injury.Description.TrimEnd('.').ToLower());
                            }
                        }
                    }


                    if (att.NearMiss)
                    {
                        curr_survivor_near_misses++;
                    }

                }
            }

            string strings_combined = null;

            if (injuries.Count > 0)
            {
                strings_combined = HelperFunctions.GetStringSeq(injuries);

                // Each injured survivor gets a sentence such as "Sam received a cut and bruised
                // ribs. " in collection order.
                report = report + ss.Name + " received " + strings_combined + ". ";

                if (curr_survivor_near_misses > 0)
                {
                    injured_ss_with_nmisses.Add(ss);
                }
                else
                {
                    injured_ss_without_nmisses.Add(ss);
                }
            }
            else if (curr_survivor_near_misses > 0)
            {
                unscathed_ss_with_nmisses.Add(ss);
            }
        }

        // Writes the miss and near-miss figures of the whole battle to the debugger as a side
        // effect of building this report.
        OutputMissesAndNearMisses(br);

        // Keeps only survivors in the fit-out dictionary with at least one fit-out item, so a
        // survivor in a group but with no gear gets no gear sentence.
        var unscathed_with_protective_gear = new SurvivorCollection(GearHelper.GetFitOutDict().Keys.Where(s => GearHelper.SurvivorFitOutsAsCollection(s).Count > 0 && unscathed_ss_with_nmisses.Contains(s)));

        var injured_with_protective_gear = new SurvivorCollection(GearHelper.GetFitOutDict().Keys.Where(s => GearHelper.SurvivorFitOutsAsCollection(s).Count > 0 && injured_ss_with_nmisses.Contains(s)));

        // Survivors injured with no near miss who still wore gear go into this set, and get the
        // "despite their gear" sentence.
        var injured_without_protective_gear = new SurvivorCollection(GearHelper.GetFitOutDict().Keys.Where(s => GearHelper.SurvivorFitOutsAsCollection(s).Count > 0 && injured_ss_without_nmisses.Contains(s)));

        var dh = new DebugHelper("Survivor prot gear from battle");
        dh.Add("Injured, blocked + gear", new SurvivorCollection(injured_with_protective_gear).ToString());
        dh.Add("Injured, no block + gear", new SurvivorCollection(injured_without_protective_gear).ToString());
        dh.Add("Unscathed, blocked + gear", new SurvivorCollection(unscathed_with_protective_gear).ToString());

        dh.OutputToDebugger();


        // One survivor gets a sentence naming his or her own gear; several share one sentence
        // listing all their items grouped together.
        if (injured_with_protective_gear.Count() > 0)
        {
            if (injured_with_protective_gear.Count() == 1)
            {
                report = report + "\n\n" + "Although " + injured_with_protective_gear.ToString() + " took some injuries, it might have been worse without " + injured_with_protective_gear.First().HisHer().ToLower() + " " + GearHelper.SurvivorFitOutsAsCollection(injured_with_protective_gear.First()).ToGroupedString().ToLower() + ". ";
            }
            else
            {
                var item_col = new ItemCollection(injured_with_protective_gear.SelectMany(s => GearHelper.SurvivorFitOutsAsCollection(s), (s, item) => item));

                report = report + "\n\n" + "Although " + injured_with_protective_gear.ToString() + " took some injuries, it might have been worse if they didn't have their " + item_col.ToGroupedString().ToLower() + ". ";
            }
        }
        if (injured_without_protective_gear.Count > 0)
        {
            if (injured_without_protective_gear.Count() == 1)
            {
                report = report + "\n\n" + "Despite " + injured_without_protective_gear.First().HisHer().ToLower() + " " + GearHelper.SurvivorFitOutsAsCollection(injured_without_protective_gear.First()).ToGroupedString().ToLower() + ", " + injured_without_protective_gear.ToString() + " wasn't able to avoid injury. ";
            }
            else
            {
                var item_col = new ItemCollection(injured_without_protective_gear.SelectMany(s => GearHelper.SurvivorFitOutsAsCollection(s), (s, item) => item));

                // WasWere picks the verb that agrees with the number of survivors in the
                // collection.
                report = report + "\n\n" + "Despite their " + item_col.ToGroupedString().ToLower() + ", " + injured_without_protective_gear.ToString() + " " + injured_without_protective_gear.WasWere().ToLower() + " not able to avoid injury. ";
            }
        }
        if (unscathed_with_protective_gear.Count() > 0)
        {
            if (unscathed_with_protective_gear.Count() == 1)
            {
                report = report + "\n\n" + unscathed_with_protective_gear.ToString() + " avoided serious injury, thanks to " + unscathed_with_protective_gear.First().HisHer().ToLower() + " " + GearHelper.SurvivorFitOutsAsCollection(unscathed_with_protective_gear.First()).ToGroupedString().ToLower() + ". ";
            }
            else
            {
                var item_col = new ItemCollection(unscathed_with_protective_gear.SelectMany(s => GearHelper.SurvivorFitOutsAsCollection(s), (s, item) => item));

                report = report + "\n\n" + unscathed_with_protective_gear.ToString() + " avoided serious injury, thanks to their " + item_col.ToGroupedString().ToLower() + ". ";
            }
        }

        // Null when no survivor was injured and no gear sentence applied.
        return report;
    }

    public static Dictionary<Survivor, List<string>> GetLatestSurvivorInjuriesAsDictionary(BattleResult br, BattleNarrativeParser bnr, SurvivorCollection s_s, string debug_key = null)
    {
        // Survivors map to their normalised injury descriptions, using the same rules as
        // GetLatestInjuriesString, and survivors with no injuries get no key.
        var injuries_dict = new Dictionary<Survivor, List<string>>();

        foreach (var ss in s_s)
        {
            var injuries = new List<string>();

            // Only attacks from zombies are read; survivors with no result entry are skipped.
            if (br.SurvivorBattleResults.ContainsKey(ss) && br.SurvivorBattleResults[ss].AttacksFromZombiesResults.Count > 0)
            {
                foreach (var att in br.SurvivorBattleResults[ss].AttacksFromZombiesResults)
                {
                    if (att.Injuries.Count > 0)
                    {
                        foreach (Injury injury in att.Injuries)
                        {
                            if (injury.Description != null && injury.Description != "" && injury.Description != " "
                                && !injuries.Contains(injury.Description.TrimEnd('.').ToLower()))
                            {
                                injuries.Add(injury.Description.TrimEnd('.').ToLower());
                            }
                        }
                    }
                }
            }
            if (injuries.Count > 0)
            {
                if (!injuries_dict.ContainsKey(ss))
                {
                    injuries_dict.Add(ss, new List<string>());
                }

                injuries_dict[ss].AddRange(injuries);
            }
        }

        return injuries_dict;
    }

    public static string MergeSurvivorInjuryDictionariesIntoString(List<Dictionary<Survivor, List<string>>> dicts)
    {
        // An empty list gives null; a list of empty dictionaries still reaches the join below with
        // nothing in it.
        if (dicts.Count == 0)
        {
            return null;
        }

        var out_dict = new Dictionary<Survivor, List<string>>();

        foreach (var dict in dicts)
        {
            foreach (var pair in dict)
            {
                // Merges every dictionary per survivor, keeping each injury once in first-seen
                // order, so a wound listed after two battles appears once.
                if (!out_dict.ContainsKey(pair.Key))
                {
                    out_dict.Add(pair.Key, new List<string>());
                }

                var in_ss_dict = pair.Value;
                var out_ss_dict = out_dict[pair.Key];

                foreach (var inj in in_ss_dict)
                {
                    if (!out_ss_dict.Contains(inj))
                    {
                        out_ss_dict.Add(inj);
                    }
                }

                out_dict[pair.Key] = out_ss_dict;
            }
        }

        var str = new List<string>();

        foreach (var pair in out_dict)
        {
            // One clause per survivor, such as "Sam received a cut and a bruise", with all clauses
            // then joined into one string.
            str.Add(pair.Key.Name + " received " + HelperFunctions.GetStringSeq(pair.Value));
        }

        return HelperFunctions.GetStringSeq(str);
    }

    public static string DropEnemyWeaponsOnDeath(BattleResult br, Location loc)
    {
        // Collects every item carried by each killed enemy survivor, listed for the message even
        // when nothing is moved.
        ItemCollection dropped_weapons = new ItemCollection();

        foreach (var s in br.EnemySurvivorsKilled)
        {
            // Loops over a copy of the items so removing them from s.Items inside the loop does
            // not disturb the enumeration.
            foreach (var item in s.Items.ToList())
            {
                // In impromptu simulation mode the items stay with the dead survivor, yet they are
                // still added to the list returned.
                if (!BattleManager.ImpromptuBattleSimulationMode)
                {
                    loc.AddItem(item);
                    s.Items.Remove(item);
                }

                dropped_weapons.Add(item);
            }
        }

        // Grouped text of the dropped items, or null when the dead carried nothing or no enemy
        // died.
        if (dropped_weapons.Count > 0)
        {
            return dropped_weapons.ToGroupedString();
        }

        return null;
    }

    public static string GetMajorBlowsOnSurvivor(BattleResult br, Survivor s, bool is_survivor = true)
    {
        // Like GetMajorBlowsFromSurvivor but returns injury descriptions, without a final full
        // stop, instead of names; the survivor must have a result entry.
        var curr_sbr = br.SurvivorBattleResults[s];

        List<string> blow_ins = new List<string>();

        foreach (var att in curr_sbr.AttacksAgainstSurvivorResults)
        {
            foreach (var inj in att.Injuries)
            {
                // Only Serious, Critical and Fatal injuries from attacks against survivors are
                // kept, each distinct description once.
                if (inj.InjuryMagnitude == InjuryMagnitudes.Serious
                    || inj.InjuryMagnitude == InjuryMagnitudes.Critical || inj.InjuryMagnitude == InjuryMagnitudes.Fatal)
                {
                    var inj_desc = inj.Description.TrimEnd('.');
                    if (!blow_ins.Contains(inj_desc))
                    {
                        blow_ins.Add(inj_desc);
                    }
                }
            }
        }
        if (blow_ins.Count > 1)
        {
            return HelperFunctions.GetStringSeq(blow_ins);
        }
        else if (blow_ins.Count == 1)
        {
            return blow_ins[0];
        }
        else
            return null;
    }

    public static string GetBlowsOnSurvivorFromZombies(BattleResult br, Survivor s, bool is_survivor = true)
    {
        // Reads attacks from zombies and keeps injuries of every magnitude, as descriptions with
        // trailing full stops removed.
        var curr_sbr = br.SurvivorBattleResults[s];

        List<string> blow_ins = new List<string>();

        foreach (var att in curr_sbr.AttacksFromZombiesResults)
        {
            foreach (var inj in att.Injuries)
            {
                // Each description must be non-null, since TrimEnd is called on it directly.
                var inj_desc = inj.Description.TrimEnd('.');
                if (!blow_ins.Contains(inj_desc))
                {
                    blow_ins.Add(inj_desc);
                }
            }
        }
        // Several descriptions are joined by GetStringSeq, one is returned alone, and none gives
        // null.
        if (blow_ins.Count > 1)
        {
            return HelperFunctions.GetStringSeq(blow_ins);
        }
        else if (blow_ins.Count == 1)
        {
            return blow_ins[0];
        }
        else
            return null;
    }

    /// <summary>
    /// Returns a note on which living survivors at the location took injuries in the battle and need them treated.
    /// </summary>
    public static string GetFinalInjuryReport(BattleResult br, Location loc)
    {
        // Only survivors at the location who are alive and took injuries from survivor attacks in
        // this battle are listed.
        var injured_s = new SurvivorCollection();

        foreach (var s in loc.Survivors)
        {
            if (br.SurvivorBattleResults.ContainsKey(s))
            {
                if (!s.Dead)
                {
                    var sbr = br.SurvivorBattleResults[s];

                    foreach (var att in sbr.AttacksFromSurvivorResults)
                    {
                        // A survivor is added on the first injuring attack and the containment
                        // check stops repeats.
                        if (att.Injuries.Count > 0 && !injured_s.Contains(s))
                        {

                            injured_s.Add(s);
                        }
                    }
                }
            }
        }

        // The wording depends on how many are hurt and whether anyone else is alive to help:
        // several get a plural line, and one gets a request to others or, if alone, a note to tend
        // their own wounds.
        if (injured_s.Count > 1)
        {
            return injured_s.ToString() + " need their wounds treated. ";
        }

        else if (injured_s.Count == 1 && GameState.Survivors.LivingSurvivors.Count > 1)
        {
            return ("We should tend to " + injured_s[0].Name + "'s injuries. ");
        }

        else if (injured_s.Count == 1 && GameState.Survivors.LivingSurvivors.Count == 1)
        {
            return ("" + injured_s[0].Name + " will need to tend to " + injured_s[0].HisHer().ToLower() + " wounds. ");
        }

        // Null when nobody qualifies.
        return null;
    }
}
