/*
 * Runs an hourly periodic event that only acts in Survive mode and only once the factory system is
 * initialised. A counter kept in the game's global state spaces out food production, adding a
 * random share of the daily food limit to factory resources every few triggers. Initialise creates
 * that counter before the first trigger. Each trigger also visits safe, occupied food locations in
 * random order, and each has a chance to post a diary note that ingredients are waiting.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.GameManager;
using EntryPriorities = Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities;

public class ZafehouseScript_ResourceEvents
{
    private static List<GameModes> allowedModes = new List<GameModes> {GameModes.Survive};
    
    private static string lastFoodProductionKey = "LastFoodProduction";
    /// <summary>
    /// The counter must exceed this value before food is produced. Starting from 0, seven triggers
    /// raise it to 7, and the eighth finds 7 &gt; 6, produces food and resets it, so production
    /// happens on every eighth trigger.
    /// </summary>
    private static float foodProduceDelay = 6f;
    /// <summary>
    /// These are fractions of the daily food limit that bound the random amount produced.
    /// </summary>
    private static float minFoodProduced = 0.25f;
    private static float maxFoodProduced = 0.5f;
    /// <summary>
    /// This is the per-location chance, out of 1, that a report is considered on a trigger.
    /// </summary>
    private static float miscReportChance = 0.25f;

    public static void PeriodicEvent_ResourceEvents_Initialise(ref DateTime first_trigger_date) 
    {
        first_trigger_date = first_trigger_date.AddMinutes(60);

        if (!GameState.Globals.ContainsKey(lastFoodProductionKey))
        {
	        // The counter is seeded as a boxed int only when absent, so an existing count is kept;
	        // the trigger casts it back to int.
	        GameState.Globals[lastFoodProductionKey] = 0;
        }
    }

    public static void PeriodicEvent_ResourceEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        if (!allowedModes.Contains(GameState.GameMode))
        {
            // Pushing the next trigger ten years ahead keeps the event from acting in any mode
            // outside allowedModes.
            next_trigger_date = next_trigger_date.AddYears(10);
            return;
        }
        
        // The next trigger is set before the factory check, so the hourly schedule continues even
        // while factories are not ready.
        next_trigger_date = next_trigger_date.AddMinutes(60);

        int lastFoodProductionCount = (int)GameState.Globals[lastFoodProductionKey];

        // Until factories are initialised, neither food nor reports are produced and the counter
        // stays unchanged.
        if (!FactoryManager.isInitialised())
        {
	        return;
        }

        /////
        //  Produce a random amount of food resources
        /////

        if (lastFoodProductionCount > foodProduceDelay)
        {
	        GameState.Globals[lastFoodProductionKey] = 0;
	        // The ceiling on the lower bound and the floor on the upper bound keep both ends
	        // inside the fraction range; a daily limit of 20 gives bounds 5 and 10.
	        FactoryManager.incResourceCounts(
		        GameManager.Random.Next(
			        (int) Math.Ceiling(FactoryManager.getDailyLimit(FactoryManager.ResourceTypes.FOOD) * minFoodProduced),
			        (int) Math.Floor(FactoryManager.getDailyLimit(FactoryManager.ResourceTypes.FOOD) * maxFoodProduced)
		        ),
		        true
	        );
        }
        else
        {
	        GameState.Globals[lastFoodProductionKey] = lastFoodProductionCount + 1;
        }
        /////
        //  Send entries to reports from locations with food resources present
        /////
        var busyLocations = GameState.Locations.AllLocations.Where(loc => {
                return loc != null &&
                loc.Survivors.Count > 0 &&
                loc.GetZombieCount() == 0 &&
                !loc.BeingBreached() &&
	            FactoryManager.getFactoryLocationsOfResource(FactoryManager.ResourceTypes.FOOD).Contains(loc);
            }).OrderBy(loc => GameManager.Random.Next());

        foreach (var loc in busyLocations)
        {
	        if (FactoryManager.getResourceCount(loc) > 0)
	        {
		        var reportEmpty = true;

		        if (GameManager.Random.NextDouble() < miscReportChance)
		        {
			        // The note is suppressed if any CollectIngredients task here already has
			        // survivors assigned; scanning on after a match does not change the result.
			        foreach (var t in loc.ActiveTasks)
			        {
				        if (t.Name == "CollectIngredients" && t.AssignedSurvivors.Count > 0)
				        {
					        reportEmpty = false;
				        }
			        }

			        if (reportEmpty)
			        {
				        // A random survivor at the location is named; the filter guarantees there
				        // is at least one.
				        DiaryManager.AddEntry(
					        loc,
					        loc.Survivors.Random().Name + " notes there are ingredients ready to be collected here. "
				        );
			        }
		        }
	        }
        }
    }
}
