/*
 * Implements a night-time feast task. Conditions checks that the task's location is investigated,
 * holds every living survivor and has a visible large meal while it is not day. OnTurnTick then
 * eats one meal and shares its nourishment, drinks a visible bottle of spirits if there is one,
 * and writes a diary entry. It ends the feast by clearing the assigned survivors. The static
 * tracker is only assigned in Conditions, so OnTurnTick relies on Conditions having run first.
 * Both item lookups see only items whose visibility is Obvious.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;

internal class ZafehouseScript_Task_DinnerParty
{
    static string tracker_key_feasts = "Feasts held";
    /// <summary>
    /// Each key listed here is incremented by 0 on every Conditions check, so the feast counter
    /// exists in the tracker before the first feast.
    /// </summary>
    static string[] initial_tracker_variables = { tracker_key_feasts };

    /// <summary>
    /// Shared by every instance of this task; it holds the tracker of whichever task Conditions
    /// checked most recently.
    /// </summary>
    private static TaskTracker tracker;

    public static void Task_DinnerParty_Initialise(
      ref int tickInterval,
      ref SurvivorPersonality personalityRequirements,
      ref Survivor.SurvivorStatistics statisticsRequirements,
      ref bool isIdleTask,
      ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 5;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.None, SurvivorPersonality.RIASECPriority.None, SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.Medium);
        statisticsRequirements = new Survivor.SurvivorStatistics(0, 0, 0, 0);
        isIdleTask = false;
        extraParameters.Add("Gerund", "Feasting");
        extraParameters.Add("ConditionsText", "Requires one large meal and all survivors at the same location between 6pm and 6am.");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Moderate);
    }

    public static bool Task_DinnerParty_Conditions(ref TaskManager.Task _t)
    {
        tracker = Trackers.GetTaskTracker(_t);
        for (int i=0; i < initial_tracker_variables.Length; i++)
        {
            tracker.IncrementTaskVariable(initial_tracker_variables[i], 0);
        }
        int mealCount = GetLargeMeals(_t).Count;
        if (_t.Location.DiscoveryState == DiscoveryStates.Investigated && _t.Location.Survivors.Count == GameState.Survivors.LivingSurvivors.Count && mealCount >= 1 && !GameState.Time.IsDay)
        {
            return true;
        }
        return false;
    }

    public static string Task_DinnerParty_Status(ref Task _t)
    {
        return "Hold a feast.";
    }

    public static void Task_DinnerParty_OnTurnTick(ref Task _t)
    {
        string diaryText = "";
        ItemCollection MealItems = GetLargeMeals(_t);
        if (MealItems.Count > 0)
        {
            // Only the first visible meal is eaten per tick; any others stay at the location.
            Item Meal = MealItems[0];
            int Nourishment = 0;
            Item.FoodProperties mealproperties = Meal.GetProperty<Item.FoodProperties>();
            Nourishment += mealproperties.NourishmentBonus;
            Meal.Destroy();   //  Assuming that it's no good to them now
            // Nourishment is split evenly: a meal worth 60 shared by 3 survivors adds 20 hunger
            // each, and Math.Min caps the result at 100.
            float competition = (float)Nourishment / (float)_t.AssignedSurvivors.Count;
            foreach (Survivor s in _t.AssignedSurvivors)
            {
                s.Hunger = Math.Min(100f, s.Hunger + competition);
            }

            // Diary entry
            if (_t.AssignedSurvivors.Count == 1)
            {
                diaryText += _t.AssignedSurvivors[0].Name + " enjoyed a lonely meal";
            }
            else if (_t.AssignedSurvivors.Count == 2)
            {
                diaryText += _t.AssignedSurvivors.ToString() + " enjoyed a meal together";
            }
            else
            {
                diaryText += "Everyone enjoyed a rowdy meal together, despite their prejudices";
            }
            _t.AssignedSurvivors.ApplyPositiveExperience(10, _t);

            // Do we have any dodgy vodka?
            Item Vodka = GetBottleOfVodka(_t);
            // The spirits are optional; without a visible bottle, the diary sentence ends after
            // the meal clause.
            if (Vodka != null)
            {
                diaryText += ", and drank a bottle of spirits";
                Intoxicate(_t);
                Vodka.Destroy();
            }
            diaryText += ". ";

            // Only groups larger than two make very high noise at the location, which matches the
            // diary warning.
            if (_t.AssignedSurvivors.Count > 2)
            {
                diaryText += "\n\nThe noise will probably attract a mob of zombies, but at least we have food in our bellies and we're getting along. ";
                _t.Location.MakeNoise(Loudness.VeryHigh);
            }
            // Clearing the assigned survivors ends the task after one meal; the feast counter and
            // diary entry then record it.
            _t.AssignedSurvivors.Clear();
            tracker.IncrementTaskVariable(tracker_key_feasts, 1);
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(
                diaryText, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
        }
        else // have to cancel because ran out of meals
        {
            // With no visible meal left, the survivors are released without a diary entry or a
            // tracker change.
            _t.AssignedSurvivors.Clear();
        }
    }

    /// <summary>
    /// Returns false on every simulation tick; all the work happens in OnTurnTick.
    /// </summary>
    public static bool Task_DinnerParty_OnSimulationTick(ref TaskManager.Task _t)
    {
        return false;
    }

    /// <summary>
    /// Nothing is set up on first run; the tracker keys are registered in Conditions.
    /// </summary>
    public static void Task_DinnerParty_OnFirstRun(ref Task _t)
    {

    }

    static ItemManager.Item GetBottleOfVodka(TaskManager.Task _t)
    {
        foreach (Item item in _t.Location.GetAllItems())
            if (item.Name == "Bottle of spirits" && item.CurrentVisibility == ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
                return item;
        return null;
    }

    /// <summary>
    /// Collects every Obvious item named exactly "Large meal" at the task location into a new
    /// collection. Conditions uses its count, and OnTurnTick eats its first entry.
    /// </summary>
    private static ItemManager.ItemCollection GetLargeMeals(TaskManager.Task _t)
    {
        ItemManager.ItemCollection MealItems = new ItemManager.ItemCollection();
        foreach (Item item in _t.Location.GetAllItems())
            if (item.Name == "Large meal" && item.CurrentVisibility == ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
                MealItems.Add(item);
        return MealItems;
    }

    private static void Intoxicate(TaskManager.Task _t)
    {
        foreach (Survivor s in _t.AssignedSurvivors)
        {
            // Each stat gets a "Drunk" modifier of 180 scaled from its base value by a random
            // fraction; Wits, Acumen and Vigour drop while Grit rises. Math.Ceiling rounds toward
            // zero for the negative values: a base of 10 with a roll of 55 gives -5.5, which
            // becomes -5 for Wits, but 5.5 becomes 6 for Grit.
            s.Statistics.Wits.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Wits.BaseValue * (GameManager.Random.Next(1, 100) / 100f) * -1));
            s.Statistics.Grit.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Grit.BaseValue * (GameManager.Random.Next(1, 100) / 100f)));
            s.Statistics.Acumen.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Acumen.BaseValue * (GameManager.Random.Next(1, 100) / 100f) * -1));
            s.Statistics.Vigour.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Vigour.BaseValue * (GameManager.Random.Next(1, 100) / 100f) * -1));
        }
    }
}
