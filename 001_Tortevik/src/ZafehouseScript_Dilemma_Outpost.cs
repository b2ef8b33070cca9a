/*
 * Runs the Outpost dilemma, in which soldiers temporarily occupy an empty location on a weekly
 * cycle and the survivors can attack them or leave. Initialise seeds the shared GameState.Globals
 * entries. Conditions then moves the outpost onto a location on its arrival weekday and strips it
 * on its departure weekday. LongDescription fortifies the location and predicts the odds with
 * throwaway battle simulations. The attack answer runs a sniping phase that can cut the defenders
 * to 70% before a full simulated battle. A win loots the site and marks the dilemma completed. The
 * static d_location and tracker link these steps, so Initialise must run before the handlers.
 */
using System.Collections.Generic;
using System.Linq;
using System;
using Tortevik;
public class ZafehouseScript_Dilemma_Outpost
{
    /// <summary>
    /// Outpost location shared by Conditions, LongDescription and both answer handlers; it stays
    /// set after Conditions clears the global.
    /// </summary>
    static LocationManager.Location d_location = null;
    /// <summary>
    /// Aggressor handicap passed to both the odds simulations and the real battle, so predicted
    /// odds and actual outcome use the same setting.
    /// </summary>
    static float aggressorHandicap = 0.5f;
    /// <summary>
    /// Arrival is skipped unless strictly more than this many accessible, unoccupied locations
    /// exist, so at least six are needed.
    /// </summary>
    static int minAvailableLocsOnMap = 5;

    /// <summary>
    /// Set in Initialise; LongDescription and the answer handlers call it, so they rely on
    /// Initialise having run first.
    /// </summary>
    static DilemmaTracker tracker;

    /// <summary>
    /// Game modes in which Conditions lets the outpost appear; only Rescue unless SetToDebug adds
    /// more.
    /// </summary>
    static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes> { 
            GameManager.GameModes.Rescue 
        };

    /// <summary>
    /// Writes the outpost globals to the debugger; the int casts need the Outpost_ entries to hold
    /// numbers, as set by Initialise or SetToDebug.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        var debug = new DebugHelper("Outpost Dilemma Status");
        if (GameState.Globals["Outpost_Location"] as LocationManager.Location != null)
            debug.Add("Location", (GameState.Globals["Outpost_Location"] as LocationManager.Location).GetNameAndAddress());
        else
            debug.Add("Location", "Not set");
        debug.Add("Initial arrival delay", (int)GameState.Globals["Outpost_InitialDelay"]);
        debug.Add("Arrival day of week", (int)GameState.Globals["Outpost_ArrivalDayOfWeek"]);
        debug.Add("Departure day of week", (int)GameState.Globals["Outpost_DepartureDayOfWeek"]);
        debug.Add("Current day of week", (int)GameManager.CurrentDate.DayOfWeek);
        debug.OutputToDebugger();
    }

    /// <summary>
    /// Forces an outpost cycle that starts now: no initial delay, arrival today and departure
    /// tomorrow, with extra game modes enabled.
    /// </summary>
    public static void SetToDebug()
    {
        GameState.Globals["Outpost_InitialDelay"] = 0;
        GameState.Globals["Outpost_ArrivalDayOfWeek"] = GameManager.CurrentDate.DayOfWeek;
        // Wraps with modulo 7, so Saturday (6) gives a departure on Sunday (0).
        GameState.Globals["Outpost_DepartureDayOfWeek"] = ((int)GameManager.CurrentDate.DayOfWeek + 1) % 7;
        gameModes.Add(GameManager.GameModes.Repair);
        gameModes.Add(GameManager.GameModes.Rescue);
        gameModes.Add(GameManager.GameModes.Survive);
    }
    
    /// <summary>
    /// Resets every Outpost_ global and returns the answer keys, which match the names of the
    /// Dilemma_OutpostAnswer and Dilemma_OutpostAnswer2 handlers.
    /// </summary>
    public static List<string> Dilemma_Outpost_Initialise(ref EventsManager.Dilemma _d)
    {
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

        var _q = new List<string>();
        _q.Add("OutpostAnswer"); _q.Add("OutpostAnswer2");
        
        // Location starts null, so the first qualifying Conditions call takes the arrival branch.
        GameState.Globals["Outpost_Completed"] = false;
        GameState.Globals["Outpost_Location"] = null;
        GameState.Globals["Outpost_InitialDelay"] = 7;
        GameState.Globals["Outpost_ArrivalDayOfWeek"] = GameManager.Random.Next(0, 6);
        // Departure is the arrival weekday plus a random offset from bounds 2 and 4, wrapped to a
        // weekday: arrival 4 plus 3 gives 7 % 7 = 0.
        GameState.Globals["Outpost_DepartureDayOfWeek"] = ((int)(int)GameState.Globals["Outpost_ArrivalDayOfWeek"] + GameManager.Random.Next(2,4)) % 7;
        // Counts how often the description has been shown; GetResolutionIntro treats the first
        // visit differently from later ones.
        GameState.Globals["Outpost_Visited"] = 0;
        GameState.Globals["Outpost_SurvivorsReturning"] = false;
        GameState.Globals["Outpost_SurvivorsLeft"] = false;
        // Number of defending soldiers, read by the odds simulation and by ResolveCombat.
        GameState.Globals["Outpost_SoldierCount"] = GameManager.Random.Next(10,10);
        _d.PhotoTexture = InterfaceManager.TextureAssets["dilemma_outpost_1.jpg"];
        return _q;
    }

    /// <summary>
    /// Advances the outpost's weekly cycle as a side effect; every path returns false, so the
    /// dilemma is never offered through this method.
    /// </summary>
    public static bool Dilemma_Outpost_Conditions(ref EventsManager.Dilemma _d)
    {
        if (!gameModes.Contains(GameState.GameMode))
            return false;

        // Nothing happens until the attack window for the stored delay is open (7 after
        // Initialise, 0 after SetToDebug).
        if (!HelperFunctions.AttackWindowOpen((int)GameState.Globals["Outpost_InitialDelay"]))
            return false;

        // Both per-visit flags are cleared on each call that passes the mode and window checks, so
        // a Leave choice only lasts until the next check.
        GameState.Globals["Outpost_SurvivorsReturning"] = false;
        GameState.Globals["Outpost_SurvivorsLeft"] = false;

        // A won battle sets Completed; the location is then cleared for good and no new cycle is
        // scheduled.
        if ((bool)GameState.Globals["Outpost_Completed"])
        {
            GameState.Globals["Outpost_Location"] = null;
            return false;
        }

        var hasInitialArrivalOccurred = false;
        // A non-null location means the soldiers are currently on the map.
        if (GameState.Globals["Outpost_Location"] as LocationManager.Location != null)
            hasInitialArrivalOccurred = true;

        if (hasInitialArrivalOccurred)
        {
            // Outpost has arrived, should it leave or come back?
            if ((int)GameManager.CurrentDate.DayOfWeek == (int)GameState.Globals["Outpost_DepartureDayOfWeek"])
            {
                // On the departure weekday the site's barricades are downgraded, the location is
                // released and the next arrival is scheduled.
                StripOutpost();
                GameState.Globals["Outpost_Location"] = null;
                ScheduleNewOutpost();
            }
        }
        else
        {
            // Has the arrival day been reached?
            if ((int)GameManager.CurrentDate.DayOfWeek == (int)GameState.Globals["Outpost_ArrivalDayOfWeek"])
            {
                // Candidates are accessible locations with no survivors; the first one is taken,
                // so the choice follows GetAccessible's order.
                var accessibleLocs = GameState.Locations.AllLocations.GetAccessible().Where(c => c.Survivors.Count == 0).ToList();
                if (accessibleLocs.Count > minAvailableLocsOnMap)
                {
                    GameState.Globals["Outpost_Location"] = accessibleLocs.First();
                    // Kept in d_location as well because LongDescription and the answer handlers
                    // read the static field, not the global.
                    d_location = (LocationManager.Location)GameState.Globals["Outpost_Location"];
                    _d.Location = d_location;
                }
            }
        }
        return false;
    }
    
    public static string Dilemma_Outpost_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Outpost";
    }
    
    /// <summary>
    /// Builds the dilemma text; each call re-fortifies the location, increments the visit count and
    /// re-runs the odds simulation.
    /// </summary>
    public static string Dilemma_Outpost_LongDescription(ref EventsManager.Dilemma _d)
    {
        // Falls back to the dilemma's own location when Conditions has not set the static field.
        if (d_location == null)
            d_location = _d.Location;

        // Clears zombies and corpses and rebuilds the barricades before the player chooses, so
        // both the text and the battle see a fortified site.
        PrepareOutpost(ref d_location);
        _d.Location = d_location;
        GameState.Globals["Outpost_Visited"] = (int)GameState.Globals["Outpost_Visited"] + 1;
              
        string _ss = null;
        
        _ss += "The " + d_location.Name.ToLower() + " is filled with soldiers. They aren't friendly. ";
        
        _ss += "\n\nThey don't look like they're here permanently, maybe a day or two. ";
        _ss += "\n\n" + d_location.Survivors.NameOrWe() + " could leave them alone and they'll leave. ";
        _ss += "If " + d_location.Survivors.HeSheWe().ToLower() + " attack them, " + 
                d_location.Survivors.HeSheWe().ToLower() + " could get their gear. ";

        _ss += CalculateSuccessChance(_d);

        // The tracker records the location and the arriving survivors before any answer is chosen.
        tracker.Initialise(d_location, (_d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection));

        return _ss;
    }

    /// <summary>
    /// Estimates the attack's outcome by running throwaway battles in simulation mode and turning
    /// the last result into a line of text.
    /// </summary>
    static string CalculateSuccessChance(EventsManager.Dilemma _d)
    {
        // Simulate combat
        BattleManager.ImpromptuBattleSimulationMode = true;
        var soldierCount = (int)GameState.Globals["Outpost_SoldierCount"];
        var items = _d.Variables["items"] as ItemManager.ItemCollection;
        var arriving_ss = _d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection;

        // Runs 16 simulations (0 to 15 inclusive) against the full soldier count with the
        // dilemma's items; the predictor reads only the last simulated battle.
        for (int i = 0; i <= 15; i++)
        {
            BattleManager.DoImpromptuBattleSimulation(arriving_ss, soldierCount, 50, BattleManager.EnemyWeaponQualities.Poor,
                false, null, 1000, aggressorHandicap, false, items: items);
        }

        // Cleared before ResolveCombat runs its real battle, which would otherwise also be treated
        // as a simulation.
        BattleManager.ImpromptuBattleSimulationMode = false;

        var success = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();

        // Base decision on simulation results
        var final_string = "";
        // Fantastic odds get different text depending on cohesion: an average relationship score
        // of 7 or more picks the confident line.
        if (success == DilemmaPredictor.Odds.Fantastic && arriving_ss.GetAverageRelationshipScore() >= 7)
            final_string += "\n\nWe can beat these guys; we're working well together and armed to the teeth.";
        else if (success == DilemmaPredictor.Odds.Fantastic)
            final_string += "\n\nWe're not the most cohesive group, but raw firepower should see us through.";
        else if (success == DilemmaPredictor.Odds.Excellent)
            final_string += "\n\nWe could get the upper hand over these guys, but we'd lose people.";
        else if (success == DilemmaPredictor.Odds.Average)
            final_string += "\n\nBoth sides are evenly matched, there's no way to predict the result.";
        else if (success == DilemmaPredictor.Odds.Poor)
            final_string += "\n\nIt's clear starting a fight with these guys would be suicide.";

        // Any Odds value not matched above leaves this empty, so the description ends without a
        // prediction.
        return final_string;
    }
    
    public static string Dilemma_Outpost_OnClick(ref EventsManager.Dilemma _d)
    {
        return null;
    }
    
    public static string Dilemma_OutpostAnswer_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Attack the " + _d.Location.Name.ToLower() + ". ";
    }
    
    /// <summary>
    /// Attack answer: writes the approach text and the combat result to the diary, then records the
    /// choice with the tracker.
    /// </summary>
    public static string Dilemma_OutpostAnswer_OnClick(ref EventsManager.Dilemma _d)
    {
        var dEntry = new EntryBuilder(d_location);
    
        dEntry.AddString(GetResolutionIntro(ref _d));
        dEntry.AddString(ResolveCombat(ref _d, _d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection));
        dEntry.WriteToDiary();
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    public static string Dilemma_OutpostAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Leave.";
    }
    
    /// <summary>
    /// Leave answer: writes only the approach text and a departure line; the SurvivorsLeft flag it
    /// sets is cleared by the next Conditions check.
    /// </summary>
    public static string Dilemma_OutpostAnswer2_OnClick(ref EventsManager.Dilemma _d)
    {
        var s_s = _d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection;

        var dEntry = new EntryBuilder(d_location);

        dEntry.AddString(GetResolutionIntro(ref _d));
        dEntry.AddString(s_s.NameOrCoupleOrWe() + " left them alone. ");

        dEntry.WriteToDiary();
        tracker.StoreChoice(_d.ShortDescription);
        GameState.Globals["Outpost_SurvivorsLeft"] = true;
        return null;
    }

    /// <summary>
    /// Builds the approach text; if some survivors lagged behind, it first says the early group
    /// waited for them.
    /// </summary>
    public static string GetResolutionIntro(ref EventsManager.Dilemma _d)
    {
        string _pre = null;

        var s_s = _d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection;
        var lag_ss = _d.Variables["lagging_ss"] as SurvivorManager.SurvivorCollection;
        var first_ss = _d.Variables["first_ss"] as SurvivorManager.SurvivorCollection;
        if (lag_ss.Count > 0)
            _pre += first_ss.ToString() + " waited for " + lag_ss.ToString() + " before approaching.\n\n";
        
        // A count of 1 means this is the first LongDescription shown, so the soldiers are
        // introduced; later visits describe a return.
        if ((int)GameState.Globals["Outpost_Visited"] == 1)
        {
            _pre += s_s.NameOrCoupleOrWe() + " discovered a band of ex-military folk setting up a temporary outpost. ";
            _pre += "They didn't look like they were staying long, maybe a day or two. ";
        }
        else
        {
            _pre += s_s.NameOrCoupleOrWe() + " returned to the " + d_location.Name.ToLower() + ". ";
            _pre += "The soldiers were still there. ";         
        }

        return _pre;
    }

    /// <summary>
    /// Two-phase attack: rifle sniping through windows wears down defenders, then a simulated close
    /// battle decides the result; only a win loots the site and completes the dilemma.
    /// </summary>
    private static string ResolveCombat(ref EventsManager.Dilemma _d, SurvivorManager.SurvivorCollection s_s)
    {
        if (_d.Location == null)
            _d.Location = d_location;

        var items = _d.Variables["items"] as ItemManager.ItemCollection;
        // The item loadout is recorded before the equipper and the ammo grabs change it.
        tracker.StorePreBattleItemLoadout(items);

        // Create a copy of the survivors
        var attacking_ss = new SurvivorManager.SurvivorCollection(
            (from SurvivorManager.Survivor s in (_d.Variables["arriving_ss"] as SurvivorManager.SurvivorCollection) select s));

        // Sniping can only bring defenders down to 70% of the starting count, truncated: 10
        // soldiers give a floor of 7, so at most 3 die before the battle.
        int defendersRemaining = (int)GameState.Globals["Outpost_SoldierCount"];
        int minimumSoldiersCount = (int)(defendersRemaining * .7f);
        int initialDefendersCount = defendersRemaining;

        string _ss = null;

        // Equip survivors with best rifle
        bool canUseHighSnipeChance = false;

        // Hands each survivor the weapon with the best AccuracyNear from the shared items;
        // survivors who get nothing do not snipe.
        var equipper = new ItemManager.Equipper(items, ItemManager.Item.GameItemTypes.Weapon, "AccuracyNear", true);

        var survivorsWhoHaveEquip = new SurvivorManager.SurvivorCollection();
        // Best combatants are offered a weapon first, so they get the better weapons when there
        // are too few.
        foreach (var survivor in BattleManager.GetSurvivorsOrderedByBestCombatants(attacking_ss))
            if (equipper.Equip(survivor))
                survivorsWhoHaveEquip.Add(survivor);

        if (survivorsWhoHaveEquip.Count > 0)
        {
            // Create a list of rooms to shoot at / through
            var targetableRooms = new List<LocationManager.Location.Room>();

            // Coordination needs two or more attackers and a random roll: average relationship 7
            // plus a roll of 10 gives 17, which fails against a roll of 20.
            if (attacking_ss.Count > 1
                && (attacking_ss.GetAverageRelationshipScore() + GameManager.Random.Next(0,25)) > GameManager.Random.Next(0, 8 + 25))
            {
                canUseHighSnipeChance = true;
            }

            // Targets are distinct rooms reached through windows, capped at the number of
            // attackers; a location with no windows leaves this list empty.
            targetableRooms = _d.Location.Entrances.Where(w => w.IsWindow).Select(w => w.LeadsToRoom).Distinct().Take(attacking_ss.Count).ToList();

            var shotsFired = new List<string>();
            // Organise them into a battle
            var snipe = TaskManager.TaskDatabase["Snipe"].Clone();

            foreach (var s in survivorsWhoHaveEquip)
            {
                // Each shooter fires once, or once per targetable room when coordinated, so a
                // coordinated group with no window rooms fires nothing.
                int shots = 1;
                if (canUseHighSnipeChance)
                    shots = targetableRooms.Count;

                // Stops as soon as the 70% floor is reached, even mid-volley.
                for (int j = 0; j < shots && defendersRemaining > minimumSoldiersCount; j++)
                {
                    var currentWeapon = equipper.GetEquippedItemForSurvivor(s);
                    // Without enough ammunition this shot makes no noise and cannot kill.
                    if (BattleManager.SufficientAmmoForWeapon(currentWeapon, 1, items))
                    {
                        var weaponProperty = currentWeapon.GetProperty<ItemManager.Item.WeaponProperties>();

                        // Every shot that is fired makes noise at the location.
                        _d.Location.MakeNoise(currentWeapon.NoiseOnUse, true);
                        shotsFired.Add(currentWeapon.Name);
                        HelperFunctions.PlayWeaponSound(_d.Location, currentWeapon);

                        snipe.AssignedSurvivors.AddRange(survivorsWhoHaveEquip);
                        var taskCalculator = new TaskCalculator(snipe);
                        taskCalculator.AddSurvivorEffectivenessBonus(s);
                        taskCalculator.AddSurvivorWeaponBonus(s, "AccuracyNear");
                        // Each kill is a task roll with bonuses from the shooter's effectiveness
                        // and near accuracy, reduced by a relationship penalty of 0.5.
                        taskCalculator.AddRelationshipPenalty(0.5f);

                        // Do we kill?
                        if (taskCalculator.Roll())
                            defendersRemaining--;
                    }

                    BattleManager.ConsumeAmmunition(currentWeapon, 1, items);
                }
            }

            if (shotsFired.Count > 0)
            {
                // Sounds are shuffled and capped at five, each queued with a random delay from
                // bounds 100 and 500, so a long volley does not flood the audio queue.
                GameManager.Functions.ShuffleList<string>(ref shotsFired);

                var numberOfSoundsToPlay = Math.Min(5, shotsFired.Count);
                foreach (var shotWeaponName in shotsFired.GetRange(0, numberOfSoundsToPlay))
                {
                    var fileName = HelperFunctions.GetWeaponSound(shotWeaponName);
                    var volume = AudioManager.VolumeLevels.High;
                    // Played quieter when the player is viewing another location.
                    if (GameState.Locations.SelectedLocation != _d.Location)
                        volume = AudioManager.VolumeLevels.Medium;

                    AudioManager.QueuePlay(fileName,
                            GameManager.Random.Next(100, 500),
                            volume);
                }
            }

            // Sniping kills come from the drop in defenders, e.g. 10 down to 8 gives 2.
            int soldiersDead = initialDefendersCount - defendersRemaining;
            if (survivorsWhoHaveEquip.Count == 1)
            {
                // A lone shooter's line names the first targeted room, or the location itself if
                // no window rooms were found.
                _ss += survivorsWhoHaveEquip.ToString() + " let off a few rounds into the " + ((targetableRooms.Count > 0) ? targetableRooms[0].Name.ToLower() : _d.Location.Name.ToLower());

                if (soldiersDead > 0)
                    _ss += " killing " + Utility.ToWord(soldiersDead).ToLower() + " of them. ";
                else
                    _ss += " but didn't manage to hit anything. ";
            }
            else if (survivorsWhoHaveEquip.Count > 1)
            {
                if (canUseHighSnipeChance)
                    _ss += attacking_ss.NameOrCoupleOrWe() + " coordinated our attack and methodically worked our way around the location, firing inside. ";
                else
                    _ss += attacking_ss.NameOrCoupleOrWe() + " haphazardly split up and circled around the " + d_location.Name.ToLower() + ", firing at anything inside. ";

                if (soldiersDead > 0)
                {
                    if (targetableRooms.Count > 0)
                    {
                        _ss += "We focused our attack on the few unbarricaded windows leading into the ";
                        // At most three room names are listed.
                        _ss += (from LocationManager.Location.Room r in targetableRooms.Take(3).ToList()
                                select r.Name.ToLower()).ToList().GetStringSeq();
                    }

                    _ss += " killing " + Utility.ToWord(soldiersDead).ToLower() + " of them. ";
                }
                else
                    _ss += "But we didn't hit anything. ";
            }
        }

        InternalExtensions.StringToConsole(_ss);
        // Ends the sniping equipment phase before melee weapons are handed out from a separate
        // copy of the items.
        equipper.Finish();
        // Melee instead
        var items_e = new ItemManager.ItemCollection(items);
        // Equips each fighter from the copy, best combatants first; a real weapon is taken out of
        // the copy so no other survivor gets it.
        foreach (var survivor in BattleManager.GetSurvivorsOrderedByBestCombatants(attacking_ss))
        {
            BattleManager.EquipBestWeaponForSurvivor(survivor, null, null, default(BattleManager.SurvivorBattleResult.CombatDistances), false, items_e);

            if (survivor.BattleProperties.AssignedWeapon != null && !survivor.BattleProperties.AssignedWeapon.IsFistWeapon && !survivor.BattleProperties.AssignedWeapon.Temporary)
                items_e.Remove(survivor.BattleProperties.AssignedWeapon);
        }
        // Find extra ammo for them
        int ammoFounds;
        // Repeats full passes over the attackers until a pass reports no ammunition grabbed, so
        // ammo keeps being spread out while any can still be taken.
        do
        {
            ammoFounds = 0;
            foreach (var s in attacking_ss)
                BattleManager.GrabAmmunition(s, items, ref ammoFounds);
        } while (ammoFounds != 0);

        // Run battle
        SurvivorManager.SuppressGeneratedSurvivorDeathMessages = true;
        BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting the military";
        // The real battle fights only the defenders left after sniping, with the same enemy
        // settings as the odds simulation except that it is given no item collection.
        var battleResult = BattleManager.DoImpromptuBattleSimulation(attacking_ss, defendersRemaining, 50,
            BattleManager.EnemyWeaponQualities.Poor, false, null, 1000, aggressorHandicap, false);
        // Death messages are suppressed only while the battle runs and turned back on right after
        // it.
        SurvivorManager.SuppressGeneratedSurvivorDeathMessages = false;

        CombatHelpers.PlayBattleAudioForHumansVHumans(battleResult, attacking_ss, d_location, true);

        BattleManager.CleanUpAfterImpromptuBattle(attacking_ss, false);

        var battleNarrative = new BattleManager.BattleNarrativeParser(battleResult, d_location);

        string _enemyWeaponLoss_s = null;
        string _moreDetailedBattleDesc_s = null;
        string _loot_s = null;
        string _survivorInjuryReport_s = null;

        _moreDetailedBattleDesc_s += attacking_ss.NameOrCoupleOrWe() + " had no choice but to burst through the front door. ";

        if (!battleResult.SurvivorsWon)
        {
            _moreDetailedBattleDesc_s += "Inside, " + attacking_ss.HeSheWe().ToLower() + " found them strategically positioned behind makeshift barricades. ";
            _moreDetailedBattleDesc_s += "They knew what they were doing. ";
        }
        else
        {
            _moreDetailedBattleDesc_s += "They weren't expecting a fight. They scrambled around, others fumbled and dropped their weapons. ";
        }

        string _survivorDeathReport_s = null;
        if (battleResult.SurvivorsWon)
        {
            // A win means every remaining defender died, and only a win produces an injury report.
            _survivorDeathReport_s += "It was a massacre. All " + Utility.ToWord(battleResult.EnemySurvivorsKilled.Count).ToLower() + " of them were killed. ";
            _survivorInjuryReport_s = CombatHelpers.GetFinalInjuryReport(battleResult, d_location);
        }
        else
        {
            _survivorDeathReport_s += "They " + (attacking_ss.Count == 1 ? ("quickly took " + attacking_ss.HimHerThem().ToLower() + " down") : "wiped us out") + ". ";
        }

        var additionalItemsFound = "";
        if (battleResult.SurvivorsWon)
        {
            // Loot
            var militaryItems = AddMilitaryItems(_d.Location);
            additionalItemsFound = battleResult.SurvivorsAlive.ToString() + " found " + militaryItems.ToGroupedString() + ". ";

            _enemyWeaponLoss_s = CombatHelpers.DropEnemyWeaponsOnDeath(battleResult, d_location);
            if (_enemyWeaponLoss_s != null)
                additionalItemsFound += battleResult.SurvivorsAlive.HeSheWe() + " also scavenged " + _enemyWeaponLoss_s.ToString().ToLower() + ". ";

            // Complete
            GameState.Globals["Outpost_Completed"] = true;
        }

        // Parts of the entry that are null or empty (no sniping, no loot) are still passed to
        // AddString.
        var dEntry = new EntryBuilder(_d.Location);
        dEntry.AddString(_ss);
        dEntry.AddString(_moreDetailedBattleDesc_s);
        dEntry.AddString(_survivorDeathReport_s);
        dEntry.AddString(_loot_s);
        dEntry.AddString(additionalItemsFound);
        dEntry.AddString(_survivorInjuryReport_s);

        tracker.StoreBattleResultVariables(battleResult, battleNarrative);

        return dEntry.GetCompleteEntryAsString();
    }
    
    /// <summary>
    /// Kills zombies inside and next to the location, clears corpses in every room and rebuilds
    /// every entrance to full strength at Reinforced, Heavy or Moderate quality.
    /// </summary>
    private static void PrepareOutpost(ref LocationManager.Location outpost)
    {
        outpost.GetZombies().ToList().ForEach(z => { z.Kill(); });
        outpost.GetAdjacentZombies().ToList().ForEach(z => { z.Kill(); });
        outpost.Rooms.ForEach(r => { r.Corpses = 0; });

        foreach (var entrance in outpost.Entrances)
        {
            entrance.BarricadeStrength = entrance.MaxBarricadeStrength;

            // Each entrance rolls its own quality, so the mix differs between entrances and
            // between calls.
            int chance = GameManager.Random.Next(0, 3);
            switch (chance)
            {
                case 0:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Reinforced;
                    break;
                case 1:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Heavy;
                    break;
                case 2:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Moderate;
                    break;
            }
        }
    }
    
    /// <summary>
    /// Generates the outpost's stash, adds each item to the location and returns the same items for
    /// the loot text.
    /// </summary>
    public static ItemManager.ItemCollection AddMilitaryItems(LocationManager.Location loc)
    {
        var maxRifles = 3;
        var maxArmour = 5;
        var maxMachineGuns = 1;
        var maxBullets = 2;

        var minBullets = 50;
        var maxBullets2 = 100;

        var categories = new string[] { "High-powered rifle", "Combat vest", "Combat shield", "Combat helmet", "Machine gun" };
        var allItems = new ItemManager.ItemCollection();

        for (int i = 0; i < categories.Length; i++)
        {
            var itemName = categories[i];

            // Rifles, vests, shields and helmets each draw a count between bounds 3 and 5; the
            // machine gun branch swaps in bounds 1 and 2.
            var currentMax = maxRifles;
            var currentMaxArmour = maxArmour;

            if (itemName == "Machine gun")
            {
                currentMax = maxMachineGuns;
                currentMaxArmour = maxBullets;
            }

            var numOfItems = GameManager.Random.Next(currentMax, currentMaxArmour);
            for (int j = 0; j < numOfItems; j++)
            {
                var tempItem = ItemManager.ItemDatabase.GetItemWithName(categories[i]).Clone(true);
                allItems.Add(tempItem);

                // Add ammo based on weapon type
                if (tempItem.GetWeaponType() == ItemManager.Item.WeaponType.Ranged)
                {
                    var numOfBullets = GameManager.Random.Next(minBullets, maxBullets2);

                    var ammunition = ItemManager.ItemDatabase.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition);

                    var ammoForWeapon = ammunition.Where(ammo => ammo.GetProperty<ItemManager.Item.AmmunitionProperties>().WeaponType == tempItem.GetProperty<ItemManager.Item.WeaponProperties>().AmmunitionType).FirstOrDefault();
                    if (ammoForWeapon != null)
                    {
                        var bullets = ammoForWeapon.Clone(true);
                        bullets.Quantity = numOfBullets;
                        allItems.Add(bullets);
                    }
                }
            }
        }
        // Items are added to the location only after the whole collection is built.
        allItems.ToList().ForEach(i => { loc.AddItem(i); });
        return allItems;
    }
    
    /// <summary>
    /// Run on departure day: entrances go back to full strength but drop to Light or Weak quality,
    /// leaving the empty site easier to enter.
    /// </summary>
    static void StripOutpost()
    {
        var outpost = (LocationManager.Location)GameState.Globals["Outpost_Location"];

        foreach (var entrance in outpost.Entrances)
        {
            entrance.BarricadeStrength = entrance.MaxBarricadeStrength;
            
            int chance = GameManager.Random.Next(0, 3);
            switch (chance)
            {
                case 0:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Light;
                    break;
                case 1:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Light;
                    break;
                case 2:
                    entrance.BarricadeQuality = LocationManager.Location.Entry.EntryBarricadeQualities.Weak;
                    break;
            }
        }
    }

    /// <summary>
    /// The next arrival is the weekday before the departure day, almost a week away: departure 3
    /// gives arrival 2, then a new departure from arrival plus a random offset from bounds 2 and 4.
    /// </summary>
    static void ScheduleNewOutpost()
    {
        GameState.Globals["Outpost_ArrivalDayOfWeek"] = ((int)GameState.Globals["Outpost_DepartureDayOfWeek"] + 6) % 7;
        GameState.Globals["Outpost_DepartureDayOfWeek"] = ((int)GameState.Globals["Outpost_ArrivalDayOfWeek"] + GameManager.Random.Next(2, 4)) % 7;
    }
}
