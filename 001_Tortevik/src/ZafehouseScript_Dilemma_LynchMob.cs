/*
 * Runs a recurring lynch-mob dilemma. Conditions decides whether the mob turns up at one of the
 * highest-ranked candidate locations. LongDescription then picks a survivor for the mob to demand
 * and predicts the odds with simulated battles. One of three answer handlers settles it: hand the
 * survivor over, refuse and fight through ResolveCombat, or burn the location and run. All
 * progress lives in static fields and in GameState.Globals keys prefixed "LynchMob_", which
 * Initialise must create before any other method unboxes them. Every fight the mob survives raises
 * the fight count and grows the mob, which widens the pool of locations Conditions scans.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Tortevik;

public class ZafehouseScript_Dilemma_LynchMob
{
    /// <summary>
    /// Location the current dilemma is about. Conditions clears it on every call and sets it when
    /// the mob triggers; LongDescription falls back to the selected location. The answer handlers,
    /// SetLynchedSurvivor, SurvivorThatAttackedMost and DropEnemyWeaponsOnDeath all read it.
    /// </summary>
    private static LocationManager.Location d_location = null;
    /// <summary>
    /// Assigned only in Initialise. LongDescription and every answer and combat path call it
    /// without a null check, so Initialise must run first.
    /// </summary>
    private static DilemmaTracker tracker;

    /// <summary>
    /// Game modes in which Conditions may fire. The list is static, so SetDebug's addition of
    /// Repair lasts for the rest of the process, and repeated SetDebug calls add duplicate entries
    /// that Contains treats the same way.
    /// </summary>
    private static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>(new GameManager.GameModes[]
    {
        GameManager.GameModes.Rescue,
        GameManager.GameModes.Survive
    });

    /// <summary>
    /// Writes candidate locations and every LynchMob global to the debugger. Each unboxing cast
    /// expects Initialise to have stored a value of that type; only Last_Fight and TargetLocation
    /// are allowed to be null here.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        DebugHelper dh = new DebugHelper("LynchMob status", 30);

        // Same query and Take count as Conditions, so the output lists exactly the locations
        // Conditions would scan: 2 with no fights, 4 after two fights.
        foreach (LocationManager.Location l in GameState.Locations.AllLocations.GetLocationsByTotalDurationStayed(8).Take(2 + (int)GameState.Globals["LynchMob_Fights"]))
        {
            dh.Add("Possible loc: " + l.GetNameAndAddress(false), l.TotalStayDuration + " (stay duration)");
        }

        dh.Add("Completed", ((bool)GameState.Globals["LynchMob_Completed"]).ToString());
        dh.Add("Fights", ((int)GameState.Globals["LynchMob_Fights"]).ToString());

        // Stays null until IncreaseLynchMobFights records the date of a fight the mob survived.
        if (GameState.Globals["LynchMob_Last_Fight"] != null)
        {
            dh.Add("Last fight", ((DateTime)GameState.Globals["LynchMob_Last_Fight"]).ToString());
        }
        else
        {
            dh.Add("Last fight", "Never");
        }

        dh.Add("Mob size", ((int)GameState.Globals["LynchMob_Size"]).ToString());
        dh.Add("Escapees", ((bool)GameState.Globals["LynchMob_Escapees"]).ToString());
        dh.Add("Next visit (days)", ((int)GameState.Globals["LynchMob_NextVisit"]).ToString());
        dh.Add("Visiting hour", ((int)GameState.Globals["LynchMob_VisitingHour"]).ToString());

        string location = "No target";

        // Holds whichever qualifying location Conditions matched on its most recent call, whether
        // or not the mob actually triggered there.
        if(GameState.Globals["LynchMob_TargetLocation"] != null)
        {
            location = ((LocationManager.Location)GameState.Globals["LynchMob_TargetLocation"]).GetNameAndAddress(false);
        }

        dh.Add("Target location", location);
        dh.Add("Spotted", ((bool)GameState.Globals["LynchMob_Spotted"]).ToString());

        dh.OutputToDebugger();
    }

    /// <summary>
    /// Debug helper that moves the next visit and hour to the present, so the mob can appear almost
    /// immediately.
    /// </summary>
    public static void SetDebug()
    {
        TimeSpan timeSinceStart = GameManager.CurrentDate - GameManager.StartDate;

        // Whole days elapsed since the start date, e.g. 5.7 days becomes 5.
        GameState.Globals["LynchMob_NextVisit"] = (int)timeSinceStart.TotalDays;
        // The hour after the current one; the modulo wraps 23 to 0.
        GameState.Globals["LynchMob_VisitingHour"] = (GameManager.CurrentDate.Hour + 1) % 24;
        // Gives the selected location a long stay so it can compete for a place among the
        // candidates that Conditions ranks.
        GameState.Locations.SelectedLocation.TotalStayDuration = 600;

        // Allows the dilemma in Repair mode too.
        gameModes.Add(GameManager.GameModes.Repair);
    }

    /// <summary>
    /// Resets all LynchMob state and returns the answer identifiers. Each identifier matches the
    /// middle part of an answer handler's name in this class, e.g. "LynchMobAnswer2" and
    /// Dilemma_LynchMobAnswer2_OnClick.
    /// </summary>
    public static List<string> Dilemma_LynchMob_Initialise(ref EventsManager.Dilemma _d)
    {
        // The tracker is looked up by the dilemma's short description and later records the chosen
        // answer and battle results.
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

        List<string> answers = new List<string>();

        answers.Add("LynchMobAnswer");
        answers.Add("LynchMobAnswer2");
        answers.Add("LynchMobAnswer3");

        // Every key that the other methods unbox is written here, so later casts to bool, int or
        // DateTime find a value of the right type.
        GameState.Globals["LynchMob_Completed"] = false;
        GameState.Globals["LynchMob_Fights"] = 0;
        GameState.Globals["LynchMob_Last_Fight"] = null;
        GameState.Globals["LynchMob_Size"] = GameManager.Random.Next(12, 12);
        GameState.Globals["LynchMob_Escapees"] = false;
        GameState.Globals["LynchMob_NextVisit"] = GameManager.Random.Next(1, 3);
        GameState.Globals["LynchMob_VisitingHour"] = GameManager.Random.Next(6, 20);
        // Target and spotted flags start clear; Conditions rewrites the target on every call.
        GameState.Globals["LynchMob_TargetLocation"] = null;
        GameState.Globals["LynchMob_Spotted"] = false;

        // Sets the dilemma's photo from the texture asset table.
        _d.PhotoTexture = InterfaceManager.TextureAssets["lynchmob_1_noose.jpg"];

        return answers;
    }

    /// <summary>
    /// Decides whether the mob appears now. The checks run in order: game mode, then clearing of
    /// the last target, then completion, then weather, then a scan of candidate locations. On
    /// success it returns true and stores the location in both d_location and _d.Location.
    /// </summary>
    public static bool Dilemma_LynchMob_Conditions(ref EventsManager.Dilemma _d)
    {
        // The mode check comes before the reset below, so in other modes the previous target and
        // d_location are left untouched.
        if (gameModes.Contains(GameState.GameMode) == false)
        {
            return false;
        }

        // Clearing on every call stops a location from a previous check from leaking into
        // LongDescription or the status dump.
        GameState.Globals["LynchMob_TargetLocation"] = null;
        d_location = null;

        if ((bool)GameState.Globals["LynchMob_Completed"])
        {
            return false;
        }

        // The mob never comes during a storm; this returns before the visit schedule is touched.
        if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Storming)
        {
            return false;
        }

        // Inside the attack window the spotted flag is reset to false before any location is
        // examined.
        if (HelperFunctions.AttackWindowOpen((int)GameState.Globals["LynchMob_NextVisit"], (int)GameState.Globals["LynchMob_VisitingHour"]))
        {
            GameState.Globals["LynchMob_Spotted"] = false;
        }

        // Candidates are the first 2 + fights locations of the stay-duration ranking. After each
        // fight the mob survives, one more location joins the pool.
        foreach (LocationManager.Location l in GameState.Locations.AllLocations.GetLocationsByTotalDurationStayed(8).Take(2 + (int)GameState.Globals["LynchMob_Fights"]))
        {
            // A location qualifies only with at least three survivors, no zombies and nobody in
            // breaching combat mode.
            if (l.Survivors.Count > 2 && l.GetZombieCount() == 0)
            {
                if (l.Survivors.Where(s => s.BreachingCombatMode == true).Count() == 0)
                {
                    // The first qualifying location becomes the target even when the window is
                    // closed, so the status dump shows where the mob would go.
                    GameState.Globals["LynchMob_TargetLocation"] = l;

                    // Outside the window the scan stops at the first qualifying location; later
                    // candidates are not tried on this call.
                    if (!HelperFunctions.AttackWindowOpen((int)GameState.Globals["LynchMob_NextVisit"], (int)GameState.Globals["LynchMob_VisitingHour"]))
                    {
                        return false;
                    }

                    // The chance starts at 1. A Fortified location ends at 0.05, because both
                    // fortification checks test Fortified and the second assignment overwrites the
                    // first.
                    float playerWinChance;

                    playerWinChance = 1f;

                    if (l.GetFortificationLevel() == LocationManager.Location.FortificationLevels.Fortified)
                    {
                        playerWinChance = 0.5f;
                    }

                    if (l.GetFortificationLevel() == LocationManager.Location.FortificationLevels.Fortified)
                    {
                        playerWinChance = 0.05f;
                    }

                    // Scaled down by the fence proportion and clamped to 0..1. For example, a
                    // fortified site with fence proportion 0.4 gives 0.05 × 0.6 = 0.03; an
                    // unfortified site with a full fence gives 1 × 0 = 0.
                    playerWinChance *= 1f - FortificationManager.GetFortificationTypeLevelAsProportion(l, FortificationManager.FortificationTypes.FENCE);
                    playerWinChance = playerWinChance.Clamp(0f, 1f);

                    // When the pass succeeds, the mob triggers at this location and the next visit
                    // is scheduled.
                    if (HelperFunctions.DilemmaPass(playerWinChance, 60))
                    {
                        // Pushes NextVisit forward by a random 2..5 draw minus the fight count,
                        // never less than zero. For example, a draw of 4 after one fight adds 3.
                        // After enough fights the increment can be 0, leaving NextVisit unchanged.
                        GameState.Globals["LynchMob_NextVisit"] = (int)GameState.Globals["LynchMob_NextVisit"] + Math.Max(0, GameManager.Random.Next(2, 5) - (int)GameState.Globals["LynchMob_Fights"]);
                        // A new visiting hour is drawn so the next visit falls at a different
                        // time.
                        ShiftAttackHour();
                        d_location = l;
                        _d.Location = l;
                        return true;
                    }
                    else
                    {
                        // On a failed pass the hour moves only when the check happens at minute
                        // 59. Failed checks earlier in the same hour keep the current visiting
                        // hour.
                        if (GameManager.CurrentDate.Minute == 59)
                        {
                            ShiftAttackHour();
                        }
                    }
                }
            }
        }

        // Reached when no candidate qualifies, or when a qualifying one fails its pass.
        return false;
    }

    public static string Dilemma_LynchMob_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "LynchMob";
    }

    /// <summary>
    /// Builds the demand text. Order matters: the location must be known before SetLynchedSurvivor
    /// picks from its survivors, and that pick must happen before GetLynchedSurvivorName reads it.
    /// </summary>
    public static string Dilemma_LynchMob_LongDescription(ref EventsManager.Dilemma _d)
    {
        // Fallback for when the dilemma is shown without Conditions having triggered, e.g. after
        // SetDebug; the selected location is used instead.
        if (d_location == null)
        {
            d_location = GameState.Locations.SelectedLocation;
            _d.Location = d_location;
        }

        // Picks the survivor the mob demands and stores it in the globals for the answer handlers.
        SetLynchedSurvivor();

        string ret = "";

        // A mob that has escaped before is introduced as returning.
        if ((int)GameState.Globals["LynchMob_Fights"] > 0)
        {
            ret += "The lynch mob is back. ";
        }

        ret += "The " + d_location.Name.ToLower() + " is surrounded by a " + GetMobSizeString() + " group of armed men. " +
            "They want us to hand over " + GetLynchedSurvivorName() +
            ". If we do, they say they'll leave us alone. ";

        // After either branch above, _d.Location is the same location as d_location.
        ret += CalculateSuccessChance(_d.Location);

        // Starts the tracker's record for this dilemma at the chosen location.
        tracker.Initialise(d_location);

        return ret;
    }

    /// <summary>
    /// Predicts the fight outcome for the description text. It runs impromptu battles in simulation
    /// mode against the full stored mob size; snipers, patrols, traps and zombies are not applied.
    /// It then reads the odds from the last simulated battle.
    /// </summary>
    private static string CalculateSuccessChance(LocationManager.Location l)
    {
        // Simulation mode stays on only around the loop below and is switched off before the odds
        // are read.
        BattleManager.ImpromptuBattleSimulationMode = true;

        int defenderCount;

        // Uses the stored mob size directly, so the text reflects the mob before any ResolveCombat
        // reductions.
        defenderCount = (int)GameState.Globals["LynchMob_Size"];

        LocationManager.Location defenderLocation = l;

        int i;

        // The loop runs 16 times (0 through 15 inclusive), with the same battle parameters
        // ResolveCombat later uses.
        for (i = 0; i <= 15; i++)
        {
            BattleManager.DoImpromptuBattleSimulation(l.Survivors, defenderCount, 15, BattleManager.EnemyWeaponQualities.Poor, false, defenderLocation, 10, 1f);
        }

        BattleManager.ImpromptuBattleSimulationMode = false;

        // Only the final simulation feeds the prediction.
        DilemmaPredictor.Odds odds = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();

        string ret = "";

        // Fantastic odds are split by mood: an average relationship score of 7 or more picks the
        // high-spirits line. Any Odds value not listed here leaves the text empty.
        if (odds == DilemmaPredictor.Odds.Fantastic && l.Survivors.GetAverageRelationshipScore() >= 7f)
        {
            ret = "\n\nGiven the quality of our weapons and our high spirits, we should easily account for the mob.";
        }
        else if (odds == DilemmaPredictor.Odds.Fantastic)
        {
            ret = "\n\nWe might not be getting along, but our weapons should devastate the mob.";
        }
        else if (odds == DilemmaPredictor.Odds.Excellent)
        {
            ret = "\n\nOur odds of defeating them are good, but we'll probably lose someone.";
        }
        else if (odds == DilemmaPredictor.Odds.Average)
        {
            ret = "\n\nThere's a small chance we could fend them off, but we'd take heavy casualties.";
        }
        else if (odds == DilemmaPredictor.Odds.Poor)
        {
            ret = "\n\nWe're completely unprepared. If we fight, the mob will slaughter us.";
        }

        return ret;
    }

    public static string Dilemma_LynchMob_OnClick(ref EventsManager.Dilemma _d)
    {
        return null;
    }

    /// <summary>
    /// Names the survivor chosen by SetLynchedSurvivor, so LongDescription must have run first.
    /// </summary>
    public static string Dilemma_LynchMobAnswer_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Release " + GetLynchedSurvivorName() + " to the mob.";
    }

    /// <summary>
    /// The hand-over answer. It kills the demanded survivor, applies the group's reaction, ends the
    /// storyline and awards the achievement.
    /// </summary>
    public static string Dilemma_LynchMobAnswer_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);

        eb.AddString("A " + GetMobSizeString() + " group of armed men surrounded the " + d_location.Name.ToLower() + ". " +
            "They promised to leave us alone if we handed over " + GetLynchedSurvivorName() + ". ");

        eb.AddString("For the good of the group, we agreed.");

        // The survivor chosen in SetLynchedSurvivor.
        SurvivorManager.Survivor s = (SurvivorManager.Survivor)GameState.Globals["LynchMob_Survivor"];

        // The kill happens before the reaction. ApplySacrificalLambExperience removes the lamb
        // from its own copy of the group whether or not Kill has already removed it from the
        // location.
        s.Kill("Dilemma | Handed survivor over to lynch mob");
        eb.AddString(ApplySacrificalLambExperience(d_location.Survivors, s));

        // Completed stops Conditions from firing again.
        GameState.Globals["LynchMob_Completed"] = true;
        eb.WriteToDiary();
        tracker.StoreChoice("Release survivor to the mob");
        SteamManager.FastCompleteAchievement("ZD_DILEMMA_LAMBTOMOB");

        return null;
    }

    public static string Dilemma_LynchMobAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Refuse.";
    }

    /// <summary>
    /// The refuse answer. The outcome comes entirely from ResolveCombat, which also sets Completed
    /// only if the whole mob dies.
    /// </summary>
    public static string Dilemma_LynchMobAnswer2_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);

        eb.AddString("A " + GetMobSizeString() + " group of armed men surrounded the " + d_location.Name.ToLower() + ". " +
            "They promised to leave us alone if we handed over " + GetLynchedSurvivorName() + ". ");

        // A lone survivor is named; otherwise the text says "We".
        eb.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We") + " refused. ");

        eb.AddString(ResolveCombat(d_location.Survivors, d_location));

        eb.WriteToDiary();
        tracker.StoreChoice("Refuse");

        return null;
    }

    /// <summary>
    /// The fire answer is offered only at a Bar or where more than five obvious gasoline cans lie;
    /// otherwise it returns null instead of text.
    /// </summary>
    public static string Dilemma_LynchMobAnswer3_ShortDescription(ref EventsManager.Dilemma _d)
    {
        if (d_location.LocationType == LocationManager.LocationTypes.Bar || 
            d_location.GetItemsByName("Can of gasoline").GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).Count > 5)
        {
            return "Set fire to the " + d_location.Name.ToLower() + " and run. ";
        }
        else
        {
            return null;
        }
    }

    /// <summary>
    /// The fire answer. It destroys the location, scatters its survivors and ends the storyline for
    /// good.
    /// </summary>
    public static string Dilemma_LynchMobAnswer3_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);

        eb.AddString("A " + GetMobSizeString() + " group of armed men surrounded the " + d_location.Name.ToLower() + ". " +
            "They promised to leave us alone if we handed over " + GetLynchedSurvivorName() + ". ");

        eb.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We") + " decided to leave them a little surprise. ");

        // The wording matches whichever condition in Dilemma_LynchMobAnswer3_ShortDescription made
        // the answer available.
        if (d_location.LocationType == LocationManager.LocationTypes.Bar)
        {
            eb.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We") + " acted quickly, setting fire to the bar. ");
        }
        else
        {
            eb.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We") + " acted quickly, setting a trap with the cans of gasoline we had lying around. ");
        }

        // The helper's returned text is appended to the diary entry.
        eb.AddString(HelperFunctions.DoLocationDestroyAndScatter(d_location, d_location.Survivors, "mob"));

        eb.WriteToDiary();
        // Completed is set after the diary entry is written.
        GameState.Globals["LynchMob_Completed"] = true;
        tracker.StoreChoice("Destroy location");

        return null;
    }

    /// <summary>
    /// Resolves a fight with the mob. Snipers, then patrollers, then traps, then nearby zombies
    /// each cut the mob by at most ceil(current size / 5), and the remainder fights one impromptu
    /// battle. The result is turned into paragraphs of narrative. With simulation_only the battle
    /// runs in simulation mode and its result is stored in LynchMob_LastBattleResult; weapon drops,
    /// scattering, globals, audio, debug output and tracker results are skipped. The sniper,
    /// patrol, trap and zombie steps run either way.
    /// </summary>
    public static string ResolveCombat(SurvivorManager.SurvivorCollection s_coll, LocationManager.Location loc, bool simulation_only = false)
    {
        // Records the obvious items at the location before the fight.
        tracker.StorePreBattleItemLoadout(loc.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious));

        string outputString = null;

        DebugHelper dh = new DebugHelper("LynchMob Dilemma", 30);
        dh.Add("Location", loc);
        dh.Add("Survivors at location", loc.Survivors);
        dh.Add("Mob size", (int)GameState.Globals["LynchMob_Size"]);

        // mobSize is the working count that each stage reduces.
        int mobSize = (int)GameState.Globals["LynchMob_Size"];

        // The starting size fixes how many rolls each sniper and patroller gets, even after
        // earlier stages have shrunk the mob.
        int startingMobSize = mobSize;

        TaskManager.Task snipeTask = null;

        // If several active tasks are named "Snipe", the last one found is used.
        foreach (TaskManager.Task t in loc.ActiveTasks)
        {
            if (t.Name == "Snipe")
            {
                dh.Add("Snipers present", true);
                snipeTask = t;
            }
        }

        // Sniping runs only when such a task exists and has someone assigned to it.
        if (snipeTask != null && snipeTask.AssignedSurvivors.Count > 0)
        {
            dh.Add("Snipers", snipeTask.AssignedSurvivors);

            // Takedown cap, e.g. a mob of 12 gives ceil(2.4) = 3.
            int maxPossibleTakedowns = (int)Math.Ceiling(mobSize / 5.0f);
            int actualTakedowns = 0;

            dh.Add("Max sniper takedowns possible", maxPossibleTakedowns);

            SurvivorManager.SurvivorCollection successfulSnipers = new SurvivorManager.SurvivorCollection();

            foreach (SurvivorManager.Survivor sr in snipeTask.AssignedSurvivors)
            {
                dh.Add("Sniper round", sr);

                // A sniper without a weapon ends sniping for all remaining snipers, not just this
                // one.
                if (!ZafehouseScript_Task_Snipe.AssignWeapons(snipeTask, sr, "AccuracyFar"))
                {
                    break;
                }

                int roundCount;

                // Each sniper rolls once per starting mob member. Successes are counted uncapped
                // here and capped afterwards.
                for (roundCount = 0; roundCount < startingMobSize; roundCount++)
                {
                    TaskCalculator tc = new TaskCalculator(snipeTask);
                    tc.AddSurvivorToolBonus(sr, "AccuracyFar");
                    tc.AddSurvivorEffectivenessBonus(sr);

                    // Add penalty for inter-survivor relationships.
                    tc.AddRelationshipPenalty();

                    // Do the roll in the calculator.
                    bool ret = tc.RollAndAdjustRelationships(negative_rel_mod: -1f);

                    if (ret == true)
                    {
                        dh.Add("Sniper attempt", true);
                        actualTakedowns++;

                        // Every successful roll uses the sniper's stored weapon to make noise,
                        // play its sound and consume one round, even rolls beyond the cap.
                        ItemManager.Item weapon = sr.GetCustomTaskValue<ItemManager.Item>(snipeTask, "!sniping_weapon");

                        snipeTask.Location.MakeNoise(weapon.NoiseOnUse);

                        CombatHelpers.PlaySnipingWeaponSound(ref snipeTask, weapon);

                        BattleManager.ConsumeAmmunition(weapon, 1, loc.GetAllItems(true));

                        // A sniper is listed once, however many hits they make.
                        if (!successfulSnipers.Contains(sr))
                        {
                            successfulSnipers.Add(sr);
                        }
                    }
                    else
                    {
                        dh.Add("Takedown", false);
                    }
                }
            }

            dh.Add("Total possible takedowns", actualTakedowns);
            dh.Add("Actual takedowns", Math.Min(maxPossibleTakedowns, actualTakedowns));

            // The mob shrinks by the capped count. For example, 5 successes against a cap of 3
            // remove 3.
            int mobReductionFromSnipers = Math.Min(maxPossibleTakedowns, actualTakedowns);
            mobSize -= mobReductionFromSnipers;

            dh.Add("Reduced mob size from snipers", mobSize);

            if (successfulSnipers.Count > 0)
            {
                // outputString starts null, and string concatenation treats null as empty, so the
                // first appended sentence stands alone.
                outputString += successfulSnipers.ToString() + " got some early shots in, picking off " + mobReductionFromSnipers.ToWord().ToLower() + ". ";
            }
        }

        TaskManager.Task patrolTask = null;

        foreach (TaskManager.Task t in loc.ActiveTasks)
        {
            if (t.Name == "Patrol")
            {
                dh.Add("Patrollers", true);
                patrolTask = t;
            }
        }

        // The patrol stage mirrors sniping. Each patroller is equipped with the best obvious
        // weapon and rolls once per starting mob member using near accuracy.
        if (patrolTask != null && patrolTask.AssignedSurvivors.Count > 0)
        {
            dh.Add("Patrollers", patrolTask.AssignedSurvivors);

            // The cap uses the already-reduced mob. For example, 12 minus 3 sniped leaves 9,
            // giving ceil(1.8) = 2.
            int maxPossibleTakedowns = (int)Math.Ceiling(mobSize / 5.0f);
            int actualTakedowns = 0;

            dh.Add("Max patrol takedowns possible", maxPossibleTakedowns);

            foreach (SurvivorManager.Survivor sr in patrolTask.AssignedSurvivors)
            {
                dh.Add("Patrol round", sr);

                BattleManager.EquipBestWeaponForSurvivor(sr, loc, null, default(BattleManager.SurvivorBattleResult.CombatDistances), false, loc.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious));

                int roundCount;

                for (roundCount = 0; roundCount < startingMobSize; roundCount++)
                {
                    TaskCalculator tc = new TaskCalculator(patrolTask);
                    tc.AddSurvivorToolBonus(sr, "AccuracyNear");
                    tc.AddSurvivorEffectivenessBonus(sr);

                    // Add penalty for inter-survivor relationships.
                    tc.AddRelationshipPenalty();

                    // Do the roll in the calculator.
                    bool ret = tc.RollAndAdjustRelationships(negative_rel_mod: -1f);

                    if (ret == true)
                    {
                        dh.Add("Patrol takedown", true);
                        actualTakedowns++;
                    }
                    else
                    {
                        dh.Add("Takedown", false);
                    }
                }
            }

            // Undoes the temporary weapon setup on the patrollers.
            BattleManager.CleanUpAfterImpromptuBattle(patrolTask.AssignedSurvivors);

            dh.Add("Total possible patrol takedowns", actualTakedowns);
            int mobReductionFromPatrollers = Math.Min(maxPossibleTakedowns, actualTakedowns);
            dh.Add("Actual patrol takedowns", Math.Min(maxPossibleTakedowns, actualTakedowns));

            mobSize -= mobReductionFromPatrollers;

            dh.Add("Reduced mob size from patrollers", mobSize);

            if (mobReductionFromPatrollers > 0)
            {
                // "Their" for a group, or the single patroller's possessive pronoun.
                string patrolBoredom = "Their";
                if (patrolTask.AssignedSurvivors.Count == 1)
                {
                    patrolBoredom = patrolTask.AssignedSurvivors[0].HisHer();
                }

                outputString += patrolTask.AssignedSurvivors.ToString() + " rushed back from " + patrolBoredom.ToLower() + " patrol, " +
                    "taking down " + mobReductionFromPatrollers.ToWord().ToLower() + " of them. ";
            }
        }

        // Calculate trap takedown
        int currentTrapCount = loc.GetCurrentTraps();
        // Each trap has a one-in-three chance, and the count is capped at ceil(remaining mob / 5).
        int maxTrapTakedowns = (int)Math.Ceiling(mobSize / 5.0f);
        int trapTakedowns = 0;

        for (int trapi = 0; trapi < currentTrapCount; trapi++)
        {
            if (GameManager.Random.Next(0, 3) == 0) // 33% success rate
            {
                trapTakedowns++;
            }
        }

        trapTakedowns = Math.Min(maxTrapTakedowns, trapTakedowns);

        // The trap sound plays and the mob shrinks only when at least one trap fired.
        if (trapTakedowns > 0)
        {
            AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.Medium);
            mobSize -= trapTakedowns;
        }
        
        // Go for any surrounding zombies.
        GameManager.Collections.ScoreCollection<ZombieManager.Zombie> surroundingZombies = loc.GetZombiesInRadiusAroundLocation(2.0f);

        // Zombies within a 2.0 radius of the location clash with the mob before it arrives.
        if (surroundingZombies.Count > 0)
        {
            dh.Add("Starting surrounding zombies", surroundingZombies.Count);

            // The mob can kill at most half the zombies, rounded up. The zombies can kill at most
            // ceil(mob / 5) members of the mob.
            int maxPossibleZKills = (int)Math.Ceiling(surroundingZombies.Count / 2.0f);
            dh.Add("Max possible z kills", maxPossibleZKills);
            int maxPossibleMobKills = (int)Math.Ceiling(mobSize / 5.0f);
            dh.Add("Max possible mob kills", maxPossibleMobKills);

            int mobDeaths = 0;
            int zombieDeaths = 0;
            // The mob's per-zombie win chance as a percentage, e.g. mob 3 against 6 zombies gives
            // 50. Mob 8 against 4 zombies gives 200, which the cap below cuts to 95, so the
            // zombies always keep some chance.
            int mobChances = (int)Math.Ceiling((float)mobSize / surroundingZombies.Count * 100);

            dh.Add("Mob chances", mobChances);

            if (mobChances > 95) { mobChances = 95; }

            dh.Add("Mob chances adjusted", mobChances);

            // One roll per zombie. mobDeaths counts zombies killed by the mob, and zombieDeaths
            // counts mob members killed by zombies.
            for (int i = 0; i < surroundingZombies.Count; i++)
            {
                if (mobChances > GameManager.Random.Next(0, 100))
                {
                    mobDeaths++;
                }
                else
                {
                    zombieDeaths++;
                }
            }

            mobDeaths = Math.Min(mobDeaths, maxPossibleZKills);
            dh.Add("Zombies killed by mob", mobDeaths);
            zombieDeaths = Math.Min(zombieDeaths, maxPossibleMobKills);
            dh.Add("Mob killed by zombies", zombieDeaths);
            
            // The zombies killed are the first mobDeaths entries of the collection.
            for (int c = 0; c < mobDeaths; c++)
            {
                surroundingZombies[c].Kill();
            }

            mobSize -= zombieDeaths;

            if ((mobDeaths + zombieDeaths) > 0)
            {
                // Starts a new paragraph if sniper or patrol text is already present.
                if (outputString != null) { outputString += "\n\n"; }
                outputString += "The mob were attacked by zombies as they got closer. ";
            }

            if (mobDeaths > 0)
            {
                outputString += "They quickly put down " + mobDeaths.ToWord().ToLower() + " zombies";
            }

            if (zombieDeaths > 0)
            {
                if (mobDeaths > 0)
                {
                    outputString += ", but lost " + zombieDeaths.ToWord().ToLower() + " of their own";
                }
                else
                {
                    outputString += "The mob lost " + zombieDeaths.ToWord().ToLower() + " of their number";
                }
            }

            outputString += ". ";
        }

        // Floor of one, so the battle always has at least one enemy.
        if(mobSize == 0)
        {
            mobSize = 1;
        }

        dh.Add("Final mob size", mobSize);

        // A simulation never kills anyone for real. A real fight labels any deaths with this
        // cause.
        if (simulation_only)
        {
            BattleManager.ImpromptuBattleSimulationMode = true;
        }
        else
        {
            BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting the lynch mob";
        }

        // Generated death messages are suppressed only for the duration of the battle call.
        SurvivorManager.SuppressGeneratedSurvivorDeathMessages = true;

        // Applies the shared fuzzy death cap before the battle.
        HelperFunctions.SetFuzzyImpromptuDeathCap();

        // The same parameters as CalculateSuccessChance, but with the reduced mob size.
        BattleManager.BattleResult br = BattleManager.DoImpromptuBattleSimulation(s_coll, mobSize, 15, BattleManager.EnemyWeaponQualities.Poor, false, loc, 10, 1f);

        // Stores the simulated result for other code to read and turns simulation mode back off.
        if (simulation_only)
        {
            GameState.Globals["LynchMob_LastBattleResult"] = br;
            BattleManager.ImpromptuBattleSimulationMode = false;
        }

        SurvivorManager.SuppressGeneratedSurvivorDeathMessages = false;

        // Cleans up the friendly survivors after the battle.
        BattleManager.CleanUpAfterImpromptuBattle(s_coll);

        BattleManager.BattleNarrativeParser p = new BattleManager.BattleNarrativeParser(br, loc);

        string dropped = null;

        // Weapons are dropped only in a real fight. dropped stays null in a simulation, which
        // later disables scavenging text.
        if (!simulation_only)
        {
            dropped = CombatHelpers.DropEnemyWeaponsOnDeath(br, loc);
        }

        // All survivors well.
        SurvivorManager.SurvivorCollection allGood = new SurvivorManager.SurvivorCollection();
        // Every friendly combatant, alive or dead. The ranking helpers below index [0], so this
        // must not be empty.
        allGood.AddRange(br.SurvivorsAlive);
        allGood.AddRange(br.SurvivorsKilled);

        // The mob
        SurvivorManager.SurvivorCollection mob = new SurvivorManager.SurvivorCollection();
        // Every mob member, alive or dead, used to judge whether the attack was focused.
        mob.AddRange(br.EnemySurvivorsAlive);
        mob.AddRange(br.EnemySurvivorsKilled);

        // The friendly damage dealer
        SurvivorManager.Survivor friendlyDD = SurvivorThatDidMostDamage(br, allGood)[0];
        // Weapon names are collected from the friendly results for the top damage dealer; the
        // value is null if none were recorded.
        string friendlyDDWeapon = GetWeaponName(br, friendlyDD);
        string friendlyDDBlow = CombatHelpers.GetMajorBlowsFromSurvivor(br, friendlyDD);

        // The friendly rampager
        SurvivorManager.Survivor friendlyRampager = SurvivorThatDidMostDamage(br, allGood)[0];
        // Falls back to the word "weapon" when no weapon name was found.
        string friendlyRampagerWep = GetWeaponName(br, friendlyRampager) ?? "weapon";

        // The epic hero
        SurvivorManager.Survivor epicHero = null;
        // The hero is the survivor who is both the damage dealer and the rampager.
        if (friendlyDD == friendlyRampager)
        {
            epicHero = friendlyDD;
        }

        // The friendly victim
        SurvivorManager.Survivor friendlyVictim = SurvivorWithMostAttackers(br, allGood)[0];
        // The friendly devastated
        SurvivorManager.Survivor friendlyDev = SurvivorThatReceivedMostAttacks(br, allGood)[0];
        // The devastated's blow
        string friendlyDevBlow = CombatHelpers.GetMajorBlowsOnSurvivor(br, friendlyDev);
        // The epic victim
        SurvivorManager.Survivor epicVictim = null;
        // friendlyVictim has the most distinct attackers and friendlyDev received the most
        // attacks; when both are the same survivor, that survivor is the epic victim.
        if (friendlyVictim == friendlyDev)
        {
            epicVictim = friendlyVictim;
        }

        // Two nulls also compare equal here, leaving epicSuperhero null.
        SurvivorManager.Survivor epicSuperhero = null;
        if (epicHero == epicVictim)
        {
            epicSuperhero = epicHero;
        }

        SurvivorManager.Survivor epicTragicSuperhero = null;

        // A superhero who died is moved to the tragic slot, so at most one of the two is set.
        if (epicSuperhero != null && epicSuperhero.Dead)
        {
            epicTragicSuperhero = epicSuperhero;
            epicSuperhero = null;
        }

        // tragedyLevel: 0 means the mob was wiped out, 1 means both sides have survivors, 2 means
        // no friendly survived. wereScattered true means we held on; false means the mob gained
        // the upper hand.
        int tragedyLevel = 0;
        bool wereScattered = true;

        // Only a real fight changes the storyline state.
        if (!simulation_only)
        {
            // Wiping out the mob ends the storyline and gives the surviving defenders positive
            // experience.
            if (br.EnemySurvivorsAlive.Count == 0)
            {
                tragedyLevel = 0;
                GameState.Globals["LynchMob_Completed"] = true;
                GameState.Globals["LynchMob_Escapees"] = false;
                br.SurvivorsAlive.ApplyPositiveExperience(3.0f);
            }
            else
            {
                // Survivors in the mob mean one more fight is counted and the mob grows before its
                // next visit.
                IncreaseLynchMobFights();
                GameState.Globals["LynchMob_Escapees"] = true;
            }
        }

        // Level 1 applies even in a simulation.
        if (br.EnemySurvivorsAlive.Count > 0 && br.SurvivorsAlive.Count > 0)
        {
            tragedyLevel = 1;
            // Compares survival ratios with float division, where dividing by zero gives infinity
            // (or NaN for 0/0). For example, enemies 4 alive and 2 dead give 2.0, and ours 3 alive
            // and 1 dead give 3.0, so we hold. With no friendly dead our ratio is infinite and we
            // always hold.
            if (((float)br.EnemySurvivorsAlive.Count / (float)br.EnemySurvivorsKilled.Count) > ((float)br.SurvivorsAlive.Count / (float)br.SurvivorsKilled.Count))
            {
                wereScattered = false;
            }
        }

        // Overrides level 1 when every friendly died.
        if (br.SurvivorsAlive.Count == 0)
        {
            tragedyLevel = 2;
        }

        // Injuries

        string injuryReport = CombatHelpers.GetFinalInjuryReport(br, loc);

        string outputStringPost = null;
        string outputStringPost2 = null;
        string outputStringPost3 = null;
        string outputStringPost4 = null;

        // Set only in the branch where survivors flee. It then blocks the scavenging text and is
        // logged to the tracker as "Survivors scattered".
        bool awardedScatterRecruitAchievement = false;

        // The beat-the-mob achievement is checked before the flag can change, and it is not
        // skipped in a simulation.
        if(!awardedScatterRecruitAchievement && br.SurvivorsAlive.Count > 0 && br.EnemySurvivorsAlive.Count == 0)
        {
            SteamManager.FastCompleteAchievement("ZD_DILEMMA_BEATMOB");
        }

        // WasFocusedAttack chooses between focused and spread-out wording. allGood.Count picks
        // group or single-survivor wording.
        if (tragedyLevel == 0) // Really good
        {
            if (WasFocusedAttack(br, mob))
            {
                if (allGood.Count > 1)
                {
                    outputStringPost += "It was a focused attack. We concentrated on a few of them, thinning out the ranks as they came close to the " + loc.Name.ToLower() + ". ";
                }
                else
                {
                    outputStringPost += allGood[0].Name + " concentrated on a few of them, thinning out the ranks. ";
                }
            }
            else
            {
                if (allGood.Count > 1)
                {
                    outputStringPost += "We spread out and took up positions inside the " + loc.Name.ToLower() + " and attacked them from all sides as they approached. ";
                }
                else
                {
                    outputStringPost += allGood[0].Name + " attacked indiscriminately, chipping away at them as they entered the " + loc.Name.ToLower() + ". ";
                }
            }

            // Mentions traps only if at least one mob member was caught.
            if (trapTakedowns > 0)
            {
                outputStringPost += trapTakedowns.ToWord() + " of them got caught in our traps. ";
            }

            // Notes whether the victory cost any lives.
            if (br.SurvivorsKilled.Count == 0)
            {
                outputStringPost2 += "It was over quickly - we wiped them out. ";
            }
            else
            {
                outputStringPost2 += "It was over quickly. But although we wiped them out, we lost " + br.SurvivorsKilled.ToString() + ". ";
            }

            // Picks the narrative for the hero: null, dead or alive.
            if (epicHero == null)
            {
                outputStringPost2 += friendlyDD.Name + " caused the most carnage, ";

                if (friendlyDDBlow != null)
                {
                    outputStringPost2 += "giving one of them a " + friendlyDDBlow.ToLower() + ". ";
                }
                else
                {
                    outputStringPost2 += "while ";
                }

                outputStringPost2 += friendlyRampager.Name + " went on a rampage, " + "cutting through them with " + friendlyRampager.HisHer().ToLower() + " " 
                    + friendlyRampagerWep.ToLower();
            }
            else
            {
                if (epicHero.Dead)
                {
                    outputStringPost2 += epicHero.Name + "'s effort wasn't in vain. If it wasn't for " + epicHero.HimHer().ToLower() + " we wouldn't be here.";
                }
                else
                {
                    outputStringPost2 += epicHero.Name + " led the charge. " + epicHero.HeShe() + " attacked " + GetTotalAttackedBySurvivor(br, epicHero).ToWord().ToLower() +
                        " of them with " + epicHero.HisHer().ToLower() + " " + friendlyDDWeapon.ToLower();

                    if (friendlyDDBlow != null)
                    {
                        outputStringPost2 += ", and gave one of them a " + friendlyDDBlow.ToLower() + ". ";
                    }
                    else
                    {
                        outputStringPost2 += ". ";
                    }
                         
                }
            }
        }
        else if (tragedyLevel == 1 || tragedyLevel == 2)
        {
            // Level 1 narrative: a partial result.
            if (tragedyLevel == 1)
            {
                if (WasFocusedAttack(br, mob))
                {

                    if (allGood.Count > 1)
                    {
                        outputStringPost += "We concentrated our attack on a few of them, trying to thin them out as they entered the " + loc.Name.ToLower() + ". ";
                    }
                    else
                    {
                        outputStringPost += allGood[0].Name + " concentrated on a few of them, trying to thin them out the ranks as they came close to the " + loc.Name.ToLower() + ". ";
                    }
                }
                else
                {
                    if (allGood.Count > 1)
                    {
                        outputStringPost += "We scrambled around the " + loc.Name.ToLower() + " and tried to attack them all at once as they entered. ";
                    }
                    else
                    {
                        outputStringPost += allGood[0].Name + " attacked indiscriminately, chipping away at them as they entered the " + loc.Name.ToLower() + ". ";
                    }
                }

                if (trapTakedowns > 0)
                {
                    outputStringPost += trapTakedowns.ToWord() + " of them got caught in our traps. ";
                }

                // A tragic superhero replaces the hero and victim passages.
                if (epicTragicSuperhero != null)
                {
                    outputStringPost2 += epicTragicSuperhero.Name + " will be remembered. " + epicTragicSuperhero.HeShe() + " entered the fight head on, causing the most damage and cutting through the mob with "
                        + epicTragicSuperhero.HisHer().ToLower() + " " + friendlyRampagerWep.ToLower() + ". " +
                        epicTragicSuperhero.HeShe() + " was eventually brought down, but not after distracting them long enough for "
                        + "the rest of us to get a few good hits on them. ";
                }
                else
                {
                    if (epicHero != null)
                    {
                        if (friendlyDDBlow != null)
                        {
                            outputStringPost2 += friendlyDD.Name + " was the hero of the moment, giving one of them a " + friendlyDDBlow.ToLower() + ". ";
                        }
                        else
                        {
                            outputStringPost2 += friendlyDD.Name + " was the hero of the moment, causing more damage to the mob than anyone else. ";
                        }

                        outputStringPost2 += epicHero.HeShe() + " then led the charge, attacking the rest of them with " + friendlyRampager.HisHer().ToLower() + " " + friendlyRampagerWep.ToLower() + ". ";
                    }
                    else
                    {
                        if (epicHero == null)
                        {
                            outputStringPost2 += friendlyRampager + " led the charge. " + epicHero.HeShe() + " attacked " + GetTotalAttackedBySurvivor(br, epicHero).ToWord().ToLower() +
                                " of them with " + friendlyRampagerWep.ToLower() + " while " + friendlyDD.Name + " dealt out the most damage";

                            if (friendlyDDBlow != null)
                            {
                                outputStringPost2 += ", giving one of them a " + friendlyDDBlow.ToLower() + ". ";
                            }
                            else
                            {
                                outputStringPost2 += ". ";
                            }
                        }
                    }
                }

                // The victim passage. Its wording depends on whether the victim also took the most
                // attacks and whether they died.
                if (epicTragicSuperhero == null && epicVictim != null)
                {
                    outputStringPost2 += friendlyVictim.Name + " helped distract the mob while the rest of us moved in. ";

                    if (friendlyDevBlow != null)
                    {
                        outputStringPost2 += friendlyVictim.HeShe() + " felt the brunt of the attack, receiving " + friendlyDevBlow.ToLower() + " " ;
                    }
                    else
                    {
                        outputStringPost2 += friendlyVictim.HeShe() + " was hurt the most ";
                    }

                    if (friendlyVictim.Dead)
                    {
                        outputStringPost2 += "and eventually succumbed to " + friendlyVictim.HisHer().ToLower() + " injuries. ";
                    }
                    else
                    {
                        outputStringPost2 += "but " + friendlyVictim.HeShe().ToLower() + " survived. ";
                    }
                }
                else
                {
                    outputStringPost2 += friendlyVictim + " distracted the mob";

                    if (friendlyVictim.Dead)
                    {
                        outputStringPost2 += ", but " + friendlyVictim.HeShe().ToLower() + " took too many blows and died in the fight. ";
                    }
                    else
                    {
                        outputStringPost2 += ", but it was " + friendlyDev.Name + " who felt the brunt of the attack. ";

                        if (friendlyDevBlow != null)
                        {
                            outputStringPost2 += friendlyDev.HeShe() + " received " + friendlyDevBlow.ToLower() + ". ";
                        }
                    }
                }

                // Holding on reports escapees. Losing the upper hand makes the living flee and, in
                // a real fight, scatters them from the location.
                if (wereScattered == true)
                {
                    if (br.SurvivorsKilled.Count == 0)
                    {
                        outputStringPost3 += "We eventually beat them without any casualties, but " + br.EnemySurvivorsAlive.Count.ToWord().ToLower() + " managed to escape. ";
                    }
                    else
                    {
                        outputStringPost3 += "We eventually beat them, but " + "we lost " + br.SurvivorsKilled.ToString() + ". And this isn't over - "
                            + br.EnemySurvivorsAlive.Count.ToWord().ToLower() + " managed to escape. ";
                    }
                }
                else
                {
                    outputStringPost3 += "The mob soon had the upperhand and " + br.SurvivorsAlive.ToString() + " fled the " + loc.Name.ToLower() + ", leaving everything behind. ";

                    if (!simulation_only)
                    {
                        HelperFunctions.ScatterSurvivors(br.SurvivorsAlive, loc);
                    }

                    // Marks the survivors as scattered for the scavenging and tracker steps below.
                    awardedScatterRecruitAchievement = true;
                }
            }
            else
            {
                if (WasFocusedAttack(br, mob))
                {
                    if (allGood.Count > 1)
                    {
                        outputStringPost += "It was a disaster. Our plan was to concentrate our attack on a few of them and try to thin them out as they entered the " + loc.Name.ToLower() + ". ";
                    }
                    else
                    {
                        outputStringPost += allGood[0].Name + " didn't stand a chance. " + allGood[0].HisHer() + " plan was to concentrate on a few of them and try to thin them out the ranks as they came close to the " + loc.Name.ToLower() + ". ";
                    }
                }
                else
                {
                    if (allGood.Count > 1)
                    {
                        outputStringPost += "We scrambled around the " + loc.Name.ToLower() + " and tried to attack them all at once as they entered, but they were too fast. ";
                    }
                    else
                    {
                        outputStringPost += allGood[0].Name + " indiscriminate attacks were futile, trying to chip away at them as they entered the " + loc.Name.ToLower() + ". ";
                    }
                }

                if (trapTakedowns > 0)
                {
                    outputStringPost += trapTakedowns.ToWord() + " of them got caught in our traps. ";
                }

                if (epicTragicSuperhero != null)
                {
                    outputStringPost2 += epicTragicSuperhero.Name + " will be remembered. " + epicTragicSuperhero.HeShe() + " entered the fight head on, causing the most damage and striking out vainly with "
                        + epicTragicSuperhero.HisHer().ToLower() + " " + friendlyRampagerWep.ToLower() + ". " +
                        epicTragicSuperhero.HeShe() + " was eventually brought down, providing only a minimal distraction to the mob. ";
                }
                else
                {
                    if (epicHero != null)
                    {
                        if (friendlyDDBlow != null)
                        {
                            outputStringPost2 += friendlyDD.Name + " struck out heroically, giving one of them a " + friendlyDDBlow.ToLower() + ". ";
                        }
                        else
                        {
                            outputStringPost2 += friendlyDD.Name + " rampaged chaotically, causing the most damage to the mob. ";
                        }

                        outputStringPost2 += epicHero.HeShe() + " then tried to lead the charge, attacking the rest of them with " + friendlyRampager.HisHer().ToLower() + " " 
                            + friendlyRampagerWep.ToLower() + ". It was futile. ";
                    }
                    else
                    {
                        if (epicHero == null)
                        {
                            outputStringPost2 += friendlyRampager + " tried to lead the charge. " + epicHero.HeShe() + " attacked " + GetTotalAttackedBySurvivor(br, epicHero).ToWord().ToLower() +
                                " of them with " + friendlyRampager.HisHer().ToLower() + " " + friendlyRampagerWep.ToLower() + " while " + friendlyDD + " dealt out the most damage";

                            if (friendlyDDBlow != null)
                            {
                                outputStringPost2 += ", giving one of them a " + friendlyDDBlow.ToLower() + ". ";
                            }
                            else
                            {
                                outputStringPost2 += ". But it was all futile. ";
                            }
                        }
                    }
                }

                if (epicTragicSuperhero == null && epicVictim != null)
                {
                    outputStringPost2 += friendlyVictim.Name + " tried to distract the mob. ";

                    if (friendlyDevBlow != null)
                    {
                        outputStringPost2 += friendlyVictim.HeShe() + " felt the brunt of the attack, receiving " + friendlyDevBlow;
                    }
                    else
                    {
                        outputStringPost2 += friendlyVictim.HeShe() + " was hurt the most ";
                    }

                    if (friendlyVictim.Dead)
                    {
                        outputStringPost2 += "and eventually succumbed to " + friendlyVictim.HisHer().ToLower() + " injuries. ";
                    }
                    else
                    {
                        outputStringPost2 += "but " + friendlyVictim.HeShe().ToLower() + " survived. ";
                    }
                }
                else
                {
                    outputStringPost2 += friendlyVictim.Name + " distracted the mob";

                    if (friendlyVictim.Dead)
                    {
                        outputStringPost2 += ", but " + friendlyVictim.HeShe().ToLower() + " took too many blows and died in the fight. ";
                    }
                    else
                    {
                        outputStringPost2 += ", but it was " + friendlyDev.Name + " who felt the brunt of the attack. ";

                        if (friendlyDevBlow != null)
                        {
                            outputStringPost2 += friendlyDev.HeShe() + " received a " + friendlyDevBlow.ToLower() + ". ";
                        }
                    }
                }

                // Level 2: every defender died.
                outputStringPost3 += "No-one got out alive and the mob is still out there, somewhere. ";
            }
        }
        
        // Scavenging text appears only in a real fight with dropped items, survivors still at the
        // location and no scattering. Otherwise a hint is added when anyone is still alive or the
        // group scattered.
        string rescueItem = null;

        if (!simulation_only)
        {
            // rescueItem stays null unless this branch runs.
            if (dropped != null && loc.Survivors.Count > 0 && !awardedScatterRecruitAchievement)
            {
                rescueItem = RescueItemHelpers.ReceiveRescueItem(loc);

                // The text uses the lone survivor's name or "we".
                string gender = "we";

                if (loc.Survivors.Count == 1)
                {
                    gender = loc.Survivors[0].Name;
                }

                if (rescueItem != null)
                {
                    outputStringPost4 += "Searching through the bodies, " + gender + " found" + rescueItem;

                    if (dropped != null)
                    {
                        outputStringPost4 += gender.ToSentenceCase() + " also scavenged " + dropped.ToString().ToLower() + ". ";
                    }
                }
                
                // Without a rescue item, dropped weapons are still reported.
                if (rescueItem == null && dropped != null)
                {
                    outputStringPost4 += gender.ToSentenceCase() + " scavenged " + dropped.ToString().ToLower() + " from the corpses. ";
                }
            }
            else if (GameState.Survivors.LivingSurvivors.Count > 0 || awardedScatterRecruitAchievement)
            {
                // The hint gives the number of enemy corpses, using singular or plural wording.
                outputStringPost4 += "There might be something useful we can scavenge from the enemy " + HelperFunctions.NounToPlural(br.EnemySurvivorsKilled.Count, "corpse", "corpses").ToLower() + ". ";
            }
        }
        
        // Non-null parts are joined with blank lines in a fixed order; the method returns null if
        // every part is null.
        string retString = null;

        if (outputString != null)
        {
            retString += outputString + "\n\n";
        }

        if (outputStringPost != null)
        {
            retString += outputStringPost;
        }

        if (outputStringPost2 != null)
        {
            retString += "\n\n" + outputStringPost2;
        }

        if (outputStringPost3 != null)
        {
            retString += "\n\n" + outputStringPost3;
        }
        if (outputStringPost4 != null)
        {
            retString += "\n\n" + outputStringPost4;
        }

        if (injuryReport != null)
        {
            retString += "\n\n" + injuryReport;
        }

        // Battle audio plays only for a real fight.
        if (!simulation_only)
        {
            CombatHelpers.PlayBattleAudioForHumansVHumans(br, allGood, loc);
        }

        dh.Add("Survivors alive", br.SurvivorsAlive);
        dh.Add("Survivors killed", br.SurvivorsKilled);
        dh.Add("Enemies alive", br.EnemySurvivorsAlive);
        dh.Add("Enemies killed", br.EnemySurvivorsKilled);
        dh.Add("Traps takedowns", trapTakedowns);
        dh.Add("Tragedy level", tragedyLevel.ToString());
        dh.Add("Friendly damage dealer", friendlyDD);
        dh.Add("Friendly dd weapon", friendlyDDWeapon);
        dh.Add("Friendly dd blow", friendlyDDBlow);
        dh.Add("Friendly rampager", friendlyRampager);
        dh.Add("Friendly rampager wep", friendlyRampagerWep);
        dh.Add("Epic hero", epicHero);
        dh.Add("Friendly victim", friendlyVictim);
        dh.Add("Friendly devastated", friendlyDev);
        dh.Add("Friendly devastated blows", friendlyDevBlow);
        dh.Add("Epic victim", epicVictim);
        dh.Add("Epic superhero", epicSuperhero);
        dh.Add("Epic tragic superhero", epicTragicSuperhero);
        dh.Add("Dropped items", dropped);
        dh.Add("Injured survivors", injuryReport);
        dh.Add("Rescue item received", rescueItem);

        // Debug output appears only for real fights, but the helper is cleared either way.
        if (!simulation_only)
        {
            dh.OutputToDebugger();
        }

        dh.Clear();

        // Results go to the tracker only for real fights.
        if (!simulation_only)
        {
            tracker.StoreBattleResultVariables(br, p);
            tracker.StoreResultVariables("Enemies escaped", br.EnemySurvivorsAlive.Count.ToString());
            tracker.StoreResultVariables("Survivors scattered", awardedScatterRecruitAchievement.ToString());
        }

        return retString;
    }

    /// <summary>
    /// Maps the stored size to a word: 5 or fewer is "small", 6 to 10 is "large", and above 10 is
    /// "very large".
    /// </summary>
    public static string GetMobSizeString()
    {
        string ret = "";
        int mobSize = (int)GameState.Globals["LynchMob_Size"];

        if (mobSize <= 5)
        {
            ret = "small";
        }
        else if (mobSize > 5 && mobSize <= 10)
        {
            ret = "large";
        }
        else
        {
            ret = "very large";
        }

        return ret;
    }

    /// <summary>
    /// Stores a survivor drawn at random from the location's survivors. With nobody there, the
    /// previously stored survivor is left in place.
    /// </summary>
    public static void SetLynchedSurvivor()
    {
        if (d_location.Survivors.Count > 0)
        {
            GameState.Globals["LynchMob_Survivor"] = d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)];
        }
    }

    /// <summary>
    /// Unboxes the survivor stored by SetLynchedSurvivor and returns its name.
    /// </summary>
    public static string GetLynchedSurvivorName()
    {
        SurvivorManager.Survivor s = (SurvivorManager.Survivor)GameState.Globals["LynchMob_Survivor"];
        return s.Name;
    }

    /// <summary>
    /// Records a fight the mob survived: increments the count, grows the mob and stamps the date.
    /// </summary>
    public static void IncreaseLynchMobFights()
    {
        int fights = (int)GameState.Globals["LynchMob_Fights"];
        fights++;
        GameState.Globals["LynchMob_Fights"] = fights;

        // Growth is 20% rounded up, e.g. 12 becomes 14.4, then 15; 15 becomes 18.
        float mobSize = (int)GameState.Globals["LynchMob_Size"];

        mobSize = mobSize * 1.2f;

        GameState.Globals["LynchMob_Size"] = (int)Math.Ceiling(mobSize);

        // OutputDilemmaStatus shows this as the last fight.
        GameState.Globals["LynchMob_Last_Fight"] = GameManager.CurrentDate;
    }

    /// <summary>
    /// Exchanges two list entries in place.
    /// </summary>
    public static void Swap<T>(List<T> to_sort, int pos1, int pos2)
    {
        T holder;

        holder = to_sort[pos1];
        to_sort[pos1] = to_sort[pos2];
        to_sort[pos2] = holder;
    }

    // Bubble sort baby
    public static List<SurvivorManager.Survivor> SurvivorThatDidMostDamage(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection s_s, bool reverse = true)
    {
        // Works on a copy, so the caller's collection is not reordered.
        List<SurvivorManager.Survivor> ret = s_s.ToList();
        // Chooses whether damage is read from the friendly or the enemy result dictionary.
        bool isSurvivor = CollectionContainsSurvivors(br, s_s);

        // Passes over adjacent pairs repeat until a pass sets no swap.
        bool swapped = true;

        while (swapped == true)
        {
            swapped = false;

            for (int i = 1; i < ret.Count; i++)
            {
                int thatSurvivor = GetTotalDamageInflicted(br, ret[i], isSurvivor);
                int previousSurvivor = GetTotalDamageInflicted(br, ret[i - 1], isSurvivor);

                // With reverse false a smaller later value sets the flag; with reverse true a
                // larger later value does. Once set, the flag stays set for the rest of the pass,
                // so each later pair in that pass is swapped too.
                if (reverse == false)
                {
                    if (thatSurvivor < previousSurvivor)
                    {
                        swapped = true;
                    }
                }
                else
                {
                    if (reverse == true && thatSurvivor > previousSurvivor)
                    {
                        swapped = true;
                    }
                }

                if (swapped == true)
                {
                    Swap(ret, i, i - 1);
                }
            }
        }

        return ret;
    }

    public static List<SurvivorManager.Survivor> SurvivorThatReceivedMostAttacks(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection s_s, bool reverse = true)
    {
        // Same pass structure as SurvivorThatDidMostDamage, keyed on the number of attacks
        // received.
        List<SurvivorManager.Survivor> ret = s_s.ToList();
        bool isSurvivor = CollectionContainsSurvivors(br, s_s);

        bool swapped = true;

        while (swapped == true)
        {
            swapped = false;

            for (int i = 1; i < ret.Count; i++)
            {
                int thatSurvivor = GetAttacksOnSurvivor(br, ret[i], isSurvivor);
                int previousSurvivor = GetAttacksOnSurvivor(br, ret[i - 1], isSurvivor);

                if (reverse == false)
                {
                    if (thatSurvivor < previousSurvivor)
                    {
                        swapped = true;
                    }
                }
                else
                {
                    if (reverse == true && thatSurvivor > previousSurvivor)
                    {
                        swapped = true;
                    }
                }

                if (swapped == true)
                {
                    Swap(ret, i, i - 1);
                }
            }
        }

        return ret;
    }

    public static List<SurvivorManager.Survivor> SurvivorThatAttackedMost(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection s_s, bool reverse = true)
    {
        // Reads the survivors at d_location rather than s_s; s_s only decides which result
        // dictionary is used.
        List<SurvivorManager.Survivor> ret = d_location.Survivors.ToList();
        bool isSurvivor = CollectionContainsSurvivors(br, s_s);

        bool swapped = true;

        while (swapped == true)
        {
            swapped = false;

            for (int i = 1; i < ret.Count; i++)
            {
                int thatSurvivor = GetTotalAttackedBySurvivor(br, ret[i], isSurvivor);
                int previousSurvivor = GetTotalAttackedBySurvivor(br, ret[i - 1], isSurvivor);

                if (reverse == false)
                {
                    if (thatSurvivor < previousSurvivor)
                    {
                        swapped = true;
                    }
                }
                else
                {
                    if (reverse == true && thatSurvivor > previousSurvivor)
                    {
                        swapped = true;
                    }
                }

                if (swapped == true)
                {
                    Swap(ret, i, i - 1);
                }
            }
        }

        return ret;
    }

    /// <summary>
    /// Treats the attack as focused when the attacks received per defender spread widely, i.e. a
    /// standard deviation above 1.
    /// </summary>
    public static bool WasFocusedAttack(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection defenders)
    {
        bool ret = false;
        bool isSurvivor = CollectionContainsSurvivors(br, defenders);
        List<double> attacksPerDefender = new List<double>();

        foreach (SurvivorManager.Survivor s in defenders)
        {
            int atts = GetAttacksOnSurvivor(br, s, isSurvivor);
            attacksPerDefender.Add(atts);
        }

        // For example, [0,0,4] gives 1.89, which is focused; [2,3,2] gives 0.47, which is not.
        // With no defenders the result is NaN, and NaN > 1 is false.
        double stdDev = GetStdDev(attacksPerDefender);

        if (stdDev > 1)
        {
            ret = true;
        }
        else
        {
            ret = false;
        }

        return ret;
    }

    /// <summary>
    /// Returns false if any member appears as a key in the enemy results, so the enemy dictionary
    /// will be read. Otherwise the friendly dictionary is used.
    /// </summary>
    public static bool CollectionContainsSurvivors(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection defenders)
    {
        bool ret = true;
        List<SurvivorManager.Survivor> potentialSurvivors = new List<SurvivorManager.Survivor>(br.EnemySurvivorBattleResults.Keys);

        foreach (SurvivorManager.Survivor s in defenders)
        {
            if (potentialSurvivors.Contains(s))
            {
                ret = false;
            }
        }

        return ret;
    }

    public static int GetAttacksOnSurvivor(BattleManager.BattleResult br, SurvivorManager.Survivor s, bool is_survivor = true)
    {
        int ret = 0;

        // Dictionary lookup by survivor; a survivor missing from the chosen dictionary throws
        // KeyNotFoundException.
        Dictionary<SurvivorManager.Survivor, BattleManager.SurvivorBattleResult> results = br.SurvivorBattleResults;

        if (is_survivor == false)
        {
            results = br.EnemySurvivorBattleResults;
        }

        // Counts the entries in AttacksFromSurvivorResults.
        foreach (SurvivorManager.Survivor.DamageResult ret_a in results[s].AttacksFromSurvivorResults)
        {
            ret++;
        }

        return ret;
    }

    public static List<SurvivorManager.Survivor> SurvivorWithMostAttackers(BattleManager.BattleResult br, SurvivorManager.SurvivorCollection s_s, bool reverse = true)
    {
        // Same pass structure, keyed on distinct attackers.
        List<SurvivorManager.Survivor> ret = s_s.ToList();
        bool isSurvivor = CollectionContainsSurvivors(br, s_s);
        bool swapped = true;

        while (swapped == true)
        {
            swapped = false;

            for (int i = 1; i < ret.Count; i++)
            {
                int thatSurvivor = GetNumberOfAttackers(br, ret[i], isSurvivor);
                int previousSurvivor = GetNumberOfAttackers(br, ret[i - 1], isSurvivor);

                if (reverse == false)
                {
                    if (thatSurvivor < previousSurvivor)
                    {
                        swapped = true;
                    }
                }
                else
                {
                    if (reverse == true && thatSurvivor > previousSurvivor)
                    {
                        swapped = true;
                    }
                }

                if (swapped == true)
                {
                    Swap(ret, i, i - 1);
                }
            }
        }

        return ret;
    }

    /// <summary>
    /// Sums RawDamage over the survivor's AttacksAgainstSurvivorResults.
    /// </summary>
    public static int GetTotalDamageInflicted(BattleManager.BattleResult br, SurvivorManager.Survivor s, bool is_survivor = true)
    {
        int ret = 0;

        Dictionary<SurvivorManager.Survivor, BattleManager.SurvivorBattleResult> results = br.SurvivorBattleResults;

        if (is_survivor == false)
        {
            results = br.EnemySurvivorBattleResults;
        }

        foreach (SurvivorManager.Survivor.DamageResult ret_a in results[s].AttacksAgainstSurvivorResults)
        {
            ret += ret_a.RawDamage;
        }

        return ret;
    }

    /// <summary>
    /// Counts distinct Survivor values among the AttacksAgainstSurvivorResults entries.
    /// </summary>
    public static int GetTotalAttackedBySurvivor(BattleManager.BattleResult br, SurvivorManager.Survivor s, bool is_survivor = true)
    {
        List<SurvivorManager.Survivor> seenSurvivors = new List<SurvivorManager.Survivor>();

        Dictionary<SurvivorManager.Survivor, BattleManager.SurvivorBattleResult> results = br.SurvivorBattleResults;

        if (is_survivor == false)
        {
            results = br.EnemySurvivorBattleResults;
        }

        foreach (SurvivorManager.Survivor.DamageResult ret_a in results[s].AttacksAgainstSurvivorResults)
        {
            if (!seenSurvivors.Contains(ret_a.Survivor))
            {
                seenSurvivors.Add(ret_a.Survivor);
            }
        }

        return seenSurvivors.Count;
    }

    /// <summary>
    /// Counts distinct AttackingSurvivor values in the same list.
    /// </summary>
    public static int GetNumberOfAttackers(BattleManager.BattleResult br, SurvivorManager.Survivor s, bool is_survivor = true)
    {
        List<SurvivorManager.Survivor> seenSurvivors = new List<SurvivorManager.Survivor>();

        Dictionary<SurvivorManager.Survivor, BattleManager.SurvivorBattleResult> results = br.SurvivorBattleResults;

        if (is_survivor == false)
        {
            results = br.EnemySurvivorBattleResults;
        }

        foreach (SurvivorManager.Survivor.DamageResult ret_a in results[s].AttacksAgainstSurvivorResults)
        {
            if (!seenSurvivors.Contains(ret_a.AttackingSurvivor))
            {
                seenSurvivors.Add(ret_a.AttackingSurvivor);
            }
        }

        return seenSurvivors.Count;
    }

    /// <summary>
    /// Moves each killed enemy's non-temporary items to d_location and returns them as a grouped
    /// string.
    /// </summary>
    public static string DropEnemyWeaponsOnDeath(BattleManager.BattleResult br)
    {
        ItemManager.ItemCollection ret = new ItemManager.ItemCollection();

        foreach (SurvivorManager.Survivor s in br.EnemySurvivorsKilled)
        {
            // Iterating a copy allows items to be removed from the enemy's inventory inside the
            // loop.
            foreach (ItemManager.Item i in s.Items.ToList())
            {
                if (!i.Temporary)
                {
                    d_location.AddItem(i);
                    ret.Add(i);
                }

                // Temporary items are removed too, but are not added to the location.
                s.Items.Remove(i);
            }
        }

        return ret.ToGroupedString();
    }

    /// <summary>
    /// Welford's single-pass algorithm. sum collects squared deviations from the running mean.
    /// </summary>
    public static double GetStdDev(List<double> nums)
    {
        double mean = 0.0;
        double sum = 0.0;
        // n starts at 1 because it serves as the 1-based count inside the loop.
        int n = 1;

        foreach (double num in nums)
        {
            double x = (double)num;

            double delta = x - mean;

            mean = mean + (delta / n);

            sum = sum + (delta * (x - mean));

            ++n;
        }

        // After the loop n - 1 equals the count, so this is the population standard deviation. For
        // [0,0,4] the squared deviations total 10.67; 10.67 / 3 = 3.56, whose square root is 1.89.
        return Math.Sqrt(sum / (n - 1));
    }

    /// <summary>
    /// Collects the distinct weapon names across the survivor's friendly battle results and joins
    /// them. Only the friendly dictionary is read, and the result is null if no weapon was
    /// recorded.
    /// </summary>
    public static string GetWeaponName(BattleManager.BattleResult br, SurvivorManager.Survivor s)
    {
        List<string> weapons = new List<string>();

        BattleManager.SurvivorBattleResult results = br.SurvivorBattleResults[s];

        foreach (SurvivorManager.Survivor.DamageResult dr in results.AttacksAgainstSurvivorResults)
        {
            string weapon = null;
            if (dr.WeaponUsed != null)
            {
                weapon = dr.WeaponUsed.Name;
            }

            if (weapon != null && !weapons.Contains(weapon))
            {
                weapons.Add(weapon);
            }
        }

        if(weapons.Count > 0)
        {
            return HelperFunctions.GetStringSeq(weapons, 0);
        }

        return null;
    }

    /// <summary>
    /// Applies the group's reaction to handing over the lamb. Those prejudiced against the lamb are
    /// pleased; everyone else is upset and strains their relationship with each pleased survivor.
    /// Returns null when at most one other survivor remains.
    /// </summary>
    public static string ApplySacrificalLambExperience(SurvivorManager.SurvivorCollection s_s, SurvivorManager.Survivor lamb)
    {
        string outputString = null;
        
        // a holds the survivors who will be upset, and unhappy holds those who disliked the lamb
        // (and so gain positive experience).
        SurvivorManager.SurvivorCollection a = new SurvivorManager.SurvivorCollection();
        SurvivorManager.SurvivorCollection unhappy = new SurvivorManager.SurvivorCollection();

        foreach (SurvivorManager.Survivor s in s_s)
        {
            a.Add(s);
        }

        // Make sure the lamb isn't unhappy
        if(a.Contains(lamb))
        {
            a.Remove(lamb);
        }

        // With one or no other survivors there is no reaction. For example, a pair where one is
        // handed over produces no text.
        if(a.Count <= 1)
        {
            return null;
        }

        // Get any survivors who might actually be unhappy.
        foreach(SurvivorManager.Survivor da in s_s.ToList())
        {
            // Moves anyone prejudiced against the lamb from a into unhappy.
            if(SurvivorManager.PrejudicesExists(da, lamb))
            {
                a.Remove(da);
                unhappy.Add(da);
            }
        }

        // Make sure there's someone left to be unhappy.
        if(a.Count > 0)
        {
            // Everyone still in a gets negative experience.
            a.ApplyNegativeExperience();

            foreach(SurvivorManager.Survivor a1 in a)
            {
                foreach(SurvivorManager.Survivor a2 in unhappy)
                {
                    // Each upset survivor's pairing with each pleased survivor gets negative
                    // experience at 3.0.
                    if (a1 != a2)
                    {
                        GetPairInCollection(a1, a2).ApplyNegativeExperience(3.0f);
                    }
                }
            }

            // The verb is singular for one upset survivor and plural for more.
            string verb = "was";
            if(a.Count > 1)
            {
                verb = "were";
            }

            outputString += a.ToString() + " " + verb + " unhappy about giving up " + lamb.Name + " to the mob";

            if (unhappy.Count > 0)
            {
                outputString += " but ";
            }
            else
            {
                outputString += ". ";
            }
        }

        // The pleased survivors gain positive experience at 2.0.
        if(unhappy.Count > 0)
        {
            unhappy.ApplyPositiveExperience(2.0f);
            outputString += unhappy.ToString() + " didn't much like " + lamb.HimHer().ToLower() + " anyway. ";
        }

        return outputString;
    }

    /// <summary>
    /// Wraps two survivors in a collection so experience can be applied to the pair.
    /// </summary>
    public static SurvivorManager.SurvivorCollection GetPairInCollection(SurvivorManager.Survivor s1, SurvivorManager.Survivor s2)
    {
        SurvivorManager.SurvivorCollection ret = new SurvivorManager.SurvivorCollection();

        ret.Add(s1);
        ret.Add(s2);

        return ret;
    }

    /// <summary>
    /// Draws the next visiting hour 2 to 23 hours ahead and wraps past midnight, e.g. hour 20 plus
    /// 6 gives 2.
    /// </summary>
    private static void ShiftAttackHour()
    {
        GameState.Globals["LynchMob_VisitingHour"] = (GameManager.CurrentDate.Hour + GameManager.Random.Next(2, 23)) % 24;
    }
}
