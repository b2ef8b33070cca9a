/*
 * Runs the vaccine dilemma, in which survivors idling or searching at a hospital or university
 * find a possible cure and the player chooses between letting the demanding survivor inject it and
 * destroying it. The static hooks share state through the static fields and GameState.Globals.
 * Initialise sets the globals that the others read and returns the two answer prefixes, and
 * Conditions picks the location. LongDescription picks the smartest and the most demanding
 * survivor there, and the OnClick handlers depend on all three having run. Both answers write a
 * diary entry, send values to a debug helper and record the choice with the dilemma tracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.GameManager;
using static Tortevik.LocationManager;
using static Tortevik.GameManager.Collections;
using System.Windows.Forms;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;

public class ZafehouseScript_Dilemma_Vaccine
    {
        /// <summary>
        /// Location chosen by Conditions, or failing that by LongDescription; both answers read it.
        /// </summary>
        static Location d_location = null;
        /// <summary>
        /// Both survivors are set in LongDescription and read by both answers, so they are null if
        /// an answer runs before LongDescription.
        /// </summary>
        static Survivor demanding_survivor = null;
        static Survivor smartest_survivor = null;
        /// <summary>
        /// Only these location types can host the dilemma.
        /// </summary>
        static List<LocationTypes> potentialLocTypes = new List<LocationTypes>() { LocationTypes.Hospital, LocationTypes.University};
        /// <summary>
        /// Fetched in Initialise by the dilemma's short description, bound to the location in
        /// LongDescription, and given the choice and result by the answers.
        /// </summary>
        static DilemmaTracker tracker;
        static List<GameModes> gameModes = new List<GameModes>() { GameModes.Rescue, GameModes.Repair, GameModes.Survive };

        /*
         * DEBUGGING FUNCTIONS
         */
        public static void OutputDilemmaStatus()
        {
            EntryBuilder eb = new EntryBuilder();
            eb.AddString("--- Vaccine Status ---");
            // These casts expect the globals set by Dilemma_Vaccine_Initialise to be present.
            eb.AddString("Complete: " + ((bool)GameState.Globals["VaccineComplete"]).ToString());
            Survivor vac_s = (Survivor)GameState.Globals["VaccinatedSurvivor"];
            string vac_s_name = "None";
            // VaccinatedSurvivor stays null until the first answer cures someone.
            if (vac_s != null)
                vac_s_name = vac_s.Name;
            eb.AddString("Vaccinated survivor: " + vac_s_name);
            eb.WriteToDebugger();
            
        }
        // ##################### DILEMMA STUFF ######################

        public static List<string> Dilemma_Vaccine_Initialise(ref EventsManager.Dilemma _d)
        {
            tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

            List<string> pn = new List<string>();

            // Each name matches the prefix of an answer's methods, so VaccineAnswer pairs with
            // Dilemma_VaccineAnswer_ShortDescription and Dilemma_VaccineAnswer_OnClick below.
            pn.Add("VaccineAnswer");
            pn.Add("VaccineAnswer2");

            //Initialise temporary global variables
            GameState.Globals["VaccineComplete"] = false; //Set to true after we've discovered the vaccine
            GameState.Globals["VaccineDenied"] = false;
            GameState.Globals["VaccinatedSurvivor"] = null; //Will be a survivor object if the testing survivor doesn't die
            // Random.Next excludes its upper bound, so the delay is 4 to 7 days, drawn once per
            // initialisation.
            GameState.Globals["VaccineDelayDays"] = GameManager.Random.Next(4, 8); //No of days we wait before doing this dilemma
            GameState.Globals["VaccineLastDate"] = null;

            _d.PhotoTexture = InterfaceManager.TextureAssets["vaccine_1_syringe.jpg"];
            return pn;
        }

        public static bool Dilemma_Vaccine_Conditions(ref EventsManager.Dilemma _d)
        {
            //Can only occur in Normal, Eternal Night and Sandbox games
            if (!gameModes.Contains(GameState.GameMode)) 
                return false;

            //Don't bother once we have a vaccine
            if ((bool)GameState.Globals["VaccineComplete"] == true)
                return false;

            //Only produce a new Vaccine dilemma after some in-game days have passed since the old one
            if (GameState.Globals["VaccineLastDate"] != null)
            {
                // Counts whole days since the last offer: with a 5-day delay, an offer 3 days ago
                // blocks this one and an offer 5 days ago does not.
                if ((GameManager.CurrentDate - (DateTime) GameState.Globals["VaccineLastDate"]).Days < (int)GameState.Globals["VaccineDelayDays"])
                    return false;
            }

           if (!HelperFunctions.DilemmaPass(0.25f, 60))
              return false;

            // Cleared so that a location from an earlier check does not carry over when no
            // candidate is found.
            d_location = null;

            List<Location> potLocs = new List<Location>();

            //At least two survivors with decent wits and acumen idling or searching in a potential location
            foreach (Survivor s in GameState.Survivors.LivingSurvivors)
            {
                // Each location is checked once, and only when it has more than one survivor and
                // is a hospital or university.
                if (s.Location != null && s.Location.Survivors.Count > 1 && potentialLocTypes.Contains(s.Location.LocationType) && !potLocs.Contains(s.Location)) {

                    SurvivorCollection surv1 = new SurvivorCollection();
                    //find survivors searching in the location
                    int wits = 0;
                    int acumen = 0;
                    // Only survivors on idle, ExploreLocation or SearchRooms tasks count, and
                    // their full wits and acumen are summed for the location.
                    foreach (Task t in s.Location.ActiveTasks)
                    {
                        if (t.IsIdleTask || t.Name == "ExploreLocation" || t.Name == "SearchRooms")
                        {
                            foreach (Survivor s2 in t.AssignedSurvivors)
                            {
                                surv1.Add(s2);
                                wits += s2.Statistics.Wits.Full;
                                acumen += s2.Statistics.Acumen.Full;
                            }
                            
                        }
                    }

                    // Needs two or more such survivors and both sums above 5: wits of 3 + 3 = 6
                    // passes, but acumen of 2 + 3 = 5 fails.
                    if (surv1.Count > 1 && acumen > 5 && wits > 5) {
                        potLocs.Add(s.Location);
                    }


                }
            }

            if (potLocs.Count > 0)
            {
                // Shuffling and then taking the first entry picks one candidate at random, and the
                // date stored here starts the delay checked above.
                GameManager.Functions.ShuffleList<Location>(ref potLocs);
                GameState.Globals["VaccineLastDate"] = GameManager.CurrentDate;
                d_location = potLocs[0];
                _d.Location = potLocs[0];
                return true;
            }
            else
                return false;

        }

        public static string Dilemma_Vaccine_ShortDescription(ref EventsManager.Dilemma _d)
        {
            return "Vaccine";
        }

        public static string Dilemma_Vaccine_LongDescription(ref EventsManager.Dilemma _d)
        {
            // In case no location has been chosen yet
            if (d_location == null)
            {
                // Falls back to the selected location when Conditions set none, and starts the
                // delay from the current date.
                d_location = GameState.Locations.SelectedLocation;
                _d.Location = d_location;
                GameState.Globals["VaccineLastDate"] = GameManager.CurrentDate;
            }

            // Both picks are made from everyone at the location, not only the searchers counted in
            // Conditions, so one survivor can be both the smartest and the demanding one.
            smartest_survivor = GetSmartest(d_location.Survivors);
            demanding_survivor = GetDemanding(d_location.Survivors);

            string s = d_location.Survivors.ToString() + " think they've found a cure in a research laboratory. " + smartest_survivor.Name + " says it might also make someone immune to the infection. \n\n" + demanding_survivor.Name + " is demanding to take it now. " + demanding_survivor.HeShe() + " doesn't look like " + demanding_survivor.HeShe().ToLower() + "'ll take no for an answer. ";
            tracker.Initialise(d_location);

            return s;
        }

        public static string Dilemma_Vaccine_OnClick(ref EventsManager.Dilemma _d)
        {
            return null;
        }

        public static string Dilemma_VaccineAnswer_ShortDescription(ref EventsManager.Dilemma _d)
        {
            return "Try it.";
        }
        public static string Dilemma_VaccineAnswer_OnClick(ref EventsManager.Dilemma _d)
        {
            // The choice is recorded before the outcome is known, whereas the second answer
            // records it only at the end.
            tracker.StoreChoice(_d.ShortDescription);

            DebugHelper dh = new DebugHelper("VACCINE DEBUG - ANSWER 1");
            dh.Add("Location", d_location);
            dh.Add("Demanding survivor", demanding_survivor);

            // find someone other than the demanding survivor in the chosen location
            Location loc = d_location;

            // This log's just for flavour and doesn't have logical consequences. Not easy to distinguish between positive and negative results and more complicated than other dilemmas
            string f = d_location.Survivors.ToString() + " found a syringe full of something they thought might be a cure. " + smartest_survivor.Name + " said it might also make someone immune to the infection. \n\n" + demanding_survivor.Name + " demanded to try it and wouldn't take no for an answer. ";
            SurvivorCollection bystanders = new SurvivorCollection();
            // Bystanders are everyone at the location except the demanding survivor. With exactly
            // one bystander, the text names that person instead of using "We".
            foreach (Survivor s in d_location.Survivors)
            {
                if (s != demanding_survivor)
                    bystanders.Add(s);
            }
            dh.Add("Bystanders", bystanders);

            // This may be a little use generic and tenuous
            string others = "We";
            if (bystanders.Count == 1)
                others = bystanders[0].Name;
            
            f += "\n\n" + others + " let " + demanding_survivor.HimHer().ToLower() + " take it. ";

            // some logic: chance of recovery is based on vigour, stamina, wits of the group and relationships

            int chance = 0;
            dh.Add("Chance of success (base)", chance);

            // The chance sums the demanding survivor's full vigour, their stamina divided by ten
            // with integer division, the full wits of every present survivor including their own,
            // and the rounded-up average relationship score. For example, vigour 5, stamina 85
            // (adds 8), wits 4 + 3 + 6 (adds 13) and an average of 2.3 (adds 3) give 29.
            chance += demanding_survivor.Statistics.Vigour.Full;
            dh.Add("Chance (after vigour)", chance);

            // Stamina doesn't feature enough in calcs
            chance += (int)demanding_survivor.Stamina / 10;
            dh.Add("Chance (after stamina)", chance);

            foreach (Survivor s in d_location.Survivors)
                chance += s.Statistics.Wits.Full;
            dh.Add("Chance (after group wits)", chance);

            chance += (int)Math.Ceiling(d_location.Survivors.GetAverageRelationshipScore());
            dh.Add("Chance (after relations)", chance);

            // The chance is capped at 45 and compared with a roll of 0 to 49, so the best survival
            // odds are 45 in 50. The example's 29 survives 29 times in 50, and a total of 0 or
            // less never survives.
            if (chance > 45)
                chance = 45;
            dh.Add("Final chance", chance);

            Boolean survive = false;
            if (chance > GameManager.Random.Next(0, 50))
                survive = true;
            dh.Add("Survived", survive);
                
            // Check for fatalities first
            if (!survive)
            {
                // Each outcome branch writes its own diary entry, sends the debug values, stores
                // its result and returns, so only one of dead, cured or mutated is recorded.
                f += "\n\n";
                string[] how = new string[] { "coughed, burped, fainted and didn't wake up. " , "vomited until " + demanding_survivor.HeShe().ToLower() + " died. ", "howled in pain, then fell down and died. ", "appeared to be fine. " + demanding_survivor.HeShe() + " sat down to take a rest, but didn't wake up. " };
                f += "It didn't work. After we injected " + demanding_survivor.Name + " " + demanding_survivor.HeShe().ToLower() + " " + how[GameManager.Random.Next(0, how.Length - 1)];
                f += "Guess we weren't smart enough, or maybe " + demanding_survivor.Name + " just wasn't fit enough. ";
                demanding_survivor.Kill("Dilemma | Vaccine caused survivor to die");

                f += "\n\n" + d_location.Survivors.AdjustRelationshipsOnDeathWithString(demanding_survivor);
                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(f, loc));
                dh.OutputToDebugger();
                tracker.StoreResultVariables("Survivor state", "Dead");
                return null;
            }
            // followed by cures
            bool cured = false;
            // A second, independent roll with the same chance decides the cure, so at the cap a
            // survivor is cured 0.9 × 0.9 = 81% of the time.
            if (chance > GameManager.Random.Next(0, 50))
                cured = true;
            dh.Add("Cured", cured);

            if (cured) {
                f += "\n\n";
                // This is the survivor that OutputDilemmaStatus later reports.
                GameState.Globals["VaccinatedSurvivor"] = demanding_survivor;
                SteamManager.FastCompleteAchievement("ZD_DILEMMA_VACCINEWORKED");

                // Only an infected survivor has the infection removed and counts towards
                // SurvivorsCured, while the immunity set below is granted either way.
                if (demanding_survivor.ZombieInfectionProgression != Survivor.ZombieInfectionLevels.None) {
                    f += "It started working almost immediately. ";
                    f += demanding_survivor.Name + " is no longer infected, and we suspect " + demanding_survivor.HeShe().ToLower() + "'ll stay that way";
                    demanding_survivor.RemoveInfection();
                    GameManager.RecordKeeper.IncrementValue("SurvivorsCured");
                } else {
                    f += "It's hard to know if it worked, but at least it didn't kill " + demanding_survivor.HimHer().ToLower() + ". ";
                }
                dh.Add("Was infected", !(demanding_survivor.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.None));



                demanding_survivor.ImmuneToInfection = true;
                GameManager.RecordKeeper.IncrementValue("SurvivorsImmune");

                // Make anyone who disliked the demanding survivor wary and cheesed off
                SurvivorCollection jealous = new SurvivorCollection();

                foreach (Survivor s in d_location.Survivors)
                {
                    if (s != demanding_survivor)
                    {
                        // A bystander joins the jealous list when GetPrejudiceDirection for
                        // (bystander, demanding survivor) is SecondToFirst or Both. That pair then
                        // takes a negative experience of weight 3.
                        if (GetPrejudiceDirection(s, demanding_survivor) == PrejudiceDirection.SecondToFirst || GetPrejudiceDirection(s, demanding_survivor) == PrejudiceDirection.Both) {
                            jealous.Add(s);
                            SurvivorCollection sc = new SurvivorCollection { s, demanding_survivor };
                            sc.ApplyNegativeExperience(3f);
                        }
                    }
                }
                dh.Add("Jealous survivors", jealous);

                // The sentence about jealous survivors is added only if there are any.
                if (jealous.Count > 0) { 
                    f += "\n\n" + jealous.ToString() + " " + jealous.IsAre().ToLower() + "n't happy about giving the cure to " + demanding_survivor.Name + ". ";
                }

                   

                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(f, loc));
                dh.OutputToDebugger();
                tracker.StoreResultVariables("Survivor state", "Cured");
                return null;
            }

            // Mutation
            if (!cured)
            {
                // Reached only when the survivor lived and the cure roll failed.
                f += "\n\n";
                f += "We knew immediately that it didn't work, but at least it didn't kill " + demanding_survivor.HimHer().ToLower() + ". ";
                f += "After the injection, " + demanding_survivor.HeShe().ToLower() + " said " + demanding_survivor.HeShe().ToLower() + " felt strange. We should keep an eye on " + demanding_survivor.HimHer().ToLower() + ". ";
                // Don't kill the experiment
                // Shift the demanding survivor's stats for a long while as side effects

                demanding_survivor.Statistics.Wits.AddModifier("Side effects", GameManager.Random.Next(2000, 4000), (int)Math.Ceiling(demanding_survivor.Statistics.Wits.BaseValue * (GameManager.Random.Next(50, 100) / 100f) * UpOrDown()));
                demanding_survivor.Statistics.Grit.AddModifier("Side effects", GameManager.Random.Next(2000, 4000), (int)Math.Ceiling(demanding_survivor.Statistics.Grit.BaseValue * (GameManager.Random.Next(50, 100) / 100f) * UpOrDown()));
                demanding_survivor.Statistics.Acumen.AddModifier("Side effects", GameManager.Random.Next(2000, 4000), (int)Math.Ceiling(demanding_survivor.Statistics.Acumen.BaseValue * (GameManager.Random.Next(50, 100) / 100f) * UpOrDown()));
                demanding_survivor.Statistics.Vigour.AddModifier("Side effects", GameManager.Random.Next(2000, 4000), (int)Math.Ceiling(demanding_survivor.Statistics.Vigour.BaseValue * (GameManager.Random.Next(50, 100) / 100f) * UpOrDown()));

                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(f, loc));
                dh.OutputToDebugger();
                tracker.StoreResultVariables("Survivor state", "Mutated");
                return null;
            }
            return null;
        }

        

        public static string Dilemma_VaccineAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
        {
            return "Destroy it.";
        }
        public static string Dilemma_VaccineAnswer2_OnClick(ref EventsManager.Dilemma _d)
        {
            // find someone other than the demanding survivor in the chosen location
            DebugHelper dh = new DebugHelper("VACCINE DEBUG - ANSWER 2");
            dh.Add("Location", d_location);
            dh.Add("Demanding survivor", demanding_survivor);

            Location loc = d_location;

            string f = d_location.Survivors.ToString() + " found a syringe full of something they thought might be a cure. " + smartest_survivor.Name + " said it might also make someone immune to the infection. \n\n" + demanding_survivor.Name + " demanded to try it and wouldn't take no for an answer. ";
            SurvivorCollection bystanders = new SurvivorCollection();
            foreach (Survivor s in d_location.Survivors)
            {
                if (s != demanding_survivor)
                    bystanders.Add(s);
            }
            dh.Add("Bystanders", bystanders);

            // This may be a little use generic and tenuous
            string others = "we";
            if (bystanders.Count == 1)
                others = bystanders[0].Name;

            // They destroy it and the demanding survivor attacks someone
            f += "\n\nIt was too risky so " + others + " refused and took the syringe from " + demanding_survivor.Name + ". ";

            // Prefers the survivor whose relationship with the demanding survivor is the worst
            // below 3; if there is none, a random bystander is hit.
            Survivor injured_s = GetWorstRelationshipWithSurvivor(demanding_survivor, d_location.Survivors);
            if (injured_s != null)
            {
                f += demanding_survivor.HeShe() + " was furious and went straight for " + injured_s.Name;
                f += ", giving " + injured_s.HimHer().ToLower() + " " + HelperFunctions.CauseInjury(injured_s, null, "Dilemma | Destroy vaccine, angered survivor").ToLower() + ". ";
            }
            else
            {
                // With a single bystander the range is Next(0, 0), which gives index 0.
                injured_s = bystanders[GameManager.Random.Next(0, bystanders.Count - 1)];
                f += demanding_survivor.HeShe() + " was furious and lashed out wildly, giving " + injured_s.Name + " " + HelperFunctions.CauseInjury(injured_s, null, "Dilemma | Destroy vaccine, angered survivor").ToLower() + ". ";
            }

            // The demanding survivor and the injured survivor fall out, unless the injured survivor died
            if (!injured_s.Dead)
            {
                SurvivorCollection angry_sc = new SurvivorCollection() { demanding_survivor, injured_s };
                angry_sc.ApplyNegativeExperience(3f);
            }
            dh.Add("Injured survivor", injured_s);

            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(f, loc));
            dh.OutputToDebugger();

            // Here the choice is stored last, after the injury has been applied.
            tracker.StoreChoice(_d.ShortDescription);
            return null;
        }

        public static int UpOrDown()
        {
            
            // Returns 1 when the draw is 0 and -1 otherwise.
            if (GameManager.Random.Next(0, 1) == 0)
                return 1;
            else
                return -1;
        }

        /// <summary>
        /// Returns the survivor in the group with the highest wits stat
        /// </summary>
        /// <param name="s_s"></param>
        /// <returns></returns>
        public static Survivor GetSmartest(SurvivorCollection s_s)
        {
            // Starting at -1 lets any non-negative wits win. On a tie the earlier survivor is
            // kept, and an empty group yields null.
            int best_wits = -1;
            Survivor smartest = null;
            foreach (Survivor s in s_s)
            {
                if (s.Statistics.Wits.Full > best_wits)
                {
                    smartest = s;
                    best_wits = s.Statistics.Wits.Full;
                }
            }
            return smartest;
        }

        /// <summary>
        /// Returns the survivor in the group who's most likely to need the vaccine. Include: infection level, nearby trustworthiness
        /// </summary>
        /// <param name="s_s"></param>
        /// <returns></returns>
        public static Survivor GetDemanding(SurvivorCollection s_s)
        {
            //using scoring system, where the higher the score the more urgent the claim
            ScoreCollection<Survivor> sc = new ScoreCollection<Survivor>();
            foreach (Survivor s in s_s)
            {

                // Each survivor scores by infection level, from 100 for Fatal down to 20 for
                // VeryLow (0 when there is none), plus 10 minus their average relationship with
                // the group. For example, High (50) with an average of 4 scores 56, which beats an
                // uninfected survivor averaging 2, who scores 8.
                float rate = 0f;
                // Stinky zombification level
                if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.Fatal)
                    rate += 100f;
                else if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.VeryHigh)
                    rate += 60f;
                else if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.High)
                    rate += 50f;
                else if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.Medium)
                    rate += 40f;
                else if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.Low)
                    rate += 30f;
                else if (s.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.VeryLow)
                    rate += 20f;

                // Smuckiness
                rate += 10f - GetAverageRelationshipsWithGroup(s, s_s);
                    
                sc.Add(s, rate);
            }
            // Sorted in descending order so that index 0 holds the highest score.
            sc.Sort(SortModes.Descending);
            return sc[0];
        }

        /// <summary>
        /// Returns average relationship score for a survivor in a collection. If -1 there are no other survivors in the collection. 
        /// </summary>
        /// <param name="s"></param>
        /// <param name="s_s"></param>
        /// <returns></returns>
        public static float GetAverageRelationshipsWithGroup(Survivor s, SurvivorCollection s_s)
        {
            // Returns -1 when nobody else is in the collection. A survivor who is not in a
            // one-member collection is still averaged against that member.
            if (s_s.Count == 0 || (s_s.Count == 1 && s_s[0] == s))
                return -1;
            float total = 0f;
            float found = 0;


            foreach (Survivor s2 in s_s)
            {
                if (s != s2)
                {
                    total += Relationships[s, s2].Score;
                    found++;
                }
            }
            // A total of exactly 0 returns 0, and a positive total returns the mean, so scores of
            // 4 and 2 give 3. Any other total returns -1.
            if (found > 0 && total == 0)
                return total;
            else if (found > 0 && total > 0)
                return total / found;
            else
                return -1;
        }

        private static void HatesEveryoneAtLocation(Location loc, Survivor angry_s)
        {
            foreach (Survivor s in loc.Survivors)
            {
                // Random.Next(1, 1) returns 1, so every other survivor at the location shares a
                // negative experience of weight 1 with the angry survivor.
                if (s != angry_s && GameManager.Random.Next(1, 1) == 1)
                {
                    SurvivorCollection sc = new SurvivorCollection { angry_s, s };
                    sc.ApplyNegativeExperience(1f);
                }
            }
        }

        /// <summary>
        /// Returns the survivor related to the aggrieved survivor with whom they have the worst relationship. Returns null if there isn't a related survivor or the score's too high
        /// </summary>
        /// <param name="aggrieved_s"></param>
        /// <param name="s_s"></param>
        /// <param name="min_rel"></param>
        /// <returns></returns>
        private static Survivor GetWorstRelationshipWithSurvivor(Survivor aggrieved_s, SurvivorCollection s_s, float min_rel = 3f)
        {

            SurvivorCollection smallest_sc = new SurvivorCollection();
            foreach (Survivor s in s_s)
            {
                // min_rel starts as the threshold and then tracks the lowest score seen, so a
                // later survivor must be strictly lower to replace the current pick. With scores
                // of 5, 2 and -1 and the default of 3, the pick ends on the survivor at -1.
                if (s != aggrieved_s && Relationships[s, aggrieved_s].Score < min_rel)
                {
                    min_rel = Relationships[s, aggrieved_s].Score;
                    smallest_sc = new SurvivorCollection { s, aggrieved_s };
                }
            }
            // The stored pair holds the chosen survivor and the aggrieved one, so removing the
            // aggrieved one leaves the chosen survivor at index 0. If no score is below the
            // threshold, the collection stays empty and the method returns null.
            if (smallest_sc.Count == 2) {
                smallest_sc.Remove(aggrieved_s);
                return smallest_sc[0];
            }
            return null;
        }
        
    }
