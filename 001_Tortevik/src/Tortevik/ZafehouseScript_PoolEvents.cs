/*
 * Runs an hourly event in Survive mode that either lets a survivor be discovered at an occupied,
 * zombie-free, unbreached location or has a rejected survivor from the pool meddle with the
 * player. Meddling happens only when enough hours have passed since the last meddle, scaled by how
 * many rejected survivors exist. Steal and trap events register a meddled location and its report
 * in PoolHelper, and TriggerStealResult and TriggerTrapResult later write the diary entry and
 * clear that record. Unlock acts at once at a location chosen by GetAttractorLocation: a sniper
 * may fire, or a fully barricaded entrance is sabotaged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

// Zafehouse
using Item = Tortevik.ItemManager.Item;
using Location = Tortevik.LocationManager.Location;
using Survivor = Tortevik.SurvivorManager.Survivor;
using Task = Tortevik.TaskManager.Task;
using Log = Tortevik.DebugManager.Log;

namespace Tortevik
{
    public class ZafehouseScript_PoolEvents
    {

        /// <summary>
        /// Fixed hourly spacing; the next trigger is scheduled before any outcome is known.
        /// </summary>
        private static int minutesBetweenEvents = 60; 
        /// <summary>
        /// Divided by the rejected-survivor count to get the minimum gap between meddles: with 4
        /// rejects the gap is 48 / 4 = 12 hours.
        /// </summary>
        private static int minHoursPerMeddlePerSurvivor = 48;
        /// <summary>
        /// The survivor pool is shifted only once more than this many hours have passed since the
        /// last shift.
        /// </summary>
        private static int hoursBetweenSurvivorShift = 24;
        /// <summary>
        /// Only these categories can be stolen; the one with the most items at the location is
        /// halved.
        /// </summary>
        private static List<Item.GameItemTypes> itemTypesToSteal = new List<Item.GameItemTypes>() { Item.GameItemTypes.Medicine, Item.GameItemTypes.Food, Item.GameItemTypes.Weapon };
        /// <summary>
        /// In any other mode the trigger is pushed ten years ahead instead of running.
        /// </summary>
        private static List<GameManager.GameModes> allowedModes = new List<GameManager.GameModes>() { GameManager.GameModes.Survive };

        public static void PeriodicEvent_PoolEvents_Initialise(ref DateTime first_trigger_date)
        {
            // Delays the first run by a fixed 60 minutes, independent of minutesBetweenEvents.
            first_trigger_date = first_trigger_date.AddMinutes(60); // Don't start this immediately
        }

        public static void PeriodicEvent_PoolEvents_OnTrigger(ref DateTime next_trigger_date)
        {
            if (!allowedModes.Contains(GameState.GameMode))
            {
                next_trigger_date = next_trigger_date.AddYears(10);
                return;
            }
            next_trigger_date = next_trigger_date.AddMinutes(minutesBetweenEvents);
            // Shuffling varies which location is tried first; only locations with survivors, no
            // zombies and no breach qualify.
            var possibleLocations = GameState.Locations.AllLocations.ToList().Shuffled()
                                                              .Where(loc => loc.Survivors.Count > 0 && loc.GetZombieCount() == 0 && !loc.BeingBreached());

            foreach (Location loc in possibleLocations)
            {
                // The first successful discovery ends this trigger, so shifting and meddling
                // happen only when no survivor was found.
                if (PoolHelper.tryToDiscoverSurvivorAtLocation(loc, loc.Survivors))
                {
                    return;
                }
            }

            // Collects key/value diagnostics through this run and prints them in one block at the
            // end.
            DebugHelper lTrackEvents = new DebugHelper("POOL EVENTS", 30);

            // Begin Pool Events: Appearance/Meddling

            // 1x shifts only if we couldn't get to a new survivor.
            if (PoolHelper.getHoursSinceLastSurvivorShift() > hoursBetweenSurvivorShift)
                PoolHelper.ShiftSurvivors(GameState.Survivors.SurvivorPool, false);

            // Raise risk of meddling if survivors are in the pool and none have appeared lately
            int lRejectCount = PoolHelper.GetRejectedSurvivors().Count;
            lTrackEvents.Add("Rejects", lRejectCount);
            lTrackEvents.Add("Min delay", lRejectCount == 0 ? "NA" : ((float)minHoursPerMeddlePerSurvivor / (float)lRejectCount).ToString());
            lTrackEvents.Add("Last meddle", PoolHelper.hoursSinceLastMeddle());
            // The zero check comes first so the division never runs with no rejects. Example: 3
            // rejects gives 16 hours, so meddling needs more than 16 hours since the last one.
            if (lRejectCount != 0 && (float)minHoursPerMeddlePerSurvivor / (float)lRejectCount < PoolHelper.hoursSinceLastMeddle())
            {
                // Choose something to do at random, or nothing
                bool lTriggered = false;
                // Each event type is tried at most once, in random order, until one succeeds; any
                // value not matched below is dropped with no action.
                List<PoolHelper.MeddleEvents> lRandomEvents = Enum.GetValues(typeof(PoolHelper.MeddleEvents)).Cast<PoolHelper.MeddleEvents>().ToList().Shuffled();
                while (!lTriggered && lRandomEvents.Count() > 0)
                {
                    PoolHelper.MeddleEvents vEvent = lRandomEvents.First();
                    lRandomEvents.Remove(vEvent);
                    if (vEvent == PoolHelper.MeddleEvents.STEAL)
                    {
                        lTriggered = PrepareStealEvent();
                        lTrackEvents.Add("Trying steal", lTriggered);
                    }
                    else if (vEvent == PoolHelper.MeddleEvents.TRAP)
                    {
                        lTriggered = PrepareTrapEvent();
                        lTrackEvents.Add("Trying trap", lTriggered);
                    }
                    else if (vEvent == PoolHelper.MeddleEvents.UNLOCK)
                    {
                        lTriggered = TriggerUnlockResult();
                        lTrackEvents.Add("Trying unlock", lTriggered);
                    }
                }

                if (lTriggered)
                {
                    // The meddle time resets only on success, so a failed hour leaves the next
                    // trigger eligible again.
                    PoolHelper.SetLastMeddle();
                }
            }
            else
            {
                lTrackEvents.Add("Can't meddle");
            }
            lTrackEvents.OutputToDebugger();
        }

        /// <summary>
        /// Either argument may be passed to force the choice; otherwise a location and a rejected
        /// survivor are picked, and a missing one makes the event fail.
        /// </summary>
        public static bool PrepareStealEvent(Location loc = null, string rejectedSurvivorName = null)
        {
            if (loc == null)
                loc = PoolHelper.ChooseLocationToMeddle();
            if (rejectedSurvivorName == null)
                rejectedSurvivorName = PoolHelper.GetRejectedSurvivors().Random();
            if (loc == null || rejectedSurvivorName == null)
                return false;

            var lAllItems = loc.GetAllItems();

            try
            {
                // Plan: Rather than removing items randomly over a long period, we remove half of the items of a category in one go
                var lItemsToSteal = (from item in lAllItems where itemTypesToSteal.Contains(item.PrimaryItemType) group item by item.PrimaryItemType into vItemCategory
                                    orderby vItemCategory.Count() descending select vItemCategory).First();
                // Integer division halves the group: 5 food items destroy 2, and a single item
                // destroys none, yet the event is still recorded.
                foreach (Item lItemToSteal in lAllItems.GetItemsOfType(lItemsToSteal.Key).ToList().Shuffled().Take(lItemsToSteal.Count() / 2))
                    lItemToSteal.Destroy();

                string lItemsString = (lItemsToSteal.Key == Item.GameItemTypes.Medicine ? "medical supplies were" :
                    lItemsToSteal.Key == Item.GameItemTypes.Food ? "food was" :
                    lItemsToSteal.Key == Item.GameItemTypes.Weapon ? "weapons were" :
                    "supplies were");

                string[] lMessages = new string[]
                        {
                            "It looks like the place has been looted. There's a message scrawled on the wall. It looks like " + rejectedSurvivorName + "'s handwriting. Amid the obscenities is the suggestion that some " + 
                                lItemsString + " taken. "
                        };

                // The chosen message is stored as the location's report and shown later by
                // TriggerStealResult.
                PoolHelper.AddMeddledLocation(PoolHelper.MeddleEvents.STEAL, loc, lMessages[GameManager.Random.Next(lMessages.Length - 1)]);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only records the trap; the rejected survivor's name is stored as the report, which
        /// TriggerTrapResult later uses as the culprit's name.
        /// </summary>
        private static bool PrepareTrapEvent(Location loc = null, string rejectedSurvivorName = null)
        {
            Log.Write("TRYING TRAP EVENT");
            if (loc == null)
                loc = PoolHelper.ChooseLocationToMeddle();
            if (rejectedSurvivorName == null)
                rejectedSurvivorName = PoolHelper.GetRejectedSurvivors().Random();
            if (loc == null || rejectedSurvivorName == null)
            {
                if (loc == null)
                    Log.Write("COULD NOT FIND LOC");
                if (rejectedSurvivorName == null)
                    Log.Write("COULD NOT FIND SURVIVOR");
                return false;
            }
            Log.Write("SUCCESS");
            PoolHelper.AddMeddledLocation(PoolHelper.MeddleEvents.TRAP, loc, rejectedSurvivorName);
            return true;
        }

        public static void TriggerTrapResult(Location loc, List<Survivor> arrivingSurvivors)
        {
            // A null report means no trap is pending here, so nothing fires.
            string lString = PoolHelper.GetTrappedReport(loc);
            if (lString == null)
                return;
            AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.High);
            loc.MakeNoise(MapManager.Loudness.High, false);
            StringBuilder lBuilder = new StringBuilder();
            lBuilder.Append("A trap fired unexpectedly. ");
            List<string> lVictims = new List<string>();
            // Next(0, 6) yields 0 to 5, giving each arriving survivor a one-in-six chance of
            // injury.
            foreach (Survivor vVictim in arrivingSurvivors.ToList())
                if (GameManager.Random.Next(0, 6) == 0)
                    lVictims.Add(vVictim.Name + " suffered " + global::HelperFunctions.CauseInjury(vVictim, null, "Event | Killed by rejected survivor's trap").ToLower());
            if (lVictims.Count > 0)
                lBuilder.Append(global::HelperFunctions.GetStringSeq(lVictims) + ". ");
            else
                lBuilder.Append("Fortunately, no-one was injured. ");
            lBuilder.Append("This looks like " + lString + "'s handiwork. ");

            DiaryManager.AddEntry(loc, lBuilder.ToString());
            // Clearing the record makes each trap fire only once.
            PoolHelper.RemoveMeddledLocation(loc);
        }

        public static void TriggerStealResult(Location loc)
        {
            // The report is the message stored by PrepareStealEvent; after it is written to the
            // diary the record is cleared so it appears once.
            string lString = PoolHelper.GetStolenReport(loc);
            if (lString != null)
            {
                DiaryManager.AddEntry(loc, lString);
                PoolHelper.RemoveMeddledLocation(loc);
            }
        }

        /// <summary>
        /// Unlike steal and trap, this acts immediately and returns false when no rejected
        /// survivor, attractor location or suitable entrance exists, letting the meddle loop try
        /// another event.
        /// </summary>
        public static bool TriggerUnlockResult(Location loc = null, string rejectedSurvivor = null)
        {
            if (rejectedSurvivor == null)
                rejectedSurvivor = PoolHelper.GetRejectedSurvivors().Random();
            if (loc == null)
                loc = GetAttractorLocation();
            if (loc == null || rejectedSurvivor == null)
                return false;

            // A spotter is optional; when none is on a Spot task the sighting sentence is left
            // out.
            Survivor lSpotter = loc.GetSurvivorsOnActiveTask("Spot").Random(); // Choose different survivors if multiple people spotting
            StringBuilder lBuilder = new StringBuilder();

            if (lSpotter != null)
                lBuilder.Append(lSpotter.Name + " saw " + rejectedSurvivor + " sneaking around outside. ");

            // Decide between sniping or finding that the survivor avoided detection and managed to sabotage barricades on other windows
            // Snipe happens if there's a survivor sniping at the location.
            Task snipeTask = null;
            // If several Snipe tasks are active, the last one listed is used.
            foreach (Task vTask in loc.ActiveTasks)
                if (vTask.Name == "Snipe")
                    snipeTask = vTask;

            if (snipeTask != null)
            {
                // The assigned survivor with the highest effectiveness at factor 1 takes the shot.
                Survivor lBestSniper = snipeTask.AssignedSurvivors.OrderByDescending(s => TaskManager.CalculateSurvivorEffectivenessForTask(snipeTask, s, 1f)).FirstOrDefault();

                if (lBestSniper != null)
                {
                    // Play sound
                    if (lBestSniper.GetCustomTaskValue<Item>(snipeTask, "!sniping_weapon") != null)
                    {
                        Item lSnipingWeapon = lBestSniper.GetCustomTaskValue<Item>(snipeTask, "!sniping_weapon");
                        loc.MakeNoise(lSnipingWeapon.NoiseOnUse, true);
                        global::HelperFunctions.PlayWeaponSound(loc, lSnipingWeapon);
                    }

                    // Calculate whether the rejected survivor will be wounded - success or fail
                    if (TaskManager.CalculateSurvivorEffectivenessForTask(snipeTask, lBestSniper, 1f) * 1.5f > 2f)
                        lBuilder.AppendLine(lBestSniper.Name + " fired quickly and accurately. " + rejectedSurvivor + " limped away. ");
                    else
                        lBuilder.AppendLine(lBestSniper.Name + " shot, but missed wildly and " + rejectedSurvivor + " ran away. ");   
                }
            }
            else
            {
                // OK then, find the most fortified entrance and degrade it some.
                var lEntry = (from e in loc.Entrances
                                where e.BarricadeStrength == e.MaxBarricadeStrength orderby e.BarricadeStrength descending select e).FirstOrDefault();
                // Only entrances at full barricade strength qualify; with none, the event fails
                // and no diary entry is written.
                if (lEntry == null)
                    return false;
                // Cuts the barricade to a quarter, rounded up: 10 becomes ceil(2.5) = 3.
                lEntry.BarricadeStrength = (int)Math.Ceiling(lEntry.BarricadeStrength * 0.25f);
                lBuilder.AppendLine("Somehow, " + rejectedSurvivor + " managed to sabotage the " + (lEntry.IsWindow ? "window" : "door") + " leading to the " + lEntry.LeadsToRoom.Name.ToLower());
            }

            DiaryManager.AddEntry(loc, lBuilder.ToString());
            return true;
        }

        /// <summary>
        /// Picks a location where a living survivor is on the map, fewer than 20 zombies are
        /// adjacent, the fortification is Unsecured and a Spot task uses the flashlight or beacon
        /// option. A location is added once per matching survivor and task, so busier locations are
        /// more likely to be picked.
        /// </summary>
        public static Location GetAttractorLocation()
        {
            List<Location> lPossibleLocations = new List<Location>();

            foreach (Survivor vLivingSurvivor in GameState.Survivors.LivingSurvivors)
                if (vLivingSurvivor.Location != null && // On map
                    vLivingSurvivor.Location.Survivors.Count >= 1 && vLivingSurvivor.Location.GetAdjacentZombies().Count < 20 && // Can still sneak
                        vLivingSurvivor.Location.GetFortificationLevel() == Location.FortificationLevels.Unsecured && // Fortifications become very suspicious
                            vLivingSurvivor.Location.GetFortificationLevel() != Location.FortificationLevels.Fortified) // Safest strategy, but location can never be discovered
                    foreach (Task vSpottingTask in vLivingSurvivor.Location.ActiveTasks) // Must have flashlight
                        if (vSpottingTask.Name == "Spot")
                            if (vSpottingTask.GetDynamicVariableObject<string>("attract_option") == "attract_flashlight" || vSpottingTask.GetDynamicVariableObject<string>("attract_option") == "attract_beacon")
                                lPossibleLocations.Add(vLivingSurvivor.Location);

            if (lPossibleLocations.Count > 0)
            {
                // Shuffling then taking the first item picks a qualifying entry at random; the
                // result is null when nothing qualifies.
                GameManager.Functions.ShuffleList(ref lPossibleLocations);
                return lPossibleLocations[0];
            }
            return null;
        }
    }
}
