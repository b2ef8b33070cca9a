/*
 * Once per trigger, runs eating for every location that holds living survivors, then may spoil
 * stored meals there. Each location gets one low-priority diary entry built from the eating text
 * followed by the spoil text. Eat takes survivors hungriest first and rolls a hunger-based chance
 * for each. GetOrderedFood ranks the visible food for that survivor, and PrepareEmergencyMeal
 * turns up to three ingredients into a meal. A shared event tracker counts meals, snacks, spoiled
 * food and per-survivor eating, and Initialise must run before the first trigger sets it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;

public class ZafehouseScript_Eat
{
    /// <summary>
    /// Set only in PeriodicEvent_Eat_Initialise, so every other method here depends on that call
    /// having run first.
    /// </summary>
    private static EventTracker et;
    private static string event_tracker_key_biggest_eater = "Biggest eater";
    private static string event_tracker_key_meals = "Total meals eaten";
    private static string event_tracker_key_snacks = "Total snacks eaten";
    /// <summary>
    /// Only the two totals are listed; the biggest-eater key is kept per survivor instead.
    /// </summary>
    private static string[] initial_event_variables = {event_tracker_key_meals, event_tracker_key_snacks};

    /// <summary>
    /// Spoil needs strictly more than this many spoilable items, so zero means one visible meal is
    /// enough.
    /// </summary>
    private static int minimumFoodBeforeSpoil = 0;
    /// <summary>
    /// Spoil needs strictly more corpses than this, so four corpses are the minimum for any roll.
    /// </summary>
    private static int minimumCorpsesBeforeSpoil = 3;
    /// <summary>
    /// Only meals can spoil; snacks and ingredients are never picked by Spoil.
    /// </summary>
    private static List<Item.FoodProperties.FoodTypes> spoilableFoodTypes = new List<Item.FoodProperties.FoodTypes> { Item.FoodProperties.FoodTypes.Meal };

    // ============================ Initialisation ==========================
    public static void PeriodicEvent_Eat_Initialise(ref DateTime first_trigger_date)
    {
        et = Trackers.GetEventTracker("Event_Tracker_Eat");
        for(int i=0; i<initial_event_variables.Length; i++)
        {
            // Adding zero leaves each total as it is while touching both keys before any eating is
            // counted.
            et.IncrementEventVariable(initial_event_variables[i], 0);
        }
        // The first run comes 30 minutes after the given date; later runs are set hourly by
        // OnTrigger.
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }
    // =======================================================================
    public static void PeriodicEvent_Eat_OnTrigger(ref DateTime next_trigger_date)
    {
        List<Location> locations_visited = new List<Location>();
        foreach (Survivor s in GameState.Survivors.LivingSurvivors)
        {
            // The list check keeps each location once, so a shared location gets one diary entry,
            // not one per survivor.
            if (s.Location != null && s.Location.Survivors.Count > 0 && !locations_visited.Contains(s.Location))
            {
                locations_visited.Add(s.Location);                
            }
        }
        foreach (Location loc in locations_visited)
        {
            EntryBuilder diary_text = new EntryBuilder(loc);
            // Eating runs before spoiling, so food eaten this hour can no longer spoil in the same
            // trigger.
            diary_text.AddString(Eat(loc));
            diary_text.AddString(Spoil(loc));
            

            diary_text.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);
        }
        next_trigger_date = next_trigger_date.AddMinutes(60);
    }

    /// <summary>
    /// Builds this location's eating text, starting from null; C# treats null as empty when
    /// concatenating, so null comes back only if no sentence is added.
    /// </summary>
    private static string Eat(Location loc)
    {
        string text = null;

        SurvivorCollection ate = new SurvivorCollection();
        ItemCollection food_eaten = new ItemCollection();
        SurvivorCollection ate_cooked_meal = new SurvivorCollection();
        SurvivorCollection starving_upset = new SurvivorCollection();
        SurvivorCollection starving_annoyed = new SurvivorCollection();

        // Ascending hunger puts the lowest values, the hungriest survivors, first, so they get the
        // food before it runs out.
        SurvivorCollection ordered_survivors = new SurvivorCollection(loc.Survivors.OrderBy(s => s.Hunger));
        // Overwritten by each survivor who eats, so it ends as the last eater in hunger order.
        Survivor biggest_eater = null;

        if (FoodAvailable(loc))
        {
            foreach (Survivor s in ordered_survivors)
            {    // Individual s
                string priority = "snacks";
                int chance = 0;

                // For a hungry survivor at hunger 30, chance is 70; Next(0, 100) yields 0 to 99,
                // so rolls 0 to 70 succeed, a 71% chance.
                if (s.Hunger < 10.0f) {chance = 100; priority="all";}    // starving         - 100% chance of eating anything
                else if (s.Hunger < 50.0f) {chance=100-(int)s.Hunger; priority="small_meals_and_snacks";}   // hungry           - Up to 90% chance of having a meal
                else if (s.Hunger < 80.0f) chance = 100 - (int)s.Hunger;   // mildly hungry    - Up to 50% chance of wanting a snack
                else if (s.Hunger < 90.0f) chance = 1;   // stomach growls   - 2% chance of wanting a snack
                else chance = -1;   // not hungry       - 0% chance of wanting a snack

                if (chance >= GameManager.Random.Next(0, 100))
                {
                    // The priority string decides which food kinds are offered and in what order;
                    // only the first item is eaten.
                    ItemCollection food = GetOrderedFood(priority, loc, s);
                    if (food.Count > 0)
                    {
                        Item eat_this = food[0];
                        Item.FoodProperties.FoodTypes foodtype = food[0].GetProperty<Item.FoodProperties>().FoodType;
                        if (foodtype == Item.FoodProperties.FoodTypes.Meal)
                        {
                            ate.Add(s);
                            s.Eat(eat_this);
                            food_eaten.Add(eat_this);
                            eat_this.Destroy();
                            et.IncrementEventVariable(event_tracker_key_meals, 1);
                        }
                        else if (foodtype == Item.FoodProperties.FoodTypes.Snack)
                        {
                            s.Eat(eat_this);
                            food_eaten.Add(eat_this);
                            ate.Add(s);
                            eat_this.Destroy();
                            et.IncrementEventVariable(event_tracker_key_snacks, 1);
                        }
                        else if (foodtype == Item.FoodProperties.FoodTypes.Ingredient)
                        {
                            // An ingredient comes first only when no usable meals or snacks are
                            // left, and these survivors are reported in a separate sentence.
                            ate_cooked_meal.Add(s);

                            Item emergency_meal = PrepareEmergencyMeal(loc);
                            s.Eat(emergency_meal);
                            emergency_meal.Destroy();
                            et.IncrementEventVariable(event_tracker_key_meals, 1);
                        }
                        // Counted per survivor under the biggest-eater key, whatever kind of food
                        // was eaten.
                        et.IncrementSurvivorEventVariable(event_tracker_key_biggest_eater, s, 1);
                        biggest_eater = s;
                    }
                }                    
            }

            if (ate.Count > 0)
                text += ate + " ate " + food_eaten.ToGroupedString().ToLower() + ". ";

            if (ate_cooked_meal.Count > 0)
                    text += ate_cooked_meal + " " + ate_cooked_meal.WasWere().ToLower() + " so hungry " + ate_cooked_meal.HeSheThey().ToLower()
                        + " hastily prepared and ate a meal using whatever ingredients " + ate_cooked_meal.HeSheThey().ToLower() + " could find. ";
        }

        // Hunger is read again after eating, so only survivors still under 10 are listed as very
        // hungry or starving.
        foreach (Survivor s in ordered_survivors)
        {
            if (s.Hunger < 5.0f)
            {
                starving_annoyed.Add(s);
            }
            else if (s.Hunger < 10.0f)
            {
                starving_upset.Add(s);
            }
        }

        if (starving_upset.Count > 0)
        {
            text += starving_upset + " " + starving_upset.IsAre().ToLower() + " very hungry. ";
        }

        if (starving_annoyed.Count > 0)
	    {
            {
                text += starving_annoyed + " " + starving_annoyed.IsAre().ToLower() + " starving. ";
                // Random.Next(0, 1) returns 0, so this branch depends only on someone having eaten
                // and no visible food being left.
                if (biggest_eater != null && !FoodAvailable(loc) && GameManager.Random.Next(0,1) == 0)
                {
                    // The eater is taken out so they are never reported as annoyed at themselves.
                    if (starving_annoyed.Contains(biggest_eater)) starving_annoyed.Remove(biggest_eater);

                    // A lone annoyed survivor must not have eaten this trigger and gets a full
                    // negative experience tied to this location.
                    if (starving_annoyed.Count == 1 && starving_annoyed[0] != biggest_eater && !(ate.Contains(starving_annoyed[0])) && !(ate_cooked_meal.Contains(starving_annoyed[0])))
                    {
                        text += starving_annoyed[0].HeShe() + " is annoyed at " + biggest_eater.Name + " for eating the last of the food. ";
                        SurvivorCollection s_temp = new SurvivorCollection { starving_annoyed[0], biggest_eater };
                        s_temp.ApplyNegativeExperience(1, loc);
                    }
                    else if (starving_annoyed.Count > 1)
                    {
                        // Each survivor in a larger group is paired with the eater for a
                        // half-weight negative experience with no location.
                        text += starving_annoyed + " " + starving_annoyed.IsAre().ToLower() + " annoyed at " + biggest_eater + " for eating the last of the food. ";
                        foreach (Survivor s in starving_annoyed)
                        {
                            SurvivorCollection s_temp = new SurvivorCollection { s, biggest_eater };
                            s_temp.ApplyNegativeExperience(0.5f, null);
                        }
                    }
                }
            }
        }

        return text;
    }

    /// <summary>
    /// Returns visible food ranked for one survivor; an unknown priority string gives an empty
    /// collection.
    /// </summary>
    private static ItemCollection GetOrderedFood(string priority, Location loc, Survivor s)
    {
        // Only items with Obvious visibility count, so hidden food is never offered.
        ItemCollection food_items = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Food).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
        ItemCollection snacks = new ItemCollection();
        ItemCollection normal_meals = new ItemCollection();
        ItemCollection emergency_meals = new ItemCollection();
        ItemCollection ingredients = new ItemCollection();

        foreach (Item food in food_items)
        {
            Item.FoodProperties.FoodTypes food_type = food.GetProperty<Item.FoodProperties>().FoodType;

            if (food_type == Item.FoodProperties.FoodTypes.Snack) snacks.Add(food);
            else if (food_type == Item.FoodProperties.FoodTypes.Meal && !food.IsSpecial) normal_meals.Add(food);
            else if (food_type == Item.FoodProperties.FoodTypes.Meal && food.IsSpecial && s.TimeSpentStarvingInHours > 8) emergency_meals.Add(food);
            else if (food_type == Item.FoodProperties.FoodTypes.Ingredient) ingredients.Add(food);
        }

        ItemCollection ordered_food = new ItemCollection();
        // With "snacks", snacks come before plain meals, and neither special meals nor ingredients
        // are included.
        if (priority == "snacks")
        {
            foreach (Item i in snacks) ordered_food.Add(i);
            foreach (Item i in normal_meals) ordered_food.Add(i);
        }
        else if (priority == "small_meals_and_snacks")
        {
            foreach (Item i in normal_meals) ordered_food.Add(i);
            foreach (Item i in snacks) ordered_food.Add(i);
        }
        else if (priority == "all")
        {
            // Only the starving ("all") case reaches special meals and ingredients, and special
            // meals come first.
            foreach (Item i in emergency_meals) ordered_food.Add(i);
            foreach (Item i in normal_meals) ordered_food.Add(i);
            foreach (Item i in snacks) ordered_food.Add(i);
            foreach (Item i in ingredients) ordered_food.Add(i);
        }
        return ordered_food;
    }

    /// <summary>
    /// Counts any visible food, including special meals that GetOrderedFood may hold back, so it
    /// can be true while a survivor is offered nothing.
    /// </summary>
    private static bool FoodAvailable(Location loc)
    {
        ItemCollection food_items = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Food).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
        if (food_items.Count > 0)
            return true;
        else return false;
    }

    private static Item PrepareEmergencyMeal(Location loc)
    {
        ItemCollection food_items = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Food).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
        int num_taken = 0;
        int total_nourishment_taken = 0;

        // Iterates over a list copy because matching ingredients are destroyed during the loop.
        foreach (Item food in food_items.ToList())
        {
            // At most three ingredients are used, for example nourishment bonuses 2, 3 and 4 give
            // a meal worth 9.
            if (num_taken >= 3) break;      // Limit number of ingredients

            Item.FoodProperties prop = food.GetProperty<Item.FoodProperties>();
            if (prop.FoodType == Item.FoodProperties.FoodTypes.Ingredient)
            {
                num_taken += 1;
                total_nourishment_taken += prop.NourishmentBonus;
                food.Destroy();
            }
        }

        // A fresh copy of the "Small meal" item whose nourishment is replaced by the ingredients'
        // total, so zero ingredients give a zero-value meal.
        Item emergency_meal = ItemDatabase.GetItemWithName("Small meal").Clone(true);
        Item.FoodProperties emergency_meal_prop = emergency_meal.GetProperty<Item.FoodProperties>();
        emergency_meal_prop.NourishmentBonus = total_nourishment_taken;

        return emergency_meal;
    }

    private static string Spoil(Location loc)
    {
        int num_corpses = HelperFunctions.TotalCorpsesAtLocation(loc);
        if (num_corpses <= minimumCorpsesBeforeSpoil)
            return null;

        // Doesn't spoil until we have a certain amount of food in the location
        IEnumerable<Item> foods = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Food).Where(food => food.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious
                                                                                                       && spoilableFoodTypes.Contains(food.GetProperty<Item.FoodProperties>().FoodType));
        if (foods.Count() <= minimumFoodBeforeSpoil)
            return null;

        // Food is spoilt by corpses
        foreach (Item food in foods)
        {
            // Each meal gets one roll per corpse, so more corpses mean more chances to spoil.
            for (int i=0; i<num_corpses; i++)
            {
                // Next(1, 100) yields 1 to 99, so each roll succeeds with a one in 99 chance.
                if (GameManager.Random.Next(1, 100) == 1) // 1% for each number of corpses 
                {
                    food.Destroy();
                    et.IncrementEventVariable("Food spoiled", 1);
                    string text = "A " + food.Name.ToLower() + " has been spoiled. It's probably due to the number of corpses lying around. ";
                    // Returning on the first spoil means at most one meal spoils per trigger, and
                    // it ends the lazy enumeration right after Destroy.
                    return text;
                }
            }
        }
        return null;
    }
}
