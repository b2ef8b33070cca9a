using System;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.ZombieManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;
using static Tortevik.DiaryManager;
using static Tortevik.MapManager;
using static Tortevik.ItemManager;
using static Tortevik.GameManager;
using static Tortevik.DebugManager;
using static Tortevik.GameState;
using static Tortevik.GameManager.Collections;
using static Tortevik.BattleManager;
using static Tortevik.LocationManager;

internal class ZafehouseScript_Task_Snipe
{
    private static TaskTracker tracker;
    private static string tracker_key_sniped_outside = "Zombies sniped outside location";
    private static string tracker_key_sniped_adjacent_locs = "Zombies sniped in adjacent buildings";
    private static string[] initial_tracker_variables = new string[]{tracker_key_sniped_outside, tracker_key_sniped_adjacent_locs};

    public static void Task_Snipe_Initialise(ref int tickInterval, ref SurvivorManager.SurvivorPersonality personalityRequirements, ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        // Tick interval is 20 minutes.
        tickInterval = 20;

        // The personality requirements.
        personalityRequirements = new SurvivorManager.SurvivorPersonality(SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
                                                                          SurvivorManager.SurvivorPersonality.RIASECPriority.None,
                                                                          SurvivorManager.SurvivorPersonality.RIASECPriority.None,
                                                                          SurvivorManager.SurvivorPersonality.RIASECPriority.None,
                                                                          SurvivorManager.SurvivorPersonality.RIASECPriority.High,
                                                                          SurvivorManager.SurvivorPersonality.RIASECPriority.Medium);

        // The statistics requirements.
        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(2, 4, -1, 3);

        // This is not an idle task.
        isIdleTask = false;

        // The conditions of the task.
        extraParameters.Add("ConditionsText", "Requires a weapon with sniping capability and ammunition. ");

        // The Gerund.
        extraParameters.Add("Gerund", "Sniping zombies");

        // The exertion level of the task.
        extraParameters.Add("ExertionLevel", SurvivorManager.Survivor.ExertionLevels.Moderate);
    }

    public static bool Task_Snipe_Conditions(ref Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t);

        for (int i = 0; i < initial_tracker_variables.Length; i++)
        {
            tracker.IncrementTaskVariable(initial_tracker_variables[i], 0);
        }

        // Requirement 1: The task is only shown if the location is investigated (survivors hold it).
        // Requirement 2: Must have a firearm weapon and ammunition for that weapon (also applies to any other survivors at the location).
        return GameState.Locations.SelectedLocation.DiscoveryState == DiscoveryStates.Investigated && CanSnipe(_t);
    }

    public static string Task_Snipe_Status(ref Task _t)
    {
        return "Snipe zombies %snipe_strategy%.";
    }

    // Called when a dynamic variable is being handled. If tag is set to something other than an empty string, the dynamic variable in question must update its display value
    // either to the defaultValue parameter provided (which is already set to the task's initial value), or to a value decided upon by the programmer (for example, if the
    // handler is a character-based randomiser).
    // The tag can be set so that this particular dynamic variable will only be handled on certain tick intervals. Set the value of tag to whatever particular code you need.
    // Use the handler to run the code that is called when this dynamic variable has its value changed by the player (for example, if the player selects an item of food to
    // cook, use the handler to check if there is sufficient food to cook).
    // Use the populator to add values to the dynamic variable's dictionary (see the Cook task for an example of this - different food categories are dynamically added to the
    // options in this dynamic variable depending on your current stock).
    // The defaultValue parameter is set to whatever value is in the task options dictionary, or if the default value is not valid, another valid answer in the options dictionary.
    // Alternatively, defaultValue can be set to whatever string you want the dynamic variable to display in the task details screen.
    // If you would like to write a custom algorithm to determine how the default value for the task is chosen, you can supply a defaultObject for the task - defaultValue is then
    // the string name of the default value you have chosen, and defaultObject is the object to be returned by the task to the task string handler for decision.
    public static void Task_Snipe_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
        // The tag, here, is snipe_strategy.
        tag = "snipe_strategy";
        // The default value is sniping around this location.
        defaultValue = "around this location";
        // We want the task's default object to be whatever location is currently being handled.
        defaultObject = new Task.DefaultDynamicObjects.TaskLocation();
        // Here we use the populator method to add options to the dynamic variable dynamically.
        populator = DynamicVariablePopulator;
        // When the variable's value changes, this method will manage it.
        handler = DynamicVariableHandler;
    }

    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options)
    {
        // Let's find all locations that are 0 size (the same as the current building).
        List<Location> near_locations = LocationManager.GetRandomLocationsFromLocationByDistance(_t.Location, LocationManager.LocationSearchDistance.Neighbour).ToList();

        // Add an option for sniping around the current location.
        options.Add("around this location", _t.Location);

        foreach (Location loc in near_locations)
        {
            options.Add("inside the " + loc.Name + " at " + loc.Address, loc);
        }
    }

    public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue)
    {
        Location chosen_location = (Location)data;

        string dynamic_text = null;

        if (chosen_location == _t.Location)
        {
            dynamic_text = "around this location";
        }
        else
        {
            dynamic_text = "inside the " + chosen_location.Name + " at " + chosen_location.Address;
        }

        // Set the task's displayed variable.
        newValue = dynamic_text;
    }

    public static void Task_Snipe_OnTurnTick(ref Task _t)
    {
    }

    public static bool Task_Snipe_OnSimulationTick(ref Task _t)
    {
        Location snipe_loc = _t.GetDynamicVariableObject<Location>("snipe_strategy");
        float overall_distance_modifier = 100f;

        if (snipe_loc == _t.Location)
        {
            overall_distance_modifier = 25f;
        }

        // Counter to see how many zs have been sniped for the location
        bool other_location = false;
        int zs_sniped = GetSnipedAtLocation(_t, ref other_location);

        // Iterate through all assigned survivors.
        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            var debugger = new DebugHelper("Sniping", 30);

            debugger.Add("Location to snipe", snipe_loc);
            debugger.Add("Sniper", s);

            // Step 1 - make sure the survivor has equippable, sniping-appropriate weapons.
            if (!AssignWeapons(_t, s, "AccuracyFar"))
            {
                RemoveSurvivor(_t, s);

                debugger.Add("Removing survivor", "No weapon");

                debugger.OutputToDebugger();

                break;
            }

            // Pool of zs nearby
            ScoreCollection<Zombie> possible_zs = new ScoreCollection<Zombie>();
            float distance = Math.Max(1, Math.Min(2, CalculateSurvivorEffectivenessForTask(_t, s) * 1.5f));

            if (snipe_loc == _t.Location)
            {
                // First, find zs within hearing distance.
                possible_zs = snipe_loc.GetZombiesInRadiusAroundLocation(distance);
            }
            else
            {
                // Find zs around windows
                foreach (Zombie z in HelperFunctions.GetZombiesAtWindows(snipe_loc))
                {
                    possible_zs.Add(z, 1);
                }
            }

            possible_zs.SortMode = SortModes.Descending;

            debugger.Add("Zombies in pool", possible_zs.Count);

            if (possible_zs.Count > 0)
            {
                // Do a pass of the zs to see if they've been spotted (maybe).
                SniperSpotCheck(_t, possible_zs, s, false);

                // Find a zombie to scope in on
                int candidates = 0;
                Zombie candidate_target = null;
                
                foreach (Zombie z in possible_zs)
                {
                    if (!z.IsDead && z.Spotted)
                    {
                        candidates++;
                        candidate_target = z;
                    }
                }

                debugger.Add("Candidate zs", candidates);

                if (candidate_target == null)
                {
                    debugger.Add("Ending snipe round", "No candidate z found");

                    debugger.OutputToDebugger();

                    // no candidate targets, break the loop
                    break;
                }
                else
                {
                    // Let's find all fortifications at this location.
                    var fortifications = FortificationManager.GetCompleteFortificationsAtLocation(_t.Location);

                    // Make task calculator
                    TaskCalculator calc = new TaskCalculator(_t, overall_distance_modifier, 95, 1);

                    if (snipe_loc == _t.Location)
                    {
                        calc.AddCustomModifier("Zombie distance (" + possible_zs[candidate_target] + "/" + distance + ")", possible_zs[candidate_target] / distance);
                    }
                    else
                    {
                        calc.AddCustomModifier("Shooting through windows", 2f);
                    }

                    if (fortifications.Contains(FortificationManager.FortificationTypes.SNIPERNEST))
                    {
                        calc.AddCustomModifier("Sniper nest", 0.5f);
                    }

                    calc.AddSurvivorEffectivenessBonus(s);
                    calc.AddSurvivorWeaponBonus(s, "AccuracyFar");
                    calc.AddRelationshipPenalty();

                    int bonuses = calc.GetFinalBonuses();

                    // Sniper nests double accuracy percentage
                    if (fortifications.Contains(FortificationManager.FortificationTypes.SNIPERNEST))
                    {
                        bonuses *= 2;
                    }

                    // Clamp between 10 and 100
                    bonuses = bonuses.Clamp(10, 100);

                    // Get the chosen weapon for that survivor
                    Item weapon = s.GetCustomTaskValue<Item>(_t, "!sniping_weapon");

                    Loudness noise_on_use = weapon.NoiseOnUse;

                    // Sniper nests also cap the noise on use to location
                    if (fortifications.Contains(FortificationManager.FortificationTypes.SNIPERNEST) && noise_on_use > Loudness.VeryLow)
                    {
                        noise_on_use = Loudness.VeryLow;
                    }

                    // Make some noise
                    _t.Location.MakeNoise(noise_on_use);

                    // Play weapon sound
                    CombatHelpers.PlaySnipingWeaponSound(ref _t, weapon);

                    Item.WeaponProperties wProps = weapon.GetProperty<Item.WeaponProperties>();

                    // Apply damage to zombie!
                    Zombie.DamageResult dmgRes = candidate_target.ApplyDamage((int)wProps.DamageFar, bonuses, s, weapon);

                    debugger.Add("Weapon", weapon.Name);
                    debugger.Add("Accuracy", bonuses);
                    debugger.Add("Weapon damage", (int)wProps.DamageFar);
                    debugger.Add("Zombie killed", candidate_target.IsDead);

                    BattleManager.ConsumeAmmunition(weapon, 1, _t.Location.GetAllItems(true));

                    if (candidate_target.IsDead)
                    {
                        zs_sniped++;
                    }

                    // Set total z's sniped (for location)
                    SetSnipedAtLocation(_t, zs_sniped);

                    if (!dmgRes.Missed)
                    {
                        if (!_t.Location.CustomValues.ContainsKey("hit_zs"))
                        {
                            _t.Location.CustomValues.Add("hit_zs", new ZombieCollection());
                        }

                        ZombieCollection hits = (ZombieCollection)_t.Location.CustomValues["hit_zs"];

                        debugger.Add("Hit result", s.Name + " hit a zombie: " + dmgRes.AffectedLimbs[0].DamagedLimb.Name);

                        if (!hits.Contains(candidate_target))
                        {
                            hits.Add(candidate_target);
                        }

                        _t.Location.CustomValues["hit_zs"] = hits;

                        HelperFunctions.ApplyPositiveExperienceOnSurvivor(_t.AssignedSurvivors, s, 0.1f, _t);
                    }
                    else
                    {
                        HelperFunctions.ApplyNegativeExperienceOnSurvivor(_t.AssignedSurvivors, s, 0.1f, _t);

                        debugger.Add("Hit result", s.Name + " missed completely");
                    }
                }
            }

            debugger.OutputToDebugger();
        }

        OutputSnipeSummary(_t);

        return false;
    }

    // This is called when the task is added.
    public static void Task_Snipe_OnFirstRun(ref Task _t)
    {
    }

    public static bool AssignWeapons(Task _t, Survivor s, string weapon_property)
    {
        // Get items at this location
        ItemCollection all_weapons = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

        Item cur_weapon = s.GetCustomTaskValue<Item>(_t, "!sniping_weapon");

        // Remove unequippable items
        all_weapons.RemoveUnequippableItems();

        // Check if sniper already has a weapon and ammunition
        if (cur_weapon.PrimaryItemType == Item.GameItemTypes.Weapon && BattleManager.SufficientAmmoForWeapon(cur_weapon, 1, all_weapons))
        {
            return true;
        }

        // If has a weapon originally, add it back to the location
        if (cur_weapon.PrimaryItemType == Item.GameItemTypes.Weapon)
        {
            all_weapons.Add(cur_weapon);
        }

        // Get ranged weapons
        var snipers = new ScoreCollection<Item>();

        foreach (Item i in all_weapons.GetItemsOfType(Item.GameItemTypes.Weapon))
        {
            Item.WeaponProperties wProps = i.GetProperty<Item.WeaponProperties>();

            if (!wProps.IsMelee && BattleManager.SufficientAmmoForWeapon(i, 1, all_weapons))
            {
                // Apply accuracy as score
                snipers.Add(i, (float)wProps.AccuracyFar);
            }
        }

        // We have sniping weapons at this location
        if (snipers.Count > 0)
        {
            Item chosen_sniper = snipers.FirstItem;

            _t.Location.RemoveItem(chosen_sniper);

            s.Items.AddTaskItem(chosen_sniper, _t);

            s.SetCustomTaskValue(_t, "!sniping_weapon", chosen_sniper);

            return true;
        }

        return false;
    }

    private static Zombie ChooseNewTarget(Task _t, Survivor s)
    {
        ZombieCollection zs = _t.Location.GetAdjacentZombies(Location.ZombieFilters.All);
        Zombie new_target = zs[GameManager.Random.Next(0, zs.Count - 1)];

        s.SetCustomTaskValue(_t, "!target", new_target);

        return new_target;
    }

    private static string KillingBlow(Task _t, Zombie z)
    {
        // We're going to be lazy, and use the damage results from when we shot zs
        if (z == null || z.GetLatestDamageResult() == null || z.GetLatestDamageResult().Survivor == null) return null;
        
        string surv_name = z.GetLatestDamageResult().Survivor.Name;
        string surv_name_stored = "";

        // See if its a survivor that killed it
        foreach (Survivor s in GameState.Survivors.AllSurvivors)
        {
            if (s.Name == surv_name)
            {
                surv_name_stored = surv_name + " ";
                break;
            }
        }

        if (surv_name_stored == "") return null;

        // Coup de grace
        foreach (var limb in z.GetLatestDamageResult().AffectedLimbs)
        {
            if (limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large)
            {
                if (limb.Detached)
                {
                    return surv_name_stored + "blew a zombie's " + limb.DamagedLimb.Name.ToLower() + " off, killing it instantly. ";
                }
                else
                {
                    return surv_name_stored + "fatally shot a zombie in the " + limb.DamagedLimb.Name.ToLower() + ". ";
                }
            }
            else
            {
                return surv_name_stored + "finished off a zombie with a shot to its " + limb.DamagedLimb.Name.ToLower() + ". ";
            }
        }

        return surv_name_stored + " shot a zombie, killing it instantly. ";
    }

    private static string WoundingBlow(Task _t, Zombie z)
    {
        // We're going to be lazy, and use the damage results from when we shot zs
        if (z == null || z.GetLatestDamageResult() == null || z.GetLatestDamageResult().Survivor == null) return null;

        string surv_name = z.GetLatestDamageResult().Survivor.Name;
        string surv_name_stored = "";

        // See if its a survivor that wounded it
        foreach (Survivor s in GameState.Survivors.AllSurvivors)
        {
            if (s.Name == surv_name)
            {
                surv_name_stored = surv_name + " ";
                break;
            }
        }

        if (surv_name_stored == "") return null;

        foreach (var limb in z.GetLatestDamageResult().AffectedLimbs)
        {
            if (limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large)
            {
                if (limb.Detached)
                {
                    return surv_name_stored + "blew a zombie's " + limb.DamagedLimb.Name.ToLower() + " off. ";
                }
                else
                {
                    return surv_name_stored + "wounded a zombie with a shot to its " + limb.DamagedLimb.Name.ToLower() + ". ";
                }
            }
            else
            {
                return surv_name_stored + "grazed a zombie's " + limb.DamagedLimb.Name.ToLower() + ". ";
            }
        }

        return surv_name_stored + " wounded a zombie, but didn't kill it. ";
    }

    private static void RefreshHitZs(Task _t)
    {
        ZombieCollection new_hit_zombies = new ZombieCollection();

        if (!_t.Location.CustomValues.ContainsKey("hit_zs"))
        {
            _t.Location.CustomValues.Add("hit_zs", new_hit_zombies);

            return;
        }

        _t.Location.CustomValues["hit_zs"] = new_hit_zombies;
    }

    private static void SniperSpotCheck(Task _t, ScoreCollection<Zombie> unspotted_zs, Survivor s, bool windows = false)
    {
        foreach (Zombie z in unspotted_zs)
        {
            TaskCalculator calc = new TaskCalculator(_t, 90, 95, 1);

            calc.AddSurvivorEffectivenessBonus(s);
            calc.AddSurvivorToolBonus(s, "SpotBonus");
            
            if (windows)
            {
                calc.AddCustomModifier("Through window", 2f);
            }

            calc.AddRelationshipPenalty();

            if (calc.Roll())
            {
                z.Spot();
            }
        }
    }

    private static void RemoveSurvivor(Task _t, Survivor s)
    {
        if (!_t.Location.CustomValues.ContainsKey("!removed_s_s"))
        {
            _t.Location.CustomValues.Add("!removed_s_s", new SurvivorCollection());
        }

        SurvivorCollection removed_s = (SurvivorCollection)_t.Location.CustomValues["!removed_s_s"];

        if (!removed_s.Contains(s))
        {
            removed_s.Add(s);
        }

        _t.Location.CustomValues["!removed_s_s"] = removed_s;

        _t.AssignedSurvivors.Remove(s);
    }

    private static SurvivorCollection GetRemovedSurvivors(Task _t)
    {
        SurvivorCollection removed_survivors = new SurvivorCollection();

        if (_t.Location.CustomValues.ContainsKey("!removed_s_s"))
        {
            removed_survivors = (SurvivorCollection)_t.Location.CustomValues["!removed_s_s"];
        }

        // Do a quick death check pass
        for (int i = removed_survivors.Count - 1; i >= 0; i--)
        {
            if (removed_survivors[i].Dead)
            {
                removed_survivors.RemoveAt(i);
            }
        }

        return removed_survivors;
    }

    private static string ClearRemovedSurvivors(Task _t)
    {
        if (_t.Location.CustomValues.ContainsKey("!removed_s_s"))
        {
            _t.Location.CustomValues["!removed_s_s"] = new SurvivorCollection();
        }

        return null;
    }

    private static bool CanSnipe(Task _t)
    {
        // Let's get the current location's items
        ItemCollection items = GameState.Locations.SelectedLocation.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

        // Let's get all the weapons at the location
        ItemCollection weapons = items.GetItemsOfType(Item.GameItemTypes.Weapon);

        // Iterate through all living survivors to see if they have any additional weapons
        foreach (Survivor s in GameState.Survivors.LivingSurvivors)
        {
            weapons.AddRange(s.Items.GetItemsOfType(Item.GameItemTypes.Weapon));
        }

        // Let's got through our collection of weapons to see if 1) sniping capability and 2) ammunition for the weapon

        foreach (Item w in weapons)
        {
            Item.WeaponProperties wProps = w.GetProperty<Item.WeaponProperties>();

            if (!wProps.IsMelee)
            {
                if (BattleManager.SufficientAmmoForWeapon(w, 1, items))
                {
                    return true;
                }
            }
        }

        // No ranged weapons or ammo for them
        return false;
    }

    private static void SetLastReport(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("SnipeSummaryLastReport"))
        {
            _t.Location.CustomValues.Add("SnipeSummaryLastReport", GameManager.CurrentDate);
        }

        _t.Location.CustomValues["SnipeSummaryLastReport"] = GameManager.CurrentDate;
    }

    private static bool HourSinceLastReport(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("SnipeSummaryLastReport")) return true;

        DateTime last_report = (DateTime)_t.Location.CustomValues["SnipeSummaryLastReport"];

        double minutes_since = (GameManager.CurrentDate - last_report).TotalMinutes;

        if (minutes_since > 60) return true;

        return false;
    }

    private static void OutputSnipeSummary(Task _t)
    {
        if (!HourSinceLastReport(_t)) return;

        EntryBuilder diary_entry = new EntryBuilder(_t.Location);

        if (!_t.Location.CustomValues.ContainsKey("hit_zs"))
        {
            _t.Location.CustomValues.Add("hit_zs", new ZombieCollection());
        }

        // Get all the zombies that had been hit
        ZombieCollection hit_zs = (ZombieCollection)_t.Location.CustomValues["hit_zs"];

        // Get all the ones that are dead - often we can save on time if we estimate shots as pertaining to these targets
        ZombieCollection killed_zs = new ZombieCollection();

        foreach (Zombie z in hit_zs.ToList())
        {
            // Make sure z is valid
            if (z == null)
            {
                hit_zs.Remove(z);
            }
            else if (z.IsDead)
            {
                killed_zs.Add(z);
                hit_zs.Remove(z);
            }
        }

        DebugManager.Log.Write("Number of hit_zs/killed_zs: " + hit_zs.Count + "/" + killed_zs.Count);

        // Add our string to the diary entry
        if (killed_zs.Count > 0)
        {
            // Check for killing blows
            string kb = KillingBlow(_t, killed_zs[0]);

            if (kb != null)
            {
                // Check for lots of kills
                if (killed_zs.Count == 2)
                {
                    kb += "A second zombie was also killed. ";
                }
                else if (killed_zs.Count > 2)
                {
                    kb = kb + "A further " + (killed_zs.Count - 1) + " zombies have been killed. ";
                }

                bool other_location = false;
                int zs_sniped = GetSnipedAtLocation(_t, ref other_location);

                if (other_location && zs_sniped > 0)
                {
                    Location snipe_loc = _t.GetDynamicVariableObject<Location>("snipe_strategy");
                    string zombie_string = " zombies have";

                    if (zs_sniped <= 1)
                    {
                        zombie_string = " zombie has";
                    }

                    kb = kb + "In total, " + zs_sniped.ToString() + zombie_string + " been sniped and killed at the " + snipe_loc.Name.ToLower() + ". ";
                }

                diary_entry.AddString(kb);
            }
        }

        // Check for wounds
        if (hit_zs.Count > 0)
        {
            string wb = WoundingBlow(_t, hit_zs[0]);

            if (wb != null)
            {
                if (hit_zs.Count == 2)
                {
                    wb += "Another zombie was also wounded. ";
                }
                else if (hit_zs.Count > 2)
                {
                    wb = wb + "A further " + (hit_zs.Count - 1) + " zombies were also wounded, but not killed. ";
                }

                diary_entry.AddString(wb);
            }
        }

        if (_t.GetDynamicVariableObject<Location>("snipe_strategy") == _t.Location)
        {
            tracker.IncrementTaskVariable(tracker_key_sniped_outside, killed_zs.Count);
        }
        else
        {
            tracker.IncrementTaskVariable(tracker_key_sniped_adjacent_locs, killed_zs.Count);
        }

        // Check for dying survivors
        SurvivorCollection removed_s = GetRemovedSurvivors(_t);

        if (removed_s.Count > 0)
        {
            diary_entry.AddString(removed_s.ToString() + " " + removed_s.IsAre().ToLower() + " no longer sniping - not enough weapons or ammo available. ");

            ClearRemovedSurvivors(_t);
        }

        // Report on relationship changes
        diary_entry.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));

        // Write diary entry
        diary_entry.WriteToDiary();

        // Reset hit list
        RefreshHitZs(_t);

        // Set last report
        SetLastReport(_t);
    }

    private static int GetSnipedAtLocation(Task _t, ref bool other_location)
    {
        int zs_sniped = 0;

        Location snipe_loc = _t.GetDynamicVariableObject<Location>("snipe_strategy");

        // Check for location sniping
        if (snipe_loc != _t.Location)
        {
            zs_sniped = snipe_loc.TotalZombiesSniped;
            other_location = true;
        }

        return zs_sniped;
    }

    private static void SetSnipedAtLocation(Task _t, int count)
    {
        Location snipe_loc = _t.GetDynamicVariableObject<Location>("snipe_strategy");

        // Check for location sniping
        if (snipe_loc != _t.Location)
        {
            snipe_loc.TotalZombiesSniped = count;
        }
    }
}
