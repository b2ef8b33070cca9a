/*
 * Debug actions that each change or report one slice of live game state: time, weather, zombies,
 * survivors, items, relationships, dilemmas and end-game states. Most actions act on
 * GameState.Locations.SelectedLocation, so the location must be chosen before one is run, and some
 * actions (ScatterAroundAllLocations, NukeZombiesInAndAroundAllLocations) leave that selection
 * changed. Larger setups are built by chaining smaller actions, for example PrepareBreachTest and
 * ___forceMilitaryToMoveToOutpost call InstantArmoury, and MakeSuperheroes ends with
 * SetRelationshipsToMax and CureRestFeedAll. Item actions share one pattern: copy
 * ItemManager.ItemDatabase into a temporary ItemCollection to filter by type, then clone each
 * chosen entry by name into the location.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.DX9Renderer;
using static Tortevik.ZombieManager;
using System.Windows.Forms;
using static Tortevik.DebugManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.GameManager;
using static Tortevik.MapManager;
using static Tortevik.RescueItemManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.DiaryManager;

/// <summary>
/// Static holder for the actions, with no fields and no shared state of its own; every method reads
/// or writes the global managers directly.
/// </summary>
public class MagicDebug {

    /// <summary>
    /// Logs two values side by side: the option the player chose and the answer the relationship
    /// events script gives, so a mismatch between them shows up in the log.
    /// </summary>
    public static void ___checksurvivorhurt() {

        Log.Write("PLAYER'S SETTING: " + GameOptions.SurvivorsFight);
        Log.Write("REGISTERED SETTING: " + ZafehouseScript_RelationshipEvents.SurvivorsCanHurtEachOther());
    
    
    }

    public static void ___setLynchAttack() {

        // SetDebug runs before the status output, so the report reflects the state that SetDebug
        // has just forced.
        ZafehouseScript_Dilemma_LynchMob.SetDebug();
        ZafehouseScript_Dilemma_LynchMob.OutputDilemmaStatus();
    
    }

    public static void ___lynchstatus() {

        ZafehouseScript_Dilemma_LynchMob.OutputDilemmaStatus();
    
    }

    /// <summary>
    /// DateTime is immutable and AddDays returns a new value, so the result must be assigned back
    /// to CurrentDate or the skip has no effect. Only the date moves and nothing here runs the
    /// hours in between.
    /// </summary>
    public static void ___skipADay() {

        GameManager.CurrentDate = GameManager.CurrentDate.AddDays(1);
    
    }

    /// <summary>
    /// Schedules the next military attack for five hours after the current game time; for example,
    /// a CurrentDate of 14:00 stores 19:00 in the globals.
    /// </summary>
    public static void ___forceMilitaryToAttackIn5Hours() {

        var next_moment = GameManager.CurrentDate;
        next_moment = next_moment.AddHours(5);

        // The attack date is stored as a DateTime under a string key, so any reader of this global
        // must cast it back to DateTime.
        GameState.Globals["next_military_attack_date"] = next_moment;
        // The outpost is also flagged as completed alongside the attack date.
        GameState.Globals["Outpost_Completed"] = true;
    
    }

    /// <summary>
    /// Puts the outpost dilemma in its debug state, then fills the selected location with weapons
    /// and ammunition and maxes every living pair's relationship score.
    /// </summary>
    public static void ___forceMilitaryToMoveToOutpost() {

        ZafehouseScript_Dilemma_Outpost.SetToDebug();
        InstantArmoury();
        SetRelationshipsToMax();

    }

    /// <summary>
    /// Prints the dilemma status first and then the military attack report.
    /// </summary>
    public static void ___outpostReport() {

        ZafehouseScript_Dilemma_Outpost.OutputDilemmaStatus();
        ZafehouseScript_OutpostEvents.OutputMilitaryAttackReport();

    }

    public static void __getTrapReport() {

        OutdoorTrapHelper.OutputOutdoorTrapStatus();
    
    }

    public static void __getMayorReport() {

        ZafehouseScript_MayorEvents.OutputKnownAndSearched();
    
    }

    public static void __reportFortLevels() {

        FortificationManager.OutputFortLevels(true);
    
    }

    /// <summary>
    /// Assigns each accessible location to SelectedLocation in turn, because the scatter helper
    /// only works on the selected location. The selection is left on the last accessible location
    /// when the loop ends.
    /// </summary>
    public static void ScatterAroundAllLocations() {

        foreach (var loc in GameState.Locations.AllLocations.GetAccessible()) {

            GameState.Locations.SelectedLocation = loc;
            ScatterFifteenZombiesOutsideSelectedLocation();
        
        }

    }

    /// <summary>
    /// Logs the selected location's tools twice, once as they are and once after
    /// FilterOutProtectionGear, so the two grouped lists can be compared to see what the filter
    /// drops.
    /// </summary>
    public static void checkProtFilter() {

        Log.Write(GameState.Locations.SelectedLocation
                              .GetAllItems()
                              .GetItemsOfType(Item.GameItemTypes.Tool)
                              .ToGroupedString());

        Log.Write(GameState.Locations.SelectedLocation
                              .GetAllItems()
                              .GetItemsOfType(Item.GameItemTypes.Tool)
                              .FilterOutProtectionGear()
                              .ToGroupedString());
    
    }

    /// <summary>
    /// Passing true forces the caravan's help state on, and resetHelpingCaravan passes false to
    /// turn it off again.
    /// </summary>
    public static void forceHelpingCaravan() {

        ZafehouseScript_Dilemma_Caravan.forceHelpState(true);
    
    }

    public static void resetHelpingCaravan() {

        ZafehouseScript_Dilemma_Caravan.forceHelpState(false);

    }

    public static void checkCaravan() {

        ZafehouseScript_Dilemma_Caravan.OutputDilemmaStatus();
    
    }

    /// <summary>
    /// Barricades every entrance of the selected location to full strength first, then shifts the
    /// survivor pool and tries to attract a survivor there.
    /// </summary>
    public static void prepMeddle() {

        SecureSelectedLocation();
        TryFloatingSurvivorDiscover();

    }

    public static void outputPoolDetails() {

        PoolHelper.OutputSurvivorLocations();

    }

    /// <summary>
    /// The survivor pool is shifted before the attraction attempt, so the attempt works on the
    /// updated pool. The selected location and its current survivors are both passed in.
    /// </summary>
    public static void TryFloatingSurvivorDiscover() {
        
        PoolHelper.ShiftSurvivors(true);
        PoolHelper.tryToAttractSurvivor(true, GameState.Locations.SelectedLocation, GameState.Locations.SelectedLocation.Survivors);
    
    }

    /// <summary>
    /// ToList takes a snapshot of all locations before filtering. Every location except the
    /// starting one is flagged Inaccessible; none is removed from the collection.
    /// </summary>
    public static void DestroyAllLocsButStarting() {

        foreach (var loc in GameState.Locations.AllLocations.ToList().Where(l => l != GameState.Locations.StartingLocation)) {

            loc.Inaccessible = true;
        
        }
    
    }

    /// <summary>
    /// Picks one accessible location with no survivors. The result is null-checked before use, so a
    /// town where every accessible location is populated is left unchanged.
    /// </summary>
    public static void DestroyRandomUnpopulatedLoc() {

        var unpopulated = GameState.Locations.AllLocations.GetAccessible().ToList().Where(l => l.Survivors.Count == 0).Random();

        if (unpopulated != null)
            unpopulated.Inaccessible = true;
    
    }

    public static void OutputResourceFactoryDetails() {

        FactoryManager.outputResourceFactoryVariables();

    }

    /// <summary>
    /// Prints each living survivor's effectiveness for the task stored under "Modify", computed
    /// with a third argument of 1.
    /// </summary>
    public static void OutputTaskBonus() {

        string col = "Modify";

        var task = TaskManager.TaskDatabase[col];
        var s = GameState.Survivors.LivingSurvivors;

        ("==Survivor effectiveness for " + col + "==").StringToConsole();

        s.ToList().ForEach(c=> {  

            var effect = TaskManager.CalculateSurvivorEffectivenessForTask(task, c, 1);

            (c.Name + ": " + effect.ToString()).StringToConsole();   
        
        });

        var s1 = TaskManager.TaskDatabase[col];

    
    }

    /// <summary>
    /// Adjusts knowledge of the "Modify" task for all living survivors with the arguments 3, 2 and
    /// 6, then reprints the effectiveness list so the change shows at once.
    /// </summary>
    public static void AdjustTaskKnowledge() {

        string col = "Modify";

        var task = TaskManager.TaskDatabase[col];

        HelperFunctions.AdjustTaskKnowledge(GameState.Survivors.LivingSurvivors, task, 3, 2, 6);
        OutputTaskBonus();
    }

    /// <summary>
    /// Noise is always raised at the starting location rather than the selected one, and it is
    /// printed straight after.
    /// </summary>
    public static void MakeNoise() {

        GameState.Locations.StartingLocation.MakeNoise(Loudness.VeryHigh);
        OutputNoise();
    
    }

    public static void OutputNoise() {

        Log.Write("Noise: " + GameState.Locations.StartingLocation.Noise.ToString());
    
    }

    /// <summary>
    /// Alternates filth by position in the selected location's survivor list: even indices get 5
    /// and odd indices get 50, so three survivors end up 5, 50, 5.
    /// </summary>
    public static void MakeCleanAndFilthy() {
        
        var surv = GameState.Locations.SelectedLocation.Survivors;
        for (int i = 0; i < surv.Count; i++) {

            if (i % 2 == 0) {

                surv[i].Filth = 5;
            
            }
            else {

                surv[i].Filth = 50;
            
            }
        
        }

        // The printout covers every living survivor, not only those at the selected location.
        OutputFilthLevels();
    
    }

    public static void OutputFilthLevels() {

        foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

            surv.Filth.ToString().StringToConsole();
        
        }

    
    
    }

    /// <summary>
    /// Chooses the hint helper from the game mode: Rescue uses the classic hint, Repair the
    /// road-kill hint and Survive the survive hint. The hint location's address is then logged.
    /// </summary>
    public static void GetLocationHint() {

        Location hint_loc = null;

        if (GameState.GameMode == GameModes.Rescue) {

            hint_loc = GameStartHelpers.GetClassicLocationHint();
        
        }
        else if (GameState.GameMode == GameModes.Repair) {

            hint_loc = GameStartHelpers.GetRoadKillLocationHint();

        }
        else if (GameState.GameMode == GameModes.Survive) {

            hint_loc = GameStartHelpers.GetSurviveLocationHint();
        
        }

        Log.Write(hint_loc.Address);

    }

    public static void StartStorm() {

        GameState.Environment.SetWeather(GameState.Environment.WeatherStates.Storming);
    
    }

    /// <summary>
    /// Collects rain days, storm nights and the rain timers from the globals into one DebugHelper
    /// table and sends it to the debugger.
    /// </summary>
    public static void OutputWeatherVariables() {

        // The weather globals are stored untyped, so each must be cast back to the dictionary or
        // int type that was stored.
        var rains = ((Dictionary<int, bool>)GameState.Globals["RainDays"]);
        var storms = ((Dictionary<int, bool>)GameState.Globals["StormNights"]);

        var helper = new DebugHelper("Weather variables", 30);

        // current_day is a fractional day count. For example, 36 hours after the start it is 1.5,
        // so the filters below list days 2, 3 and 4.
        var current_day = (GameManager.CurrentDate - GameManager.StartDate).TotalDays;
        // Only entries from the current day up to but not including day 5 are listed, in ascending
        // day order.
        foreach (KeyValuePair<int, bool> pair in rains.Where(pair => pair.Key >= current_day && pair.Key < 5).OrderBy(pair => pair.Key)) {

            helper.Add("Rain day: " + pair.Key, pair.Value);
        
        }
        
        foreach (KeyValuePair<int, bool> pair in storms.Where(pair => pair.Key >= current_day && pair.Key < 5).OrderBy(pair => pair.Key)) {

            helper.Add("Storm night: " + pair.Key, pair.Value);

        }

        helper.Add("Rain duration", (int)GameState.Globals["MaxRainDuration"]);
        helper.Add("Rain delay", (int)GameState.Globals["MaxRainDelay"]);

        string current_weather = null;

        // Maps the three known weather states to labels. Any other state leaves current_weather
        // null.
        switch (GameState.Environment.Weather) {

            case GameState.Environment.WeatherStates.Normal: current_weather = "Normal"; break;
            case GameState.Environment.WeatherStates.Raining: current_weather = "Raining"; break;
            case GameState.Environment.WeatherStates.Storming: current_weather = "Storming"; break;

        }

        helper.Add("Current weather", current_weather);
        helper.Add("Current day", (int)(GameManager.CurrentDate - GameManager.StartDate).TotalDays);
        helper.Add("Current hour", GameManager.CurrentDate.Hour);
        helper.Add("Next start hour", (int)GameState.Globals["RainStartHour"]);
        helper.Add("Hours of continuous rain", (int)GameState.Globals["RainDuration"]);
        helper.Add("Hours since rain", (int)GameState.Globals["LastRainfall"]);

        helper.OutputToDebugger();
    
    }

    public static void OutputDilemmaVariables() {

        Trackers.DilemmaTrackerDatabase["Believers"].OutputVariables();
        Trackers.DilemmaTrackerDatabase["LynchMob"].OutputVariables();
    
    }

    /// <summary>
    /// Only logs items and changes nothing. It lists hidden, unmodified weapons and tools at the
    /// selected location that CheckForModifiableItemValues accepts under strategy_dict.
    /// </summary>
    public static void RandomiseItemsByPriority() {

        /*Prioritise weapons, then tools */
        var loc = GameState.Locations.SelectedLocation;

        List<Item.GameItemTypes> modifiable_types = new List<Item.GameItemTypes>();

        modifiable_types.Add(Item.GameItemTypes.Weapon);
        modifiable_types.Add(Item.GameItemTypes.Tool);

        ItemCollection items = new ItemCollection(loc.GetAllItems()
            .Where(item => item.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Hidden && modifiable_types.Contains(item.PrimaryItemType) && !item.Modified && ZafehouseScript_Task_Modify.CheckForModifiableItemValues(item, ZafehouseScript_Task_Modify.strategy_dict))
            .OrderBy(item => modifiable_types.IndexOf(item.PrimaryItemType))
            .ThenBy(item => GameManager.Random.NextDouble()));

        foreach (Item item in items) {

            // str starts as null, but concatenating with += treats null as an empty string, so the
            // first prefix needs no special case.
            string str = null;

            if (item.PrimaryItemType == Item.GameItemTypes.Weapon) {

                str += "Weapon: ";
            
            }
            else if (item.PrimaryItemType == Item.GameItemTypes.Tool) {

                str += "Tool: ";

            }
            else {

                str += "Other: ";
            
            }

            str += item.Name;

            str.StringToConsole();
        
        }
    
    }

    public static void OutputSurvivorStats() {

        LPHelpers.OutputSurvivorStats();
    
    }

    public static void InitialiseVehicleVictory() {

        VehicleVictoryHelpers.SetVehicleVariables();

    }

    public static void OutputVehicleVictoryVariables() {

        VehicleVictoryHelpers.OutputVehicleVictoryStatus();
    
    }

    /// <summary>
    /// Keys are copied with ToList before the loop, so PartProgress can change the progress
    /// dictionary without breaking the enumeration. Each part gets a progress of 100.
    /// </summary>
    public static void RepairVehicle() {

        foreach (string part_name in ((Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"]).Keys.ToList()) {

            VehicleVictoryHelpers.PartProgress(part_name, 100);
            
        }

    }

    /// <summary>
    /// Runs the lynch mob combat resolver as a simulation under the "MobyDick - StartSettings"
    /// setup, with "LynchMob_LastBattleResult" as the third argument.
    /// </summary>
    public static void CycleImpromptuSimulationSetups() {

        string impromptu_setup = null;

        impromptu_setup = "MobyDick - StartSettings";

        HelperFunctions.RunImpromptuSimulationWithCurrentSettings(ZafehouseScript_Dilemma_LynchMob.ResolveCombat, impromptu_setup, "LynchMob_LastBattleResult");
    
    }

    public static void OutputCriticalVariables() {

        ZafehouseScript_Dilemma_Believers.OutputDilemmaStatus();
    
    }

    /// <summary>
    /// Random.Next has an exclusive upper bound, so this adds between 5 and 14 zombies, each on a
    /// random cell next to the selected location.
    /// </summary>
    public static void ScatterZombiesOutsideSelectedLocation() {

        int num_zombies = GameManager.Random.Next(5, 15);

        Location loc = GameState.Locations.SelectedLocation;

        for (int i = 0; i < num_zombies; i++) {

            TownBit bit = loc.GetRandomAdjacentCell();

            // Each zombie is linked three ways: it is added to the cell's list, its CurrentTownBit
            // points back at the cell, and it is registered in the global ZombieManager.Zombies.
            // Each of the three scatter methods writes all three links.
            Zombie zombie = new Zombie();
            bit.Zombies.Add(zombie);
            zombie.CurrentTownBit = bit;

            Log.Write("Adding zombie near " + loc.Name.ToLower() + " (" + bit.ToString() + ")");

            ZombieManager.Zombies.Add(zombie);
        
        }
    
    }

    public static void ScatterFiveZombiesOutsideSelectedLocation() {

        // Random.Next returns the minimum when both bounds are equal, so this always adds exactly
        // 5 zombies.
        int num_zombies = GameManager.Random.Next(5, 5);

        Location loc = GameState.Locations.SelectedLocation;

        for (int i = 0; i < num_zombies; i++) {

            TownBit bit = loc.GetRandomAdjacentCell();

            Zombie zombie = new Zombie();
            bit.Zombies.Add(zombie);
            zombie.CurrentTownBit = bit;

            Log.Write("Adding zombie near " + loc.Name.ToLower() + " (" + bit.ToString() + ")");

            ZombieManager.Zombies.Add(zombie);

        }

    }

    public static void ScatterFifteenZombiesOutsideSelectedLocation() {

        // Both bounds are 15, so exactly 15 zombies are added each call.
        int num_zombies = GameManager.Random.Next(15, 15);

        Location loc = GameState.Locations.SelectedLocation;

        for (int i = 0; i < num_zombies; i++) {

            TownBit bit = loc.GetRandomAdjacentCell();

            Zombie zombie = new Zombie();
            bit.Zombies.Add(zombie);
            zombie.CurrentTownBit = bit;

            Log.Write("Adding zombie near " + loc.Name.ToLower() + " (" + bit.ToString() + ")");

            ZombieManager.Zombies.Add(zombie);

        }

    }

    /// <summary>
    /// Takes a snapshot of the living survivors so that indices stay stable while survivors die. It
    /// kills indices 0 to Count-2 and leaves the last one alive. With no survivors the bound is -1
    /// and nothing happens.
    /// </summary>
    public static void KillAllSurvivorsButOne() {

        var surv_list = GameState.Survivors.LivingSurvivors.ToList();
        int col = surv_list.Count;

        for (int i = 0; i < col-1; i++) {
           
            Log.Write("Killing " + surv_list[i].Name);
            surv_list[i].Kill(Survivor.DeathCauses.ZombieAttack);
       
        }

    
    }

    /// <summary>
    /// Builds one debugger entry that lists the selected location's modified items first and
    /// unmodified items second, in two passes over the same snapshot.
    /// </summary>
    public static void ListItemsAtSelectedLocation() {

        Location loc = GameState.Locations.SelectedLocation;
        var list = loc.GetAllItems().ToList();
        var builder = new EntryBuilder();

        builder.AddString("Modified items at: " + loc.Name);

        foreach (Item i in list) {

            if (i.Modified == true)
                builder.AddString(i.Name);
        
        }

        builder.AddString("Unmodified items at: " + loc.Name);

        foreach (Item i in list) {

            if (i.Modified == false)
                builder.AddString(i.Name);
        
        }

        builder.WriteToDebugger();
    
    }

    /// <summary>
    /// Sets the Spotted flag directly on every zombie in the global list. SpotAllZombiesInRadius
    /// instead calls Spot() on a limited set.
    /// </summary>
    public static void SpotAllZombiesOnMap() {

        foreach (Zombie zombie in ZombieManager.Zombies) {

            zombie.Spotted = true;
        
        }
    
    }

    /// <summary>
    /// Sends every survivor, living or not, toward the first location returned for the Neighbour
    /// distance around the starting location. An empty result would make the [0] index throw.
    /// </summary>
    public static void PrepareBreachTest() {

        Location breach = LocationManager.GetRandomLocationsFromLocationByDistance(GameState.Locations.StartingLocation, LocationManager.LocationSearchDistance.Neighbour)[0];

        foreach (Survivor surv in GameState.Survivors.AllSurvivors) {

            surv.DestinationLocation = breach;
        
        }

        // The armoury is added at the selected location, which need not be the starting or the
        // breach location.
        InstantArmoury();

        // PlaceZombiesNearLocations on the debug window's MagicDebug is called twice in a row.
        Tortevik.DebugWindow.MagicDebug.PlaceZombiesNearLocations();
        Tortevik.DebugWindow.MagicDebug.PlaceZombiesNearLocations();
    
    }

    public static void TriggerGameLoss() {
        GameManager.LoseGame();
    }

    /// <summary>
    /// Sets a 48-point end-game font and the victory text, with the Won state, before WinGame is
    /// called.
    /// </summary>
    public static void TriggerGameWin() {

        GameManager.SetEndGameFontSize(48);

        string win_text = GameState.Survivors.LivingSurvivors.ToString() + " able to contact the chopper, but weren't at the rescue location. ";
        win_text += "The chopper didn't stick around. ";

        GameManager.SetEndGameText(win_text, GameManager.GameVictoryStates.Won);

        GameManager.WinGame();
    }

    /// <summary>
    /// Each of the relationship setters below walks the pairs returned by GetAllPairsInCollection
    /// for the living survivors and writes one score per pair through the Relationships indexer.
    /// </summary>
    public static void SetRelationshipsToZero() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            SurvivorManager.Relationships[pair[0], pair[1]].Score = 0;
        
        }

    }

    public static void SetRelationshipsToMixedLow() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            // The exclusive upper bound gives scores from 0 to 3.
            SurvivorManager.Relationships[pair[0], pair[1]].Score = GameManager.Random.Next(0,4);
        
        }

    }

    public static void SetRelationshipsToMax() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            // 10 is the value that other actions such as MakeSuperheroes and
            // ___forceMilitaryToMoveToOutpost rely on for maxed relationships.
            SurvivorManager.Relationships[pair[0], pair[1]].Score = 10;
        
        }

    }

    public static void SetRelationshipsToMid() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            SurvivorManager.Relationships[pair[0], pair[1]].Score = 5;
        
        }

    }

    public static void SetRelationshipsToRandom() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            // The exclusive upper bound gives scores from 0 to 9, so 10 is never drawn here.
            SurvivorManager.Relationships[pair[0], pair[1]].Score = GameManager.Random.Next(0, 10);
        
        }
    
    }

    /// <summary>
    /// Seeds scores from prejudice: a pair with prejudice in both directions gets 2, a pair with
    /// prejudice in one direction gets 3 or 4, and a pair without prejudice gets 6 or 7, given
    /// Random.Next's exclusive upper bound.
    /// </summary>
    public static void SetRelationshipsToNatural() {

        foreach (var pair in HelperFunctions.GetAllPairsInCollection(GameState.Survivors.LivingSurvivors)) {

            var surv_1 = pair[0];
            var surv_2 = pair[1];

            // The both-directions test must come first, because it also passes the plain
            // PrejudicesExists test in the next branch.
            if (SurvivorManager.PrejudicesExists(surv_1, surv_2) && SurvivorManager.GetPrejudiceDirection(surv_1, surv_2) == SurvivorManager.PrejudiceDirection.Both) {

                SurvivorManager.Relationships[surv_1, surv_2].Score = GameManager.Random.Next(2, 3);
            
            }
            else if (SurvivorManager.PrejudicesExists(surv_1, surv_2)) {

                SurvivorManager.Relationships[surv_1, surv_2].Score = GameManager.Random.Next(3, 5);
            
            }
            else {

                SurvivorManager.Relationships[surv_1, surv_2].Score = GameManager.Random.Next(6, 8);
            
            }

        }
    
    }

    /// <summary>
    /// Logs each injury key with its description appended directly, with no separator between them.
    /// </summary>
    public static void OutputInjuryDescriptions() {

        foreach (var pair in SurvivorManager.InjuryDatabase) {

            Log.Write(pair.Key + pair.Value.Description);
        
        }
    
    }

    /// <summary>
    /// Snapshots with ToList before calling Destroy, so destroying an item cannot alter the
    /// collection being walked. Ammunition is removed along with the weapons.
    /// </summary>
    public static void RemoveAllWeapons() {

        GameState.Locations.SelectedLocation.GetAllItems().GetItemsOfType(Item.GameItemTypes.Weapon, true).ToList().ForEach(item => item.Destroy());
        
        GameState.Locations.SelectedLocation.GetAllItems().GetItemsOfType(Item.GameItemTypes.Ammunition, true).ToList().ForEach(item => item.Destroy());
    }

    /// <summary>
    /// Clears weapons and ammunition at the selected location, then restocks it randomly: each
    /// non-special melee weapon has a 75% chance and each ranged weapon a 50% chance of one copy,
    /// and every ammunition type gets 100 copies.
    /// </summary>
    public static void MinimalWeapons() {

        MagicDebug.RemoveAllWeapons();
        // The database is copied into an ItemCollection only to use GetItemsOfType. Items actually
        // placed are fresh clones fetched by name, not the database entries themselves.
        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);
        
        }

        float melee_chance = 0.75f;
        float ranged_chance = 0.5f;

        var weapons = all_item_data.GetItemsOfType(Item.GameItemTypes.Weapon, true);

        foreach (Item weapon in weapons.Where(wep => !wep.IsSpecial)) {

            float spread_chance = (weapon.GetProperty<Item.WeaponProperties>().IsMelee) ? melee_chance : ranged_chance;

            // NextDouble returns a value in [0, 1), so a chance of 0.75 passes about three times
            // in four.
            if (spread_chance > GameManager.Random.NextDouble()) {

                Item item = ItemManager.ItemDatabase.GetItemWithName(weapon.Name).Clone();
                GameState.Locations.SelectedLocation.AddItem(item);

            }
        
        }

        var ammos = all_item_data.GetItemsOfType(Item.GameItemTypes.Ammunition, true);

        foreach (Item ammo in ammos) {

            for (int i = 0; i < 100; i++) {

                Item ammoItem = ItemManager.ItemDatabase.GetItemWithName(ammo.Name).Clone();
                GameState.Locations.SelectedLocation.AddItem(ammoItem);

            }

        }

    
    }

    /// <summary>
    /// Adds 10 clones of every non-special weapon and 500 of every ammunition type to the selected
    /// location. Several preparation actions reuse it.
    /// </summary>
    public static void InstantArmoury() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var weapons = all_item_data.GetItemsOfType(Item.GameItemTypes.Weapon, true);

        foreach (Item weapon in weapons) {

            if (!weapon.IsSpecial) {

                for (int i = 0; i < 10; i++) {

                    Item item = ItemManager.ItemDatabase.GetItemWithName(weapon.Name).Clone();
                    GameState.Locations.SelectedLocation.AddItem(item);

                }

            }

        }

        var ammos = all_item_data.GetItemsOfType(Item.GameItemTypes.Ammunition, true);

        foreach (Item ammo in ammos) {
            
            for (int i = 0; i < 500; i++) {

                Item ammoItem = ItemManager.ItemDatabase.GetItemWithName(ammo.Name).Clone();
                GameState.Locations.SelectedLocation.AddItem(ammoItem);

            }            

        }
    
    }

    /// <summary>
    /// Same ammunition step as InstantArmoury without the weapons: 500 clones of each ammunition
    /// type at the selected location.
    /// </summary>
    public static void InstantAmmoDump() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var ammos = all_item_data.GetItemsOfType(Item.GameItemTypes.Ammunition, true);

        foreach (Item ammo in ammos) {

            for (int i = 0; i < 500; i++) {

                Item ammoItem = ItemManager.ItemDatabase.GetItemWithName(ammo.Name).Clone();
                GameState.Locations.SelectedLocation.AddItem(ammoItem);

            }
        }
    
    }

    /// <summary>
    /// Adds 6 clones of each tool to the selected location, skipping any tool whose name is in
    /// modded_tools.
    /// </summary>
    public static void InstantWorkshop() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var modded_tools = new List<string>() {"Motion sensor"};

        var tools = all_item_data.GetItemsOfType(Item.GameItemTypes.Tool, true);

        foreach (Item tool in tools) {

            if (!modded_tools.Contains(tool.Name)) {

                for (int i = 0; i < 6; i++) {

                    Item utility = ItemManager.ItemDatabase.GetItemWithName(tool.Name).Clone();
                    GameState.Locations.SelectedLocation.AddItem(utility);

                } //end for i

            } //end if cool

        } //end foreach

    }

    /// <summary>
    /// Adds 5 clones of each furniture item to the selected location. The exclusion list only
    /// matters if a furniture item carries that name.
    /// </summary>
    public static void InstantPantry() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var modded_furniture = new List<string>() { "Motion sensor" };

        var furnitures = all_item_data.GetItemsOfType(Item.GameItemTypes.Furniture, true);

        foreach (Item furni in furnitures) {

            if (!modded_furniture.Contains(furni.Name)) {

                for (int i = 0; i < 5; i++) {

                    Item furniture = ItemManager.ItemDatabase.GetItemWithName(furni.Name).Clone();
                    GameState.Locations.SelectedLocation.AddItem(furniture);

                } //end for i

            } //end if cool

        } //end foreach

    }

    /// <summary>
    /// Adds 20 clones of each medicine item to the selected location, with the same name-based
    /// exclusion as the other stocking actions.
    /// </summary>
    public static void InstantHospital() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var modded_medical = new List<string>() { "Motion sensor" };

        var medical_items = all_item_data.GetItemsOfType(Item.GameItemTypes.Medicine, true);

        foreach (Item med in medical_items) {

            if (!modded_medical.Contains(med.Name)) {

                for (int i = 0; i < 20; i++) {

                    Item medical = ItemManager.ItemDatabase.GetItemWithName(med.Name).Clone();
                    GameState.Locations.SelectedLocation.AddItem(medical);

                } //end for i

            } //end if cool

        } //end foreach
    
    }

    public static void DiscoverAllRescueItems() {

        RescueItemHelpers.DiscoverAllItems();

    }

    /// <summary>
    /// Each discovery is given a null first argument and the selected location.
    /// </summary>
    public static void DiscoverRandomNumberOfRescueItems() {

        for (int i=0 ; i < GameManager.Random.Next(1,4) ; i++) {

            RescueItemHelpers.DiscoverRandomItemAndAddDiaryEntry(null, GameState.Locations.SelectedLocation);

        }
    
    }

    /// <summary>
    /// Discover(false) is only called when the radio is not yet discovered, so repeated use does
    /// nothing more.
    /// </summary>
    public static void DiscoverRadio() {
        
        RescueItem radio = RescueItemManager.RescueItemDatabase["Radio"];

        if (!radio.IsDiscovered) {

            radio.Discover(false);
        
        }
    
    }

    /// <summary>
    /// Copies the whole item database, sorts it by the Value filter and logs each name with its
    /// ItemValue.
    /// </summary>
    public static void OutputItemDatabaseByValue() {

        var all_item_data = new ItemCollection();
        all_item_data.AddRange(ItemManager.ItemDatabase);
        
        ItemCollection.ItemFilters sort_cat = ItemCollection.ItemFilters.Value;
        all_item_data.SortBy(sort_cat);

        foreach (Item item in all_item_data) {

            Log.Write(item.Name + ": " + item.ItemValue.ToString());
        
        }
    
    }

    /// <summary>
    /// Asks for a target folder, starting at c:\temp\photos. A cancelled dialog does nothing; on
    /// OK, every texture whose key prefix is in accepted_strings is turned into a photo texture and
    /// written to that folder.
    /// </summary>
    public static void ProduceAllPhotos() {

        /*Get folder */
        FolderBrowserDialog fb = new FolderBrowserDialog();
        fb.SelectedPath = @"c:\temp\photos";
        DialogResult result = fb.ShowDialog();

        if (result == DialogResult.OK) {

            /*Get all the assets */
            /*Huge preliminary rejection */
            List<string> accepted_strings = new List<string>(new string[] { "port", "house", "church", "factory", "hospital", "hotel", "library", "policestation", "prison", "school", "store", "university", "warehouse", "bank", "diner", "girlscout", "girlscoutfamily", "piper", "lynchmob", "mobydick", "mobydickfight", "painkiller" });

            foreach (string str in InterfaceManager.TextureAssets.Keys) {

                // The prefix is the text before the first underscore, so a key such as
                // "church_2.jpg" matches "church". A key with no underscore is compared as a
                // whole.
                var list = str.Split('_');

                if (list.Length > 0 && accepted_strings.Contains(list[0])) {

                    var path =  fb.SelectedPath + "\\" + str;

                    TexturePlus photo = InterfaceManager.CreatePhotoTexture(InterfaceManager.TextureAssets[str]);

                    // Replace swaps every "jpg" in the full path, including the folder part, so
                    // the file is written with a png name.
                    DX9Renderer.TextureToFile(photo, path.Replace("jpg", "png"));

                    // Each photo texture is disposed straight after saving, so textures do not
                    // build up over the loop.
                    photo.Dispose();

                }

            }

            MessageBox.Show("Images saved to \"" + fb.SelectedPath + "\".", "Zafehouse 2");
        
        }

    
    }

    /// <summary>
    /// Runs four passes over the living survivors, each adding a modifier to one randomly chosen
    /// stat, scaled from that stat's base value.
    /// </summary>
    public static void ApplyRandomStatMods() {

        for (int h = 0; h < 4; h++) { //4 times for inflation factor up to x4
           
            foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

                int is_negative = 1;

                if (GameManager.Random.Next(0, 1) == 0) {

                    is_negative = -1;

                } //end if

                int which_stat = GameManager.Random.Next(0, 3);
                // Next(50, 300) gives 50 to 299, and after dividing by 100 and rounding up the
                // factor is 1, 2 or 3. For example 150 becomes 1.5 and then 2.
                int tinyN = (int)Math.Ceiling(GameManager.Random.Next(50, 300) / 100f);


                switch (which_stat) {

                    case 0:

                        int aBase = surv.Statistics.Acumen.BaseValue; //duplicated and hardcoded
                        aBase *= tinyN * is_negative;

                        surv.Statistics.Acumen.AddModifier("Magical acumen mod", 30 * 6, aBase); //half a year

                        break;


                    case 1:

                        int wBase = surv.Statistics.Wits.BaseValue; //duplicated and hardcoded
                        wBase *= tinyN * is_negative;

                        surv.Statistics.Wits.AddModifier("Magical wits mod", 30 * 6, wBase); //half a year

                        break;


                    case 2:

                        int gBase = surv.Statistics.Grit.BaseValue; //duplicated and hardcoded
                        gBase *= tinyN * is_negative;

                        surv.Statistics.Grit.AddModifier("Magical grit mod", 30 * 6, gBase); //half a year

                        break;


                    case 3:

                        int vBase = surv.Statistics.Vigour.BaseValue; //duplicated and hardcoded
                        vBase *= tinyN * is_negative;

                        surv.Statistics.Vigour.AddModifier("Magical vigour mod", 30 * 6, vBase); //half a year

                        break;

                }

            }
        
        }

    }
    
    /// <summary>
    /// Four passes, each adding modifiers to all four stats of every living survivor. is_negative
    /// stays 1 here, so every modifier is positive.
    /// </summary>
    public static void ApplyCombatStatMods() {

        for (int h = 0; h < 4; h++) {
            
            //4 times for inflation factor up to x4

            foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

                int is_negative = 1;

                // One factor of 1 to 3 is drawn per survivor per pass and shared by all four
                // stats. A survivor with base grit 4 and factor 2 gets a +8 grit modifier lasting
                // 30 * 6 = 180 units.
                int tinyN = (int)Math.Ceiling(GameManager.Random.Next(50, 300) / 100f);

                int gBase = surv.Statistics.Grit.BaseValue; //duplicated and hardcoded
                gBase *= tinyN * is_negative;

                surv.Statistics.Grit.AddModifier("Magical grit mod", 30 * 6, gBase); //half a year

                int vBase = surv.Statistics.Vigour.BaseValue; //duplicated and hardcoded
                vBase *= tinyN * is_negative;

                surv.Statistics.Vigour.AddModifier("Magical vigour mod", 30 * 6, vBase); //half a year

                int wBase = surv.Statistics.Wits.BaseValue; //duplicated and hardcoded
                wBase *= tinyN * is_negative;

                surv.Statistics.Wits.AddModifier("Magical wit mod", 30 * 6, wBase); //half a year

                int aBase = surv.Statistics.Acumen.BaseValue; //duplicated and hardcoded
                aBase *= tinyN * is_negative;

                surv.Statistics.Acumen.AddModifier("Magical acu mod", 30 * 6, aBase); //half a year

            }
        
        }

    }

    /// <summary>
    /// Makes the selected location the rescue location and sets the rescue time to three hours
    /// after GameState.Time.Now, not after GameManager.CurrentDate as other actions use.
    /// </summary>
    public static void ForceRescueInThreeHoursAtSelectedLocation() {

        GameState.Globals["RescueLocation"] = GameState.Locations.SelectedLocation;

        DateTime next_moment = GameState.Time.Now;

        int hours_till_helicopter = 3;
        next_moment = next_moment.AddHours(hours_till_helicopter);

        GameState.Globals["RescueDateTimeObject"] = next_moment;

    }

    public static void RemoveAllItemsAndFurnitureFromLocation() {

        // Snapshots the items with ToList so that RemoveItem can change the location's collections
        // during the loop.
        var list = GameState.Locations.SelectedLocation.GetAllItems().ToList();

        foreach (Item it in list) {

            GameState.Locations.SelectedLocation.RemoveItem(it);
       
        }

    }

    /// <summary>
    /// Gives every room of the selected location between 2 and 9 corpses, replacing any earlier
    /// count, then logs each room's total.
    /// </summary>
    public static void AddCorpsesToSelectedLocation() {

        foreach(Location.Room room in GameState.Locations.SelectedLocation.Rooms) {

            room.Corpses = GameManager.Random.Next(2, 10);
       
        }

        foreach (Location.Room room in GameState.Locations.SelectedLocation.Rooms) {

            Log.Write(room.Name + " corpses: " + room.Corpses.ToString());

        }

    }

    public static void AddDistractionMaterials() {

        // These two clones are made with Clone(false), unlike the plain Clone() used elsewhere.
        Item gas = ItemManager.ItemDatabase.GetItemWithName("Can of gasoline").Clone(false);
        GameState.Locations.SelectedLocation.AddItem(gas);

        Item rad = ItemManager.ItemDatabase.GetItemWithName("Stereo").Clone(false);
        GameState.Locations.SelectedLocation.AddItem(rad);
    
    }

    public static void OutputRescueLocation() {

        RescueItemHelpers.SendRescueItemInitialisationToDebugger();
    
    }

    /// <summary>
    /// Gathers zombies inside the selected location and all adjacent ones into one collection, then
    /// kills each from a ToList snapshot so that Kill cannot disturb the iteration.
    /// </summary>
    public static void NukeZombiesInAndAroundLocation() {

        var loc = GameState.Locations.SelectedLocation;

        var z = new ZombieCollection();
        z.AddRange(loc.GetZombies());
        z.AddRange(loc.GetAdjacentZombies(Location.ZombieFilters.All));

        ZombieCollection nuked = new ZombieCollection();

        List<Zombie> zs = z.ToList();
        foreach (Zombie zom in zs) {
            
            zom.Kill();
            nuked.Add(zom);
        
        }

        // nuked gains one entry per kill, so the logged count matches the number of Kill calls.
        Log.Write("Nuked " + nuked.Count.ToString() + " zombies at " + loc.Name.ToLower());
    
    }

    /// <summary>
    /// Walks every location, accessible or not, making each the selected location in turn. The
    /// selection ends on the last location in AllLocations.
    /// </summary>
    public static void NukeZombiesInAndAroundAllLocations() {

        foreach (var loc in GameState.Locations.AllLocations) {

            GameState.Locations.SelectedLocation = loc;
            NukeZombiesInAndAroundLocation();
        
        }
    
    }
    
    /// <summary>
    /// Sets each living survivor's hunger to 5 to 9, destroys every item at the selected location,
    /// and leaves exactly 10 snacks there.
    /// </summary>
    public static void RandomiseHungerLevels() {

        foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

            surv.Hunger = GameManager.Random.Next(5, 10);
        
        }

        GameState.Locations.SelectedLocation.GetAllItems().ToList().ForEach(i => i.Destroy());

        for (int i = 0; i < 10; i++) {

            Item snack = ItemManager.ItemDatabase.GetItemWithName("Snack").Clone();
            GameState.Locations.SelectedLocation.AddItem(snack);

        }
    
    }

    public static void OutputHunger() {

        GameState.Survivors.LivingSurvivors.ToList().ForEach(s => Log.Write(s.Name + ": " + s.Hunger));
    
    }

    /// <summary>
    /// Raises every entrance's barricade to its maximum strength without changing its quality.
    /// FortifySelectedLocation also sets the quality to Reinforced.
    /// </summary>
    public static void SecureSelectedLocation() {

        foreach (Location.Entrance ent in GameState.Locations.SelectedLocation.Entrances) {

            ent.BarricadeStrength = ent.MaxBarricadeStrength;
        
        }
    
    }

    public static void FortifySelectedLocation() {

        foreach (Location.Entrance ent in GameState.Locations.SelectedLocation.Entrances) {

            ent.BarricadeStrength = ent.MaxBarricadeStrength;
            ent.BarricadeQuality = Location.Entrance.EntryBarricadeQualities.Reinforced;

        }

    }

    public static void CauseRandomInjuriesOnAllSurvivors() {

        foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

            HelperFunctions.CauseInjury(surv);

        }

    }

    /// <summary>
    /// Passes one living survivor to CauseInjury without an injury name, unlike
    /// CauseMultipleInjuriesOnFirstSurvivor, which names each injury.
    /// </summary>
    public static void CauseRandomInjuryOnOneSurvivor() {

        HelperFunctions.CauseInjury(GameState.Survivors.LivingSurvivors[GameManager.Random.Next(0, GameState.Survivors.LivingSurvivors.Count - 1)]);

    }

    public static void ForceSurvivorToRest() {

        Survivor surv = GameState.Survivors.LivingSurvivors[GameManager.Random.Next(0, GameState.Survivors.LivingSurvivors.Count - 1)];

        surv.Stamina = 0;

    }

    /// <summary>
    /// Needs at least one living survivor. It applies three named injuries to the first one and
    /// places a single bandage at that survivor's location.
    /// </summary>
    public static void CauseMultipleInjuriesOnFirstSurvivor() {

        HelperFunctions.CauseInjury(GameState.Survivors.LivingSurvivors[0], "Concussion");
        HelperFunctions.CauseInjury(GameState.Survivors.LivingSurvivors[0], "Broken right arm");
        HelperFunctions.CauseInjury(GameState.Survivors.LivingSurvivors[0], "Lacerations");

        Item band3 = ItemManager.ItemDatabase.GetItemWithName("Bandage").Clone();
        GameState.Survivors.LivingSurvivors[0].Location.AddItem(band3);

    }

    /// <summary>
    /// The bandage is added at the injured survivor's own location rather than at the selected
    /// location.
    /// </summary>
    public static void CauseLacerationsToRandomAndAddBandages() {

        Survivor surv = GameState.Survivors.LivingSurvivors[GameManager.Random.Next(0, GameState.Survivors.LivingSurvivors.Count - 1)];

        HelperFunctions.CauseInjury(surv, "Lacerations");

        Item band = ItemManager.ItemDatabase.GetItemWithName("Bandage").Clone();
        surv.Location.AddItem(band);

    }

    public static void OutputAllTrackerVariables() {

        foreach (var kvp in Trackers.TaskTrackerDatabase) {

            kvp.Value.OutputStatus();
        
        }

        foreach (var kvp in Trackers.EventTrackerDatabase) {

            kvp.Value.OutputStatus();

        }
    
    }

    /// <summary>
    /// Builds one table of four sections (combat, housekeeping, relationships, items). Each header
    /// row has an empty value and its entries are indented by two spaces.
    /// </summary>
    public static void OutputTrackerSummary() {

        DebugHelper helper = new DebugHelper("STAT SUMMARY", 65);
        
        helper.Add("Combat stats", "");

        foreach (var kvp in Trackers.CombatStats()) {

            helper.Add("  " + kvp.Key, kvp.Value);

        }

        helper.Add("Housekeeping", "");

        foreach (var kvp in Trackers.HousekeepingStats()) {

            helper.Add("  " + kvp.Key, kvp.Value);

        }

        helper.Add("Relationships", "");

        foreach (var kvp in Trackers.RelationshipStats()) {

            helper.Add("  " + kvp.Key, kvp.Value);

        }

        helper.Add("Items", "");

        foreach (var kvp in Trackers.ItemStats()) {

            helper.Add("  " + kvp.Key, kvp.Value);

        }

        helper.OutputToDebugger();

    }

    public static void OutputDilemmaTrackers() {

        foreach(DilemmaTracker tracker in Trackers.DilemmaTrackerDatabase.Values) {

            tracker.OutputVariables();
        
        }
    
    }

    /// <summary>
    /// Only zombies returned for a radius of 10 around the selected location, with false as the
    /// second argument, are spotted, each through Spot().
    /// </summary>
    public static void SpotAllZombiesInRadius() {

        ScoreCollection<Zombie> zoms = GameState.Locations.SelectedLocation.GetZombiesInRadiusAroundLocation(10, false);

        foreach (Zombie zom in zoms) {

            zom.Spot();
        
        }

    }

    /// <summary>
    /// Empties the selected location, then adds two baseball bats as its only items.
    /// </summary>
    public static void RemoveAllWeaponsAndFurnitureAndAddBats() {

        MagicDebug.RemoveAllItemsAndFurnitureFromLocation();

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);
        
        }

        var list = all_item_data.GetItemsOfType(Item.GameItemTypes.Weapon, true);

        for (int i = 0; i < 2; i++) {

            Item wbat = ItemManager.ItemDatabase.GetItemWithName("Baseball bat").Clone();
            GameState.Locations.SelectedLocation.AddItem(wbat);

        }
   
    }

    /// <summary>
    /// Removes nothing. Every tool at the selected location has each of its property values set to
    /// 1.
    /// </summary>
    public static void RemoveItemsAndAddDudTools() {

        foreach (Item i in GameState.Locations.SelectedLocation.GetAllItems()) {

            if (i.PrimaryItemType == Item.GameItemTypes.Tool) {

                var prop_value_list = i.GetProperty<Item.ToolProperties>().GetAllPropertyValues();

                for (int n = 0; n < prop_value_list.Count; n++) { //set prop values to 1

                    prop_value_list[n] = 1;
                
                }

                // The edited list is written back with SetAllPropertyValues, so the change is
                // applied through the property object itself.
                i.GetProperty<Item.ToolProperties>().SetAllPropertyValues(prop_value_list);
                
            }

        }
    
    }

    public static void SetSurvivorsToStarving() {

        foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

            surv.Hunger = 1;
        
        }

    }

    /// <summary>
    /// Needs at least five living survivors, since indices 0 to 4 are read. Both groups are filled
    /// before any death, so the indices refer to the original order.
    /// </summary>
    public static void KillTwoAndAdjustRelationships() {

        SurvivorCollection alive = new SurvivorCollection();
        SurvivorCollection dying = new SurvivorCollection();

        dying.Add(GameState.Survivors.LivingSurvivors[0]);
        dying.Add(GameState.Survivors.LivingSurvivors[1]);

        alive.Add(GameState.Survivors.LivingSurvivors[2]);
        alive.Add(GameState.Survivors.LivingSurvivors[3]);
        alive.Add(GameState.Survivors.LivingSurvivors[4]);

        foreach (Survivor surv in dying) {

            surv.Kill(Survivor.DeathCauses.ZombieAttack);
            // The survivors in alive adjust their relationships for each death, and the returned
            // text becomes a high-priority diary entry at the selected location.
            DiaryManager.AddEntry(new StaticDiaryEntry(alive.AdjustRelationshipsOnDeathWithString(surv), GameState.Locations.SelectedLocation, DiaryManager.DiaryEntry.DiaryEntryPriorities.High));

        }

    }

    /// <summary>
    /// Adds five bolt action rifles and 500 of every ammunition type to the selected location.
    /// </summary>
    public static void PrepareForLynchMob() {

        ItemCollection all_item_data = new ItemCollection();

        foreach(Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var list = all_item_data.GetItemsOfType(Item.GameItemTypes.Weapon, true);

        /*Add guns to seal the deal */
        for (int i = 0; i < 5; i++) {

            Item boltRifle = ItemManager.ItemDatabase.GetItemWithName("Bolt action rifle").Clone();
            GameState.Locations.SelectedLocation.AddItem(boltRifle);

        }

        var ammo = all_item_data.GetItemsOfType(Item.GameItemTypes.Ammunition, true);

        foreach(Item val in ammo) {

            for (int i = 0; i < 500; i++) {

                Item ammoItem = ItemManager.ItemDatabase.GetItemWithName(val.Name).Clone();
                GameState.Locations.SelectedLocation.AddItem(ammoItem);

            }
        
        }
    
    }

    /// <summary>
    /// Stocks the selected location's furniture and sets every living pair to a score of 0 to 3.
    /// </summary>
    public static void PrepareForPoisoned() {

        MagicDebug.InstantPantry();
        SetRelationshipsToMixedLow();
    }

    /// <summary>
    /// Survivors with no current location are skipped. The others are passed to RandomLocationMove
    /// along with their own location.
    /// </summary>
    public static void ScatterSurvivors() {

        foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

            if (surv.Location != null) {

                HelperFunctions.RandomLocationMove(surv, surv.Location);
            
            }
        
        }
    
    }

    /// <summary>
    /// Only survivors at the selected location are affected. Injuries are marked treated but are
    /// not removed from the list.
    /// </summary>
    public static void CureRestFeedAll() {

        foreach (Survivor surv in GameState.Locations.SelectedLocation.Survivors) {

            surv.Hunger = 100;
            surv.Stamina = surv.MaxStamina;

            foreach (Injury inj in surv.Injuries) {

                inj.Treated = true;
            
            }
        
        }
    
    }

    /// <summary>
    /// The count guard makes this a no-op when there are too few living survivors. Each
    /// Kill…Survivor method below uses the same guard for its own index.
    /// </summary>
    public static void KillFirstSurvivor() {

        if (GameState.Survivors.LivingSurvivors.Count >= 1) {

            GameState.Survivors.LivingSurvivors[0].Kill(Survivor.DeathCauses.ZombieAttack);

        }
    
    }

    public static void KillSecondSurvivor() {

        if (GameState.Survivors.LivingSurvivors.Count >= 2) {

            GameState.Survivors.LivingSurvivors[1].Kill(Survivor.DeathCauses.ZombieAttack);

        }

    }

    public static void KillThirdSurvivor() {

        if (GameState.Survivors.LivingSurvivors.Count >= 3) {

            GameState.Survivors.LivingSurvivors[2].Kill(Survivor.DeathCauses.ZombieAttack);

        }

    }

    public static void KillFourthSurvivor() {

        if (GameState.Survivors.LivingSurvivors.Count >= 4) {

            GameState.Survivors.LivingSurvivors[3].Kill(Survivor.DeathCauses.ZombieAttack);

        }

    }

    public static void KillFifthSurvivor() {

        if (GameState.Survivors.LivingSurvivors.Count >= 5) {

            GameState.Survivors.LivingSurvivors[4].Kill(Survivor.DeathCauses.ZombieAttack);

        }

    }

    public static void AddHiddenItems() {

        ItemCollection all_item_data = new ItemCollection();

        foreach (Item dataItem in ItemManager.ItemDatabase) {

            all_item_data.Add(dataItem);

        }

        var modded_tools = new List<string>() { "Motion sensor" };

        var tools = all_item_data.GetItemsOfType(Item.GameItemTypes.Tool, true);

        // Only the first three tools in collection order are considered.
        foreach (Item tool in tools.ToList().Take(3)) {

            var copy = ItemManager.ItemDatabase.GetItemWithName(tool.Name).Clone();

            if (!modded_tools.Contains(tool.Name)) {

                for (int i = 0; i < 5; i++) {

                    // The first room of the selected location receives the items, so the location
                    // must have at least one room.
                    GameState.Locations.SelectedLocation.Rooms[0].Items.Add(copy);
                    copy.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;

                } //end for i

            } //end if cool

        } //end foreach   
    
    }

    /// <summary>
    /// Zeroes all four stat requirements on every task that is neither idle nor rest. The tasks in
    /// TaskDatabase are changed in place, so every later lookup sees the zeroed requirements.
    /// </summary>
    public static void SetAllTasksToBasic() {

        foreach (var pair in TaskManager.TaskDatabase) {

            if(!pair.Value.IsIdleTask && !pair.Value.IsRestTask) {

                pair.Value.StatisticsRequirements.Acumen.BaseValue = 0;
                pair.Value.StatisticsRequirements.Vigour.BaseValue = 0;
                pair.Value.StatisticsRequirements.Wits.BaseValue = 0;
                pair.Value.StatisticsRequirements.Grit.BaseValue = 0;
            
            }
        
        
        }
    
    }

    public static void LocationExtensionTest() {

        // Shuffles all location names and prints them through GetStringSeq with 0.
        GameState.Locations.AllLocations.Shuffled().Select(loc => loc.Name).ToList().GetStringSeq(0).StringToConsole();
    
    }

    public static void GetRandomRoomFromSelected() {

        Location.Room room = GameState.Locations.SelectedLocation.GetRandomRoom();

        if (room != null) {

            Log.Write(room.Name);
        
        }
    
    }
  
    /// <summary>
    /// Logs the names of living survivors whose occupation is Librarian or Engineer.
    /// </summary>
    public static void SurvivorExtensionsTest() {

        var survivors = GameState.Survivors.LivingSurvivors;

        List<string> running_jobs = new List<string>();
        running_jobs.Add("Librarian");
        running_jobs.Add("Engineer");

        Log.Write(survivors.GetSurvivorsOfOccupation(running_jobs).Select(s => s.Name).ToList().GetStringSeq(0));
    
    }

    public static void RankSurvivors() {

        /*1. Rank survivors by vigour, descending */
        var ordered = new SurvivorCollection();

        // Sorts living survivors by full vigour, highest first, and prints the resulting
        // collection.
        ordered.AddRange(GameState.Survivors.LivingSurvivors.OrderByDescending(s => s.Statistics.Vigour.Full));
        
        ordered.ToString().StringToConsole();
    
    }

    public static void RemoveAllTraps() {

        // Clears every room's active traps at the selected location.
        GameState.Locations.SelectedLocation.Rooms.ForEach(room => room.ActiveTraps.Clear());
    
    }

    public static void TestDestroy() {

        // Runs the destroy-and-scatter helper on the selected location and its survivors with
        // "mob" as the last argument, and prints the returned string.
        HelperFunctions.DoLocationDestroyAndScatter(GameState.Locations.SelectedLocation, GameState.Locations.SelectedLocation.Survivors, "mob").StringToConsole();
    
    }

    public static void SetShoppingList() {

        // The shopping list is printed before the hand-over, so it shows what was asked for ahead
        // of any change.
        ZafehouseScript_Dilemma_Believers.GetShoppingListAsString().StringToConsole();

        ZafehouseScript_Dilemma_Believers.HandOverItems(GameState.Locations.SelectedLocation.GetAllItems(), true);
    
    }

    /// <summary>
    /// Sets the believers' arrival day to 0 and sends every living survivor to the first church in
    /// the next turn. At least one church must exist for the [0] index.
    /// </summary>
    public static void FireBelievers() {

        GameState.Globals["Believers_ArrivalDay"] = 0;

        var church = GameState.Locations.AllLocations.GetLocationsByType(LocationManager.LocationTypes.Church)[0];

        GameState.Survivors.LivingSurvivors.ToList().ForEach(s => s.MoveSurvivorToLocationDuringNextTurn(church));
        
        // The armoury is placed at the selected location, not at the church.
        MagicDebug.InstantArmoury();
    
    }

    /// <summary>
    /// Uses a fixed factor of 10 with positive sign and a duration of 30 * 48 = 1440 units, over
    /// four passes. Base grit 5 therefore adds a +50 grit modifier in each pass.
    /// </summary>
    public static void MakeSuperheroes() {

        for (int h = 0; h < 4; h++) {

            foreach (Survivor surv in GameState.Survivors.LivingSurvivors) {

                int is_negative = 1;

                int tinyN = 10;

                int gBase = surv.Statistics.Grit.BaseValue; //duplicated and hardcoded
                gBase *= tinyN * is_negative;

                surv.Statistics.Grit.AddModifier("Magical grit mod", 30 * 48, gBase);

                int vBase = surv.Statistics.Vigour.BaseValue; //duplicated and hardcoded
                vBase *= tinyN * is_negative;

                surv.Statistics.Vigour.AddModifier("Magical vigour mod", 30 * 48, vBase);

                int wBase = surv.Statistics.Wits.BaseValue; //duplicated and hardcoded
                wBase *= tinyN * is_negative;

                surv.Statistics.Wits.AddModifier("Magical wit mod", 30 * 48, wBase);

                int aBase = surv.Statistics.Acumen.BaseValue; //duplicated and hardcoded
                aBase *= tinyN * is_negative;

                surv.Statistics.Acumen.AddModifier("Magical acu mod", 30 * 48, aBase);

            }
        
        }

        // Relationships are maxed and survivors at the selected location are fed, rested and
        // treated after the stat boosts.
        MagicDebug.SetRelationshipsToMax();
        MagicDebug.CureRestFeedAll();

    }


}
