/*
 * Turns the work of survivors at an ammunition factory location into ammunition items. Conditions
 * checks that the selected location is a discovered ammo factory and caches the task tracker. Once
 * a day, the simulation tick rolls each assigned survivor through a TaskCalculator and turns each
 * pass into a share of the factory's daily limit. createAmmo then tops up or creates an ammo item
 * and returns text for the diary. The player's choice of ammo type arrives through the "ammo_type"
 * dynamic variable, and the turn tick only reports relationship changes.
 */
using Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;

class ZafehouseScript_Task_ProduceAmmo
{
    /// <summary>
    /// Tracker variable holding the running count of ammo made; initial_tracker_variables lists the
    /// variables touched at each conditions check.
    /// </summary>
    static string tracker_key_items_found = "Ammo produced";
    static string[] initial_tracker_variables = { tracker_key_items_found };
    /// <summary>
    /// Set in Conditions and read at the end of OnSimulationTick, so that tick depends on
    /// Conditions having been called earlier.
    /// </summary>
    static TaskTracker tracker;
    /// <summary>
    /// Maps each selectable ammo-type string to its ammunition type for createAmmo's lookup;
    /// "ammunition" is not a key, so it is swapped for a random key before the lookup.
    /// </summary>
    private static Dictionary<string, Item.WeaponProperties.AmmunitionTypes> strategyTypeDict = new Dictionary<string, Item.WeaponProperties.AmmunitionTypes>
            {
                {"rifle rounds", Item.WeaponProperties.AmmunitionTypes.Rifle},
                {"pistol rounds", Item.WeaponProperties.AmmunitionTypes.Pistol},
                {"shotgun shells", Item.WeaponProperties.AmmunitionTypes.Shotgun},
                {"crossbow quarrels", Item.WeaponProperties.AmmunitionTypes.Crossbow}
        };

    // This event occurs when the task is loaded into the game.

    public static void Task_ProduceAmmo_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters) {
        // Thirty minutes between ticks gives 60 / 30 = 2 ticks an hour, which OnSimulationTick
        // uses for both the per-tick cap and the experience step.
        tickInterval = 30;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.None, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High);
        statisticsRequirements = new Survivor.SurvivorStatistics(1, 1, 1, -1, null);
        isIdleTask = false;
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
        extraParameters.Add("ConditionsText", "Requires a location capable of producing ammunition. ");
        extraParameters.Add("Gerund", "Producing ammunition");
        extraParameters.Add("AlwaysCheckConditions", true);
        extraParameters.Add("ValidGameModes", new List<GameManager.GameModes>
        {
                GameManager.GameModes.Survive
        });
    }

    // Return true if conditions are met.

    public static bool Task_ProduceAmmo_Conditions(ref Task _t) {
        // Refreshes the shared tracker for this task on every conditions check.
        tracker = Trackers.GetTaskTracker(_t);

        for (int i = 0; i < initial_tracker_variables.Length; i++)
        {
            // Adding zero leaves the count unchanged.
            tracker.IncrementTaskVariable(initial_tracker_variables[i], 0);
        }

        // True only when the factory system is initialised and the currently selected location,
        // not _t.Location, is both an ammo factory and discovered.
        if (FactoryManager.isInitialised() && FactoryManager.getFactoryLocationsOfResource(FactoryManager.ResourceTypes.AMMO).Contains(GameState.Locations.SelectedLocation) && FactoryManager.isDiscovered(GameState.Locations.SelectedLocation))
        {
            return true;
        }

        return false;
    }

    // This is the status of the task.

    public static string Task_ProduceAmmo_Status(ref Task _t) {
        return "Produce %ammo_type%.";
    }

    // This is a dynamic variable.

    public static void Task_ProduceAmmo_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject) {
        tag = "ammo_type";
        defaultValue = "ammunition";
        defaultObject = "ammunition";
        // The populator supplies the menu choices and the handler turns the chosen option's data
        // into the shown value; "ammunition" is the default and means a random type on each
        // production run.
        populator = DynamicVariablePopulator;
        handler = DynamicVariableHandler;
    }

    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options) {
        // The option data is the string later read back through GetDynamicVariableObject and used
        // as a key in strategyTypeDict.
        options.Add("ammunition", "ammunition"); // Random ammo type
        options.Add("rifle rounds", "rifle rounds");
        options.Add("pistol rounds ", "pistol rounds");
        options.Add("shotgun shells", "shotgun shells");
        options.Add("crossbow quarrels", "crossbow quarrels");
    }

    public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue) {
        string newStrategy = (string)data;

        if (newStrategy == "rifle rounds")
        {
            newStrategy = "rifle rounds";
        }
        else if (newStrategy == "pistol rounds")
        {
            newStrategy = "pistol rounds";
        }
        else if (newStrategy == "shotgun shells")
        {
            newStrategy = "shotgun shells";
        }
        else if (newStrategy == "crossbow quarrels")
        {
            newStrategy = "crossbow quarrels";
        }
        else if (newStrategy == "ammunition")
        {
            newStrategy = "ammunition";
        }
        
        // Every branch keeps the same string, so newValue always equals the option data, including
        // for strings not listed.
        newValue = newStrategy;
    }

    // Ticks by the hour if the location is occupied.

    public static void Task_ProduceAmmo_OnTurnTick(ref Task _t) {
        // Each turn only writes the relationship changes since the last turn to the diary.
        EntryBuilder entryBuilder = new EntryBuilder(_t.Location);
        entryBuilder.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        entryBuilder.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
    }

    // Ticks by each day.

    public static bool Task_ProduceAmmo_OnSimulationTick(ref Task _t) {
        RescueItemHelpers.TryDiscoverItemAtLocation(_t.Location, _t.AssignedSurvivors);

        // Find min and max ammunition 
        float successChallenge = 85;
        int totalFound = 0;
        int totalWasted = 0;
        string strategy = _t.GetDynamicVariableObject<string>("ammo_type");

        // Splits the factory's daily limit across the ticks of a day and rounds up. With
        // TickInterval 30 a day has 2 * 24 = 48 ticks, so a limit of 480 gives 10 per tick. The
        // cap applies to each survivor, so several survivors together can exceed it.
        int totalMaxPerTick = (int)Math.Ceiling(FactoryManager.getDailyLimit(FactoryManager.ResourceTypes.AMMO) / ((60.0f / _t.TickInterval) * 24));

        // Loop through each assigned survivor, and make them produce ammo.
        foreach (Survivor survivor in _t.AssignedSurvivors.ToList())
        {
            // Setoff some noises to keep the zombies interested in the area
            _t.Location.MakeNoise(Loudness.High);

            TaskCalculator taskCalculator = new TaskCalculator(_t, successChallenge, 95, 1);
            taskCalculator.AddSurvivorEffectivenessBonus(survivor);
            taskCalculator.AddCorpseToRoomRatioModifier(3);
            taskCalculator.AddRelationshipPenalty(0.5f);
            
            bool challengeIsPassed = taskCalculator.RollAndAdjustRelationships();

            // Floored at 1 so a pass always uses a positive bonus; the failure branch below uses
            // the unclamped value.
            float calculatedTaskBonus = Math.Max((float)taskCalculator.GetFinalBonuses(), 1);

            // A pass adds floor(bonus / 100 * cap). With a cap of 10, a bonus of 150 yields 15,
            // while a bonus under 10 yields 0.
            if (challengeIsPassed)
            {
                // Add items
                totalFound += (int)Math.Floor(calculatedTaskBonus / 100 * totalMaxPerTick);
            }
            else
            {
                // Add wasted items
                totalWasted += (int)Math.Floor(taskCalculator.GetFinalBonuses() / 100f * totalMaxPerTick);
            }


            DebugHelper debugOutput = new DebugHelper("AMMO OUTPUT", 30);
            debugOutput.Add(taskCalculator.GetChallengeResultSummary());
            debugOutput.Add("Max possible", totalMaxPerTick);
            debugOutput.Add("Made this tick", totalFound);
            debugOutput.Add("Failed this tick", totalWasted);
            debugOutput.OutputToDebugger();
        }

        // Adjust experience based on the outcome
        float progress = (1.0f / (60 / _t.TickInterval));
        // Progress is 1 / (60 / 30) = 0.5 at the default interval; equal found and wasted counts
        // give no experience either way.
        if (totalFound > totalWasted)
        {
            _t.AssignedSurvivors.ApplyPositiveExperience(progress, _t);
        }
        else if (totalWasted > totalFound)
        {
            _t.AssignedSurvivors.ApplyNegativeExperience(progress, _t);
        }


        totalFound = Math.Max(0, totalFound);

        // Create a new entry in the diary if something was found, otherwise do nothing.
        string producedAmmoString = createAmmo(totalFound, strategy, _t.Location);

        // createAmmo returns null when nothing was made, so no diary entry is written for an empty
        // tick.
        if (producedAmmoString != null)
        {
            string successMessage = null;
            // Sorted by capability for the message; one or two survivors are named, while three or
            // more fall back to "We".
            SurvivorCollection leaders = _t.AssignedSurvivors.SortBy(SurvivorCollection.SortMethods.Capability, _t, SurvivorCollection.SortOrders.Descending);

            if (leaders.Count <= 2)
            {
                SurvivorCollection topLeaders = new SurvivorCollection();
                // GetRange(0, Count) copies the whole sorted list, which has at most two members
                // here.
                topLeaders.AddRange(leaders.ToList().GetRange(0, (leaders.Count)));
                successMessage += topLeaders.ToString() + " produced " + producedAmmoString + ". ";
            }
            else
            {
                successMessage += "We produced " + producedAmmoString + ". ";
            }

            // successMessage starts null, and appending to a null string yields just the appended
            // text.
            DiaryManager.AddEntry(new StaticDiaryEntry(successMessage, _t.Location));
        }

        // Update tracker
        tracker.IncrementTaskVariable(tracker_key_items_found, totalFound);

        return false;

    }

    // Task is run once only when first created.

    public static void Task_ProduceAmmo_OnFirstRun(ref Task _t) {
        // This event occurs exactly once - the first time that the task is run. Use this
        // event to initialise values and ensure consistency of data.
    }

    /// <summary>
    /// Adds ammoCount units of the chosen type to loc and returns text such as "12 rifle rounds",
    /// or null when ammoCount is zero.
    /// </summary>
    public static string createAmmo(int ammoCount, string strategy, Location loc)
    {
        if (ammoCount == 0) return null;

        // Determine ammo type
        if (strategy == "ammunition")
        {
            // A random key is drawn on every call, so repeated production under "ammunition" can
            // produce different types.
            var ammoTypes = new List<string>();
            ammoTypes.AddRange(strategyTypeDict.Keys);
            strategy = ammoTypes.Random();
        }

        // Any strategy that is neither "ammunition" nor a key of strategyTypeDict makes this
        // lookup throw KeyNotFoundException.
        Item.WeaponProperties.AmmunitionTypes ammoType = strategyTypeDict[strategy];

        // Get the ammunition sample
        Item ammo = getAmmunitionOfType(ammoType, loc.GetAllItems());
        // With no visible matching ammo, a default item for the type is cloned, given the whole
        // count as its quantity and added to the location.
        if (ammo == null)
        {
            Tortevik.DebugManager.Log.Write("VISIBLE AMMO NOT FOUND AT LOCATION, CLONING FROM DATABASE...", false);

            ammo = BattleManager.GetDefaultAmmunitionItemForType(ammoType).Clone(false);
            ammo.Quantity = ammoCount;
            loc.AddItem(ammo);
        }
        else
        {
            // Add the ammo
            Tortevik.DebugManager.Log.Write("VISIBLE AMMO FOUND, ADJUSTING QUANTITY...", false);
            Tortevik.DebugManager.Log.Write("START QUANTITY: " +ammo.Quantity, false);
            ammo.Quantity += ammoCount;
            // The existing stack is topped up in place, then the location's item cache is
            // refreshed.
            loc.RefreshItemCache();
            Tortevik.DebugManager.Log.Write("NEW QUANTITY: " + ammo.Quantity, false);
        }

        // The returned text uses the strategy string after any random substitution, so it names
        // the type actually made.
        string foundMsg = ammoCount.ToString() + " " + strategy;
        return foundMsg;
    }

    private static Item getAmmunitionOfType(Item.WeaponProperties.AmmunitionTypes ammoType, ItemCollection itemColl)
    {
        foreach(Item i in itemColl)
        {           
            // Returns the first visible ammunition item whose weapon type matches, so only that
            // one stack is topped up; returns null if none matches.
            if(i.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious 
                && i.PrimaryItemType == Item.GameItemTypes.Ammunition
                && i.GetProperty<Item.AmmunitionProperties>().WeaponType == ammoType)
            {
                return i;
            }
        }
        return null;
    }
}
