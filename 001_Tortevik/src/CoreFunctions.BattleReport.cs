/*
 * Turns a finished BattleResult and its BattleNarrativeParser into diary-ready prose. It produces
 * sentences about survivors' injuries, zombies left inside and massing outside, barricades that
 * were damaged, entrances zombies broke through, and which survivors died in which room. The
 * methods share no fields: each one rebuilds the grouping it needs from the BattleResult
 * dictionaries. Per-room death text flows from SurvivorDeathStringsByRoom through
 * SurvivorInjuryString and SingleSurvivorInjuryString, which draws on HowSurvivorPerishedByZombie
 * and SurvivorLimbsHit. Most report methods return null or an empty string when there is nothing
 * to say, and ProcessBattleResultsForLocation checks for both before adding a part.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows.Forms;
using System.Text.RegularExpressions;

using Tortevik;
using static Tortevik.BattleManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;

public partial class CoreFunctions
{
    /// <summary>
    /// Builds one sentence per survivor in s_s, of the form "Name received &lt;injuries&gt;. ",
    /// from the injuries zombies dealt that survivor. It returns null when no survivor has a usable
    /// injury description; the bnr parameter is not read.
    /// </summary>
    private static string GetLatestInjuriesString(BattleResult br, BattleNarrativeParser bnr, SurvivorCollection s_s)
    {
        //
        //-> Get all injuries string <-//
        //
        // Get all injuries
        //

        string all_injuries_str = null;

        foreach(Survivor s in s_s)
        {
            //
            // Gather the survivor's latest injuries
            //
            List<string> injuries_latest = new List<string>();

            // Survivors with no entry in SurvivorBattleResults, or with no zombie attacks against
            // them, are skipped instead of being looked up, so they add nothing to the result.
            if (br.SurvivorBattleResults.ContainsKey(s) && br.SurvivorBattleResults[s].AttacksFromZombiesResults.Count > 0)
            {
                foreach (Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
                {
                    if (dr.Injuries.Count > 0)
                    {
                        foreach (Injury injury in dr.Injuries)
                        {
                            // Descriptions are compared after the trailing periods are trimmed and
                            // the text is lowercased. Two injuries worded "Bitten." and "bitten"
                            // therefore appear only once. Blank and single-space descriptions are
                            // dropped.
                            if (injury.Description != null && injury.Description != "" && injury.Description != " "
                                && !injuries_latest.Contains(injury.Description.TrimEnd('.').ToLower()))
                                injuries_latest.Add(injury.Description.TrimEnd('.').ToLower());
                        }
                    }
                }
            }

            string injuries_latest_str = null;

            // A survivor whose injuries were all filtered out gets no sentence at all, not a bare
            // "received".
            if (injuries_latest.Count > 0)
            {
                //
                // Inject 'received ' prefix to the string only if there's at least one.
                //
                injuries_latest_str = "received " + injuries_latest.GetStringSeq(0);

                all_injuries_str += s.Name + " " + injuries_latest_str + ". ";
            }

        }

        // Stays null when no survivor produced a sentence, because concatenating onto a null
        // string only happens inside the injuries_latest.Count > 0 branch.
        return all_injuries_str;
    }

    /// <summary>
    /// Creates UI messages based on the battle remains
    /// </summary>
    /// <returns>string</returns>
    private static string RemainingZombieReport(BattleResult br, BattleNarrativeParser bnr, Location loc)
    {
        //
        //-> Remaining Zombie Types Report <-//
        //
        int zombies_remaining = loc.GetZombieCount();

        // This is the parser's total of zombies killed in the whole battle, not only those inside
        // the location, even though the message phrases it as "killed N of them".
        int zombies_killed_inside = bnr.GetTotalZombiesKilled();

        //
        // Let's check the external threat level
        //
        int zombie_proximity = loc.GetAdjacentZombies(Location.ZombieFilters.All).Count;

        // Dead survivors are included so the pronoun from HeSheThey refers to everyone who fought,
        // not just those left standing.
        SurvivorCollection all_survivors = new SurvivorCollection();
        all_survivors.AddRange(br.SurvivorsAlive);
        all_survivors.AddRange(br.SurvivorsKilled);

        string message = null;

        // Mob size outside uses fixed bands: under 5 adds no mob clause, 5 to 9 is a small mob,
        // and 10 or more is a large mob. For example, 0 zombies left inside with 7 adjacent gives
        // "<they> got them all but there's a small mob gathering outside."
        if (zombies_remaining == 0)
        {
            message += all_survivors.HeSheThey() + " got them all";

            if (zombie_proximity < 5)
            {
                message += ". ";
            }
            else if (zombie_proximity >= 5 && zombie_proximity < 10)
            {
                message += " but there's a small mob gathering outside.";
            }
            else if (zombie_proximity >= 10)
            {
                message += " but there's a large mob gathering outside.";
            }
        }
        else if (zombies_remaining > 0)
        {
            // When nothing was killed, the sentence switches to "didn't kill any of them". The
            // verb is then chosen by the count remaining: "is" for exactly one, "are" otherwise.
            if (zombies_killed_inside == 0)
            {
                message += all_survivors.HeSheThey() + " didn't kill any of them. There " + HelperFunctions.NounToPlural(zombies_remaining, "is", "are").ToLower() + " at least";
            }
            else
            {
                message += all_survivors.HeSheThey() + " killed " + Utility.ToWord(zombies_killed_inside).ToLower() + " of them";
                message += ", but there " + HelperFunctions.NounToPlural(zombies_remaining, "is", "are").ToLower() + " at least";
            }

            // Finishes both branches with the count still inside. For example, 3 killed, 2
            // remaining and 12 adjacent reads "... killed three of them, but there are at least
            // two still inside and there's a large mob outside ready to burst in."
            message += " " + Utility.ToWord(zombies_remaining).ToLower() + " still inside";

            if (zombie_proximity < 5)
            {
                message += ". ";
            }
            else if (zombie_proximity >= 5 && zombie_proximity < 10)
            {
                message += " and there's a small mob outside waiting to come in.";
            }
            else if (zombie_proximity >= 10)
            {
                message += " and there's a large mob outside ready to burst in.";
            }
        }

        return message;
    }

    /// <summary>
    /// Loop through barricade attacks and create string with all them, printing the strength damaged to explain the damage
    /// </summary>
    private static string BarricadeReportString(BattleResult br, BattleNarrativeParser bnr, Location loc)
    {
        //
        // Get Relevant Breach Points First
        //
        Dictionary<Location.Room, List<BarricadeResult>> breachesByRoom = new Dictionary<Location.Room, List<BarricadeResult>>();

        // Groups damaged barricades by the room each entrance leads to. Only entrances that belong
        // to loc and took more than zero strength damage, as measured by the parser, are counted.
        foreach (KeyValuePair<Location.Entrance, BarricadeResult> enter_res in br.BarricadeResults)
        {
            Location.Entrance gate = enter_res.Key;
            var gate_barricade_damage = bnr.GetEntranceBarricadeStrengthDamage(gate);

            if (gate_barricade_damage > 0 && gate.Location == loc)
            {
                if (!breachesByRoom.ContainsKey(gate.LeadsToRoom))
                {
                    breachesByRoom.Add(gate.LeadsToRoom, new List<BarricadeResult>());
                }

                breachesByRoom[gate.LeadsToRoom].Add(enter_res.Value);
            }
        }

        //Report message.
        int breachesCount = 0;

        // Picks the long or the short style. More than two damaged rooms, or any single room with
        // more than two damaged entrances, makes breachesCount non-zero and selects the condensed
        // long message. Otherwise each room gets its own detailed clause.
        if (breachesByRoom.Count > 2)
        {
            breachesCount++;
        }
        else
        {
            foreach (KeyValuePair<Location.Room, List<BarricadeResult>> room_breaches in breachesByRoom)
            {
                if (room_breaches.Value.Count > 2)
                {
                    breachesCount++;
                }
            }
        }

        // Long style: the entrance count is summed over every room. For example, 4 rooms with one
        // damaged entrance each gives "<four> barricaded entrances leading to the <location> took
        // some damage."
        if (breachesCount > 0)
        {
            //
            //The long message
            //
            List<string> breachedAreas = new List<string>();
            int num_breaches = 0;

            foreach (KeyValuePair<Location.Room, List<BarricadeResult>> room_breaches in breachesByRoom)
            {
                breachedAreas.Add(room_breaches.Key.Name);

                num_breaches += room_breaches.Value.Count;
            }

            if (breachedAreas.Count >= 3)
            {
                return (Utility.ToWord(num_breaches) + " barricaded " + HelperFunctions.NounToPlural(num_breaches, "entrance", "entrances")
            + " leading to the " + loc.Name.ToLower() + " took some damage. ").ToFormattedSentence(false);
            }
            else
            {
                // With one or two rooms in the long style, the rooms are named instead of the
                // location. This branch is reached only because one of those rooms had three or
                // more damaged entrances.
                return (HelperFunctions.NounToPlural(num_breaches, "An entrance", "Entrances") + " leading to the " + HelperFunctions.GetStringSeq(breachedAreas, 0).ToLower() + " took some damage. ").ToFormattedSentence(false);
            }
        }
        else
        {
            // Short style: each room gets one clause, and the clauses are joined into a single
            // sentence at the end.
            List<string> entrance_breach_reports = new List<string>();

            //
            // The short messages
            //
            foreach (KeyValuePair<Location.Room, List<BarricadeResult>> room_breaches in breachesByRoom)
            {
                List<string> heavy_breaches_strings = new List<string>(); ;
                List<string> light_breaches_strings = new List<string>();

                int heavy_breaches = 0;
                int heavy_window_breaches = 0;
                int light_breaches = 0;
                int light_window_breaches = 0;

                foreach (BarricadeResult breach in room_breaches.Value)
                {
                    // Damage above 30 counts as heavy and damage from 1 to 30 counts as light.
                    // Doors and windows are tallied separately within each band so each can be
                    // counted and pluralised on its own.
                    if (bnr.GetEntranceBarricadeStrengthDamage(breach.Entrance) > 30)
                    {
                        string entrance_thing = "door";

                        if (breach.Entrance.IsWindow)
                        {
                            entrance_thing = "window";

                            heavy_window_breaches++;
                        }
                        else
                        {
                            heavy_breaches++;
                        }

                        heavy_breaches_strings.Add(entrance_thing);
                    }
                    else if (bnr.GetEntranceBarricadeStrengthDamage(breach.Entrance) > 0)
                    {
                        string entrance_thing = "door";

                        if (breach.Entrance.IsWindow)
                        {
                            entrance_thing = "window";

                            light_window_breaches++;
                        }
                        else
                        {
                            light_breaches++;
                        }

                        light_breaches_strings.Add(entrance_thing);
                    }
                }

                //
                // Heavy breaches report
                //
                List<string> heavy_breaches_details = new List<string>();

                if (heavy_breaches > 0)
                {
                    string this_count = "a";

                    if (heavy_breaches > 1)
                    {
                        this_count = Utility.ToWord(heavy_breaches);
                    }

                    string statement = this_count + " " + Pluraliser(heavy_breaches, "door", "doors");

                    heavy_breaches_details.Add(statement); 
                }

                if (heavy_window_breaches > 0)
                {
                    string this_count = "a";

                    if (heavy_window_breaches > 1)
                    {
                        this_count = Utility.ToWord(heavy_window_breaches);
                    }

                    string statement = this_count + " " + Pluraliser(heavy_window_breaches, "window", "windows");

                    heavy_breaches_details.Add(statement); 
                }

                //
                // Light breaches report
                //
                List<string> light_breaches_details = new List<string>();

                if (light_breaches > 0)
                {
                    string this_count = "a";

                    if (light_breaches > 1)
                    {
                        this_count = Utility.ToWord(light_breaches);
                    }

                    string statement = this_count + " " + Pluraliser(light_breaches, "door", "doors");

                    light_breaches_details.Add(statement); 
                }

                if (light_window_breaches > 0)
                {
                    string this_count = "a";

                    if (light_window_breaches > 1)
                    {
                        this_count = Utility.ToWord(light_window_breaches);
                    }

                    string statement = this_count + " " + Pluraliser(light_window_breaches, "window", "windows");

                    light_breaches_details.Add(statement); 
                }

                //
                // Summary
                //
                string heavy_breaches_statement = (heavy_breaches_details.GetStringSeq(0) ?? "").ToLower();

                // Both statements are lowercased and fall back to "" when their detail list is
                // empty. The branch chosen below depends on which of the two is empty.
                string light_breaches_statement = (light_breaches_details.GetStringSeq(0) ?? "").ToLower();

                //
                //Create final statement
                //
                string breach_report = null;

                // Only heavy damage gives "<a barricade covering> ... took massive damage during
                // the attack". Both kinds combine into one clause joined by ", while". For
                // example, a kitchen door with 40 damage and a window with 10 gives "a barricade
                // covering a door leading to the kitchen took massive damage during the attack,
                // while a barricade covering a window received only minor damage".
                if (heavy_breaches_statement != "" && light_breaches_statement == "")
                {
                    string word = "a barricade covering";

                    if (heavy_breaches + heavy_window_breaches > 1)
                    {
                        word = "barricades covering";
                    }

                    heavy_breaches_statement = word + " " + heavy_breaches_statement;

                    breach_report += heavy_breaches_statement + " leading to the "
                            + room_breaches.Key.Name.ToLower() + " took massive damage during the attack";
                }
                else if (heavy_breaches_statement != "" && light_breaches_statement != "")
                {
                    string word = "a barricade covering";

                    if (heavy_breaches + heavy_window_breaches > 1)
                    {
                        word = "barricades covering";
                    }

                    heavy_breaches_statement = word + " " + heavy_breaches_statement;

                    string word2 = "a barricade covering";

                    if (light_breaches + light_window_breaches > 1)
                    {
                        word2 = "barricades covering";
                    }

                    light_breaches_statement = word2 + " " + light_breaches_statement;

                    breach_report += heavy_breaches_statement
                        + " leading to the " + room_breaches.Key.Name.ToLower() + " took massive damage during the attack" + ", while "
                        + light_breaches_statement + " received only minor damage";
                }
                else if (heavy_breaches_statement == "")
                {
                    string word = "a barricade covering";

                    if (light_breaches + light_window_breaches > 1)
                    {
                        word = "barricades covering";
                    }

                    light_breaches_statement = word + " " + light_breaches_statement;

                    breach_report += light_breaches_statement + " leading to the "
                            + room_breaches.Key.Name.ToLower() + " received some minor damage";
                }

                entrance_breach_reports.Add(breach_report);

            }

            // When there are no damaged rooms the list is empty. In that case the joined result is
            // returned unformatted rather than passed through ToFormattedSentence.
            string final_entrance_breach_reports = entrance_breach_reports.GetStringSeq(0);

            if (final_entrance_breach_reports != "" && final_entrance_breach_reports != null)
            {
                return final_entrance_breach_reports.ToFormattedSentence(true);
            }

            return final_entrance_breach_reports;
        }
    }

    /// <summary>
    /// Judges the battle won unless the survivors still at loc are 25% or fewer of everyone who
    /// fought, alive or dead. The zombie counts fetched below do not take part in the decision.
    /// </summary>
    private static bool SurvivorsWonAlt(BattleResult br, Location loc)
    {
        //
        // This function will determine if a battle where zombies were killed by survivors resulted in a win or loss
        // The default action is to check if some survivors stayed in the location
        // but if zombies got every survivor until the last one - the loss should be credited
        //

        BattleNarrativeParser bnr = new BattleNarrativeParser(br, loc);

        //
        // Get killed and all zombie count
        //
        int all_zombies = bnr.GetTotalZombiesInvolved();
        int killed_zombies = bnr.GetTotalZombiesKilled();


        //
        // Check if there are any survivors left inside
        //

        SurvivorCollection all_survivors = new SurvivorCollection();
        all_survivors.AddRange(br.SurvivorsAlive);
        all_survivors.AddRange(br.SurvivorsKilled);

        // For example, 1 of 4 survivors remaining gives 0.25, which counts as a loss, while 2 of 4
        // gives 0.5, a win. If no survivors fought, 0f/0f is NaN, the comparison is false and the
        // result is true.
        if ((((float)(loc.Survivors.Count)) / ((float)all_survivors.Count)) <= .25)
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Organizes the survivors by death rooms and returns a string with each room's deaths
    /// </summary>
    /// <returns>string</returns>
    private static Dictionary<Location.Room, string> SurvivorDeathStringsByRoom(BattleResult br, BattleNarrativeParser bnr, ScoreCollection<Location.Room> battle_rooms, SurvivorCollection s_s)
    {
        // Maps each room in battle_rooms that saw at least one survivor death to a sentence
        // describing those deaths. Rooms with no deaths get no key, so callers must check
        // ContainsKey.
        Dictionary<Location.Room, string> survivor_deaths_str_by_room = new Dictionary<Location.Room, string>();

        //Handle all survivors that died in this location.
        Dictionary<Location.Room, SurvivorCollection> survivorsPerishedByRoom = CombatHelpers.PerishedSurvivorsByRoom(br);

        // Iterates battle_rooms, which ProcessBattleResultsForLocation passes sorted by carnage,
        // so room lookups follow that order; the bnr and s_s parameters are not read.
        foreach (Location.Room room in battle_rooms)
        {
            if (survivorsPerishedByRoom.ContainsKey(room))
            {
                SurvivorCollection survivors_killed = survivorsPerishedByRoom[room];

                if (survivors_killed.Count > 0)
                {
                    survivor_deaths_str_by_room.Add(room, SurvivorInjuryString(br, survivors_killed));
                }
            }
        }

        return survivor_deaths_str_by_room;
    }

    /// <summary>
    /// Describes entrances that zombies actually got through, grouped by the room they lead to. It
    /// returns null when no entrance let a zombie pass, and the caller treats that as no breach.
    /// </summary>
    private static string BreachReportByRoom(BattleResult br, BattleNarrativeParser bnr)
    {
        Dictionary<Location.Room, List<BarricadeResult>> breachesByRoom = new Dictionary<Location.Room, List<BarricadeResult>>();

        int total_ppl = 0;

        foreach (KeyValuePair<Location.Entrance, BarricadeResult> enter_res in br.BarricadeResults)
        {
            Location.Entrance gate = enter_res.Key;

            // Entrances with zero passages are ignored, so a room appears only if at least one
            // zombie reached it.
            if (enter_res.Value.ZombiesPassedThrough > 0)
            {
                total_ppl += enter_res.Value.ZombiesPassedThrough;

                if (!breachesByRoom.ContainsKey(gate.LeadsToRoom))
                {
                    breachesByRoom.Add(gate.LeadsToRoom, new List<BarricadeResult>());
                }

                breachesByRoom[gate.LeadsToRoom].Add(enter_res.Value);
            }
        }

        //Add actual break in report
        List<string> zombie_breakin_reports = new List<string>();

        // For each room, sums the zombies that came in and counts breached doors and windows
        // separately, so the wording can give, for example, "two doors" and "a window".
        foreach (KeyValuePair<Location.Room, List<BarricadeResult>> room_breaches in breachesByRoom)
        {
            int people_count = 0;
            int normal_breaches = 0;
            int window_breaches = 0;

            foreach (BarricadeResult breach in room_breaches.Value)
            {
                people_count += breach.ZombiesPassedThrough;

                if (breach.Entrance.IsWindow)
                {
                    window_breaches++;
                }
                else
                {
                    normal_breaches++;
                }
            }

            //
            // Report statement
            //

            string normal_breaches_str = null;
            string window_breaches_str = null;


            List<string> breacheS = new List<string>();

            if (normal_breaches > 0)
            {
                string count = "a";

                if (normal_breaches > 1)
                {
                    count = Utility.ToWord(normal_breaches).ToLower();
                }

                normal_breaches_str = count + " " + Pluraliser(normal_breaches, "door", "doors");

                breacheS.Add(normal_breaches_str.ToLower());
            }

            if (window_breaches > 0)
            {
                string count = "a";

                if (window_breaches > 1)
                {
                    count = Utility.ToWord(window_breaches).ToLower();
                }

                window_breaches_str = count + " " + Pluraliser(window_breaches, "window", "windows");

                breacheS.Add(window_breaches_str.ToLower());
            }

            string breaches_str = breacheS.GetStringSeq(0);

            //
            // Verb pick
            //
            string was_were = "was";

            // The verb agrees with the total number of breached entrances in the room, not with
            // the number of zombies.
            if (normal_breaches + window_breaches > 1)
            {
                was_were = "were";
            }

            //
            // Person count pick
            //
            string count_str = "a";

            // The zombie count uses "a" for one and the spelled number for more. For example, 3
            // zombies through one door gives "three zombies" and "was".
            if (people_count > 1)
            {
                count_str = Utility.ToWord(people_count).ToLower();
            }

            //
            // Put the extra detailed description on each of them
            //
            if (Tortevik.GameManager.Random.Next(0, 1) == 1)
            {
                zombie_breakin_reports.Add(breaches_str
                    + " leading to the " + room_breaches.Key.Name.ToLower() + " " + was_were + " breached by "
                    + count_str + " " + Pluraliser(people_count, "zombie", "zombies"));
            }
            else
            {
                zombie_breakin_reports.Add(count_str + " " + Pluraliser(people_count, "zombie", "zombies")
                    + " burst through " + breaches_str + " leading to the " + room_breaches.Key.Name.ToLower());
            }

        }

        if (zombie_breakin_reports.Count == 0)
        {
            return null;
        }
        else
        {
            // Diagnostic output only; these values do not affect the returned report except that
            // zombies_inv is reused in the summaries below.
            int zombies_brc = bnr.GetTotalZombiesPassedThroughEntrances();
            int zombies_inv = bnr.GetTotalZombiesInvolved();

            InternalExtensions.StringToConsole("++BREACH CHECK++");
            InternalExtensions.StringToConsole(zombies_brc + " passed through barricades");
            InternalExtensions.StringToConsole(zombies_inv + " were involved");

            //Integrate statement.
            string final_breach_report = null;

            // The number of room reports picks the summary. More than seven gives a generic "burst
            // into the place". Three or four list the breached rooms. Two, or five to seven, give
            // "Our defenses didn't hold". Exactly one uses that room's own sentence. Every summary
            // except the single-room one states the total zombies faced.
            if (zombie_breakin_reports.Count > 7)
            {
                final_breach_report = "They burst into the place. In total, we faced " + Utility.ToWord(zombies_inv).ToLower() + " " + Pluraliser(zombies_inv, "zombie", "zombies") + "... ";
            }
            else if (zombie_breakin_reports.Count > 2 && zombie_breakin_reports.Count < 5)
            {
                List<string> breached_rooms_str = new List<string>();

                foreach (KeyValuePair<Location.Room, List<BarricadeResult>> room_breaches in breachesByRoom)
                {
                    string room_name_str = room_breaches.Key.Name;

                    // Room keys are already unique, but two different rooms can share a name.
                    // Deduplicating by name keeps a name from being listed twice.
                    if (!breached_rooms_str.Contains(room_name_str))
                    {
                        breached_rooms_str.Add(room_name_str);
                    }
                }

                final_breach_report = "They poured into the " + HelperFunctions.GetStringSeq(breached_rooms_str, 0).ToLower() + ". All up, we faced "
                    + Utility.ToWord(zombies_inv).ToLower() + " "
                    + Pluraliser(zombies_inv, "zombie", "zombies") + "... ";
            }
            else if (zombie_breakin_reports.Count > 1)
            {
                // ToWord's result is not lowercased here, unlike the other summaries, because the
                // number follows a sentence break.
                final_breach_report = "Our defenses didn't hold. " + Utility.ToWord(zombies_inv) + " "
                    + Pluraliser(zombies_inv, "zombie", "zombies") + " found a way inside... ";
            }
            else
            {
                // Single breached room: the one detailed report becomes the whole sentence.
                final_breach_report = zombie_breakin_reports.GetStringSeq(0) + ". ";
            }

            return final_breach_report.ToFormattedSentence(false);
        }
    }

    /// <summary>
    /// Concatenates the death or injury sentence for each survivor in s_s, each prefixed with the
    /// survivor's name. It returns null when none of them produced a sentence.
    /// </summary>
    private static string SurvivorInjuryString(BattleResult br, SurvivorCollection s_s)
    {
        string injuries_string = null;

        foreach (Survivor s in s_s)
        {
            string injuries_by_zombie_string = SingleSurvivorInjuryString(br, s, true);

            if (injuries_by_zombie_string != null)
            {
                injuries_string += injuries_by_zombie_string;
            }
        }

        return injuries_string;
    }

    /// <summary>
    /// Builds a sentence describing how a survivor was wounded or killed, from the limbs hit and the number of zombies involved.
    /// </summary>
    public static string SingleSurvivorInjuryString(BattleResult br, Survivor s, bool return_survivor_name_prefix = true)
    {
        string injuries_string = null;

        // Requires s to have an entry in br.SurvivorBattleResults. Unlike GetLatestInjuriesString,
        // neither this helper nor SurvivorLimbsHit checks ContainsKey first.
        Dictionary<Zombie, List<Tortevik.SurvivorManager.Injury>> injuries_per_zombie = CoreFunctions.HowSurvivorPerishedByZombie(br, s);

        //Get Collection of Zombies
        ZombieCollection zombies_involved = new ZombieCollection();

        // Only zombies that inflicted at least one injury become keys in injuries_per_zombie. The
        // zombie count therefore excludes attackers whose hits caused no injury.
        foreach (Zombie z in injuries_per_zombie.Keys)
        {
            zombies_involved.Add(z);
        }

        //Get the limbs hit
        List<string> limbs_list = CoreFunctions.SurvivorLimbsHit(br, s);

        // A survivor with no described injuries yields null, so SurvivorInjuryString skips them.
        if (limbs_list.Count > 0)
        {
            string limbs = limbs_list.GetStringSeq(0);

            //
            //Lets check if the limbs list are all in one type of wounds - if lots of wounds then choose "torn apart" statement
            //
            if (limbs_list.Count >= 5 && s.Dead)
            {
                // The wording has four cases, set by whether there are five or more injury
                // descriptions and whether s is dead. Many injuries and dead gives "torn apart".
                // Fewer and dead gives "killed after ... <limbs>". Many and alive gives "somehow
                // survived an assault". Fewer and alive gives "survived after being <limbs>".
                injuries_string += " was torn apart by " + Utility.ToWord(zombies_involved.Count).ToLower() + " " + CoreFunctions.Pluraliser(zombies_involved.Count, "zombie", "zombies") + ". ";
            }
            //
            //Very small amount of wounds - died combo
            //
            else if (limbs_list.Count < 5 && s.Dead)
            {
                injuries_string += " was killed after " + Utility.ToWord(zombies_involved.Count).ToLower() + " " + CoreFunctions.Pluraliser(zombies_involved.Count, "zombie", "zombies") + " " + limbs + ". ";
            }
            //
            //Lots of wounds - survivor
            //
            else if (limbs_list.Count >= 5 && s.Dead == false)
            {
                injuries_string += " somehow survived an assault by " + Utility.ToWord(zombies_involved.Count).ToLower() + " " + CoreFunctions.Pluraliser(zombies_involved.Count, "zombie", "zombies") + ". ";
            }
            //
            //Little wounds - survivor
            //
            else if (!s.Dead)
            {
                injuries_string += " survived after being " + limbs + " by " + Utility.ToWord(zombies_involved.Count).ToLower() + " " + CoreFunctions.Pluraliser(zombies_involved.Count, "zombie", "zombies") + ". ";
            }

            // The name is prepended only on request, so a caller can supply its own subject and
            // use the returned predicate alone.
            if (injuries_string != null && return_survivor_name_prefix)
            { 
                injuries_string = s.Name + injuries_string;
            }
        }

        return injuries_string;
    }

    /// <summary>
    /// Returns readable injury phrases for s. Paired injuries are merged, one-word phrases come
    /// first, and the last of those has the survivor's object pronoun appended.
    /// </summary>
    private static List<string> SurvivorLimbsHit(BattleResult br, Survivor s)
    {
        //
        //Quick get limbs hit
        //
        List<string> injury_list = new List<string>();

        // Like SingleSurvivorInjuryString, this indexes SurvivorBattleResults[s] directly, so s
        // must be present.
        foreach (Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
        {
            foreach (Injury injury in dr.Injuries)
            {
                // An injury is recorded by its own name unless that name, or the combined pair
                // name it belongs to, is already present. Duplicates and already-merged pairs are
                // therefore not added again.
                if (!injury_list.Contains(injury.PairName) && !injury_list.Contains(injury.Name))
                {
                    injury_list.Add(injury.Name);
                }

                // When an injury's partner is already listed, both single names are replaced by
                // the pair name. For example, injuries A and B that pair with each other under
                // name AB go [A], then [A, B], then [AB].
                if (injury_list.Contains(injury.PairsWith))
                {
                    injury_list.Remove(injury.PairsWith);
                    injury_list.Remove(injury.Name);

                    injury_list.Add(injury.PairName);
                }
            }
        }

        //
        //-> Describe the injury <-//
        //
        List<string> temp_list = new List<string>();

        if(injury_list.Count > 0)
        {
            foreach(string inj in injury_list)
            {
                // InjuryDescriber may return null. In that case the raw injury or pair name is
                // used, so every listed injury yields exactly one phrase.
                string description = CombatHelpers.InjuryDescriber(inj, s);
                
                if(description != null)
                {
                    temp_list.Add(description);
                }
                else
                {
                    temp_list.Add(inj);
                }
            }
        }
  
        //
        //Seperate 'singular block' injuries from multi-word injuries to prioritize the single-word injuries
        //
        List<string> wound_priority = new List<string>();
        List<string> wound_setdressing = new List<string>();

        foreach (string wound in temp_list)
        {
            // Counts whitespace-separated words. One-word phrases go to the priority list and
            // longer phrases to the set-dressing list. A phrase with no words matches neither and
            // is dropped.
            int num_wounds = Regex.Matches(wound, @"[\S]+").Count;

            if (num_wounds == 1)
            {
                wound_priority.Add(wound);
            }
            else if (num_wounds > 1)
            {
                wound_setdressing.Add(wound);
            }
        }

        // Appends "him" or "her" (from HimHer) to the last one-word phrase, so a sequence such as
        // "bit, scratched" ends as "scratched him".
        if (wound_priority.Count > 0)
        {
            string wound_last = wound_priority[wound_priority.Count - 1];
            wound_priority[wound_priority.IndexOf(wound_last)] = (wound_last + " " + s.HimHer().ToLower());
        }

        // Priority phrases come before multi-word ones. The count of this combined list is what
        // SingleSurvivorInjuryString compares against 5.
        List<string> limbs_list = new List<string>();

        limbs_list.AddRange(wound_priority);
        limbs_list.AddRange(wound_setdressing);

        return limbs_list;
    }

    /// <summary>
    /// Zombies involved minus zombies killed, both from a freshly built parser. The diagnostic
    /// print in ProcessBattleResultsForLocation uses this figure.
    /// </summary>
    private static int RemainingZombies(BattleResult br, Location loc)
    {
        //
        // Show Remaining Zombies Still Alive
        //
        BattleNarrativeParser bnr = new BattleNarrativeParser(br, loc);

        int total_zombies = bnr.GetTotalZombiesInvolved();
        int killed_zombies = bnr.GetTotalZombiesKilled();

        return (total_zombies - killed_zombies);
    }

    /// <summary>
    /// Concatenates per-survivor killing-blow text in the dictionary's enumeration order. It
    /// returns null for an empty dictionary.
    /// </summary>
    private static string GetKillingBlowStringPerAllSurvivors(BattleResult br, BattleNarrativeParser bnr, Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>> s_dict)
    {
        string killing_blow_statement = null;

        foreach (KeyValuePair<Survivor, List<BattleNarrativeParser.KillingBlow>> skb in s_dict)
        {
            killing_blow_statement += CombatHelpers.GetKillingBlowStringPerSurvivor(br, bnr, skb.Key, skb.Value);
        }

        return killing_blow_statement;
    }

    #region Word Replacement
    /// <summary>
    /// Chooses between word forms by count: 1 gives the singular, 0 or more than 1 the plural, as
    /// in "0 zombies" and "1 zombie".
    /// </summary>
    private static string Pluraliser(int i, string singular, string plural)
    {
        //Check
        if (i == 0)
        {
            return plural;
        }
        else if (i == 1)
        {
            return singular;
        }
        else if (i > 1)
        {
            return plural;
        }

        // Reached only for negative counts, which return null.
        return null;
    }
    #endregion

    /// <summary>
    /// Collects every zombie s dealt a killing result to. A survivor with no battle entry yields an
    /// empty collection.
    /// </summary>
    private static ZombieCollection ZombiesKilledBySurvivor(BattleResult br, Survivor s)
    {
        //
        // Get zombies that were killed in count
        //
        ZombieCollection survivor_killed_zombies_count = new ZombieCollection();

        if (br.SurvivorBattleResults.ContainsKey(s))
        {
            foreach (Zombie.DamageResult dr in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
            {
                if (dr.ZombieKilled)
                {
                    survivor_killed_zombies_count.Add(dr.Zombie);
                }
            }
        }

        return survivor_killed_zombies_count;
    }

    /// <summary>
    /// Groups the injuries a survivor received in an underlying BattleResult by the attacking zombie
    /// </summary>
    private static Dictionary<Zombie, List<Tortevik.SurvivorManager.Injury>> HowSurvivorPerishedByZombie(BattleResult br, Survivor s)
    {

        Dictionary<Zombie, List<Tortevik.SurvivorManager.Injury>> injuries_per_zombie = new Dictionary<Zombie, List<Tortevik.SurvivorManager.Injury>>();

        // Groups the survivor's injuries by the zombie that attacked. Damage results with no
        // injuries create no key.
        foreach(Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
        {
            foreach (Tortevik.SurvivorManager.Injury injury in dr.Injuries)
            {
                //Zombies involved
                if (injuries_per_zombie.ContainsKey(dr.AttackingZombie))
                {
                    injuries_per_zombie[dr.AttackingZombie].Add(injury);
                }
                else
                {
                    injuries_per_zombie[dr.AttackingZombie] = new List<Tortevik.SurvivorManager.Injury>();

                    injuries_per_zombie[dr.AttackingZombie].Add(injury);
                }
            }
        }

        return injuries_per_zombie;
    }

    /// <summary>
    /// Groups the injuries a survivor received in an underlying BattleResult by injury name
    /// </summary>
    private static Dictionary<string, List<Tortevik.SurvivorManager.Injury>> HowSurvivorPerishedByInjury(BattleResult br, Survivor s)
    {
        // Same grouping as above but keyed by injury name, so repeated hits of the same kind share
        // one list.
        Dictionary<string, List<Tortevik.SurvivorManager.Injury>> injuries_by_injury = new Dictionary<string, List<Tortevik.SurvivorManager.Injury>>();

        foreach (Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
        {
            foreach (Tortevik.SurvivorManager.Injury injury in dr.Injuries)
            {
                if (injuries_by_injury.ContainsKey(injury.Name))
                {
                    injuries_by_injury[injury.Name].Add(injury);
                }
                else
                {
                    injuries_by_injury[injury.Name] = new List<Tortevik.SurvivorManager.Injury>();

                    injuries_by_injury[injury.Name].Add(injury);
                }
            }
        }

        return injuries_by_injury;
    }

    /// <summary>
    /// Groups the damage results of zombies killed by the survivors by the room they died in
    /// </summary>
    private static Dictionary<Location.Room, List<Zombie.DamageResult>> KilledZombiesBattleReportsByRoom(BattleResult br, SurvivorCollection s_s, Location loc)
    {
        // Requires every survivor in s_s to have a battle entry. Each zombie kill is filed under
        // the room the zombie died in.
        Dictionary<Location.Room, List<Zombie.DamageResult>> killing_zombie_br_by_rooms = new Dictionary<Location.Room, List<Zombie.DamageResult>>();

        //Go through each killer
        foreach (Survivor participant in s_s)
        {
            //Go through their battle results aginst zombies
            foreach (Zombie.DamageResult dr in br.SurvivorBattleResults[participant].AttacksAgainstZombiesResults)
            {
                Zombie zombie = dr.Zombie;

                if (dr.ZombieKilled)
                {
                    // The room comes from the killed zombie's battle properties, not from where
                    // the survivor stood.
                    Location.Room room = zombie.BattleProperties.DiedInRoom;

                    if (killing_zombie_br_by_rooms.ContainsKey(room))
                    {
                        killing_zombie_br_by_rooms[room].Add(dr);
                    }
                    else
                    {
                        killing_zombie_br_by_rooms[room] = new List<Zombie.DamageResult>();

                        killing_zombie_br_by_rooms[room].Add(dr);
                    }
                }
            }
        }

        return killing_zombie_br_by_rooms;
    }

    /// <summary>
    /// Generate a string list of all killing blows made in this room organised by survivor
    /// </summary>
    private static string ZombieKillingBlowsInARoomToString(BattleResult br, BattleNarrativeParser bnr, Location.Room room, SurvivorCollection s_s)
    {
        string temp = null;

        // Only survivors with at least one kill in room get an entry, so survivors who scored no
        // kills there add no text.
        Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>> killing_blows_per_survivor_in_room = new Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>>();

        foreach (Survivor s in s_s)
        {
            List<BattleNarrativeParser.KillingBlow> kblow_room = new List<BattleNarrativeParser.KillingBlow>();

            foreach (var kblow in bnr.ListKillingZombieBlowsBySurvivor(s))
            {
                // Keeps only blows whose zombie died in this room, because the parser's list
                // covers the survivor's kills across all rooms.
                if (kblow.KilledZombie.BattleProperties.DiedInRoom == room)
                {
                    kblow_room.Add(kblow);
                }
            }

            if (kblow_room.Count > 0)
            {
                killing_blows_per_survivor_in_room.Add(s, kblow_room);
            }
        }

        temp = GetKillingBlowStringPerAllSurvivors(br, bnr, killing_blows_per_survivor_in_room);

        return temp;
    }
}
