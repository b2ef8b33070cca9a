/*
 * Runs the cooking task, which turns cooking ingredients lying at a location into a small or large
 * meal. All working state lives in the location's CustomValues under string keys: availability
 * flags, the reserved ingredient list, a progress counter, a ran-out flag and meals awaiting a
 * diary report. The game's conditions check refreshes the availability flags and binds the shared
 * tracker. Each simulation tick then reserves ingredients, rolls one success per survivor and
 * finalises once progress passes the ingredient count. Each turn tick reports finished meals and
 * ingredient shortages to the diary and refreshes the flags again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using AudioManager = Tortevik.AudioManager;
using DiaryEntries = Tortevik.DiaryManager.DiaryEntry;
using Item = Tortevik.ItemManager.Item;
using ItemCollection = Tortevik.ItemManager.ItemCollection;
using ItemCollections = Tortevik.ItemManager.ItemCollection;
using Items = Tortevik.ItemManager;
using Locations = Tortevik.LocationManager;
using Loudness = Tortevik.MapManager.Loudness;
using Math = System.Math;
using PersonalityList = Tortevik.SurvivorManager.SurvivorPersonality;
using PRIORITY = Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority;
using Tortevik;
using Statistics = Tortevik.SurvivorManager.Survivor.SurvivorStatistics;
using SurvivorManager = Tortevik.SurvivorManager;
using Task = Tortevik.TaskManager.Task;

internal class ZafehouseScript_Task_Cook
{
	/// <summary>
	/// Static, so every Cook task shares one tracker. It is set from the current task in
	/// Task_Cook_Conditions, which must run before the tick handlers that increment it.
	/// </summary>
	private static TaskTracker tracker = null;
    private static string tracker_key_meals = "Meals cooked";
    private static string tracker_key_ing = "Ingredients used";

	/// <summary>
	/// Registers the task with a tick interval of 5, the personality and statistic requirements,
	/// moderate exertion, "Chef" knowledge and the display texts the task list reads from
	/// extraParameters.
	/// </summary>
	public static void Task_Cook_Initialise(ref int tickInterval, ref PersonalityList personalityRequirements, ref Statistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 5;
		personalityRequirements = new PersonalityList(PRIORITY.High, PRIORITY.None, PRIORITY.Low, PRIORITY.None, PRIORITY.High, PRIORITY.None);
		statisticsRequirements = new Statistics(-1, 1, 1, 1, null);
		isIdleTask = false;
		extraParameters.Add("Gerund", "Preparing a meal");
		extraParameters.Add("ConditionsText", "Requires three cooking ingredients for a small meal, or 25 for a large meal.");

		extraParameters.Add("ExertionLevel", SurvivorManager.Survivor.ExertionLevels.Moderate);
		extraParameters.Add("Knowledge", new Dictionary<string, float> {
			{ "Chef", 3 }
		});
	}


	/// <summary>
	/// Returns true only when the location is Investigated and at least three ingredients are
	/// available. As a side effect it also writes the enough_for_small and enough_for_large flags
	/// that the option populator reads.
	/// </summary>
	public static bool Task_Cook_Conditions(ref Task _t)
    {
		tracker = Trackers.GetTaskTracker(_t);
		// An increment of zero leaves both tracker totals unchanged while making sure the keys
		// exist.
		tracker.IncrementTaskVariable(tracker_key_meals, value: 0);
		tracker.IncrementTaskVariable(tracker_key_ing, value: 0);

		GetPossibleMeals(ref _t);
		var enough_small = (bool)_t.Location.CustomValues["enough_for_small"];

		if (_t.Location.DiscoveryState == Locations.DiscoveryStates.Investigated)
        {		
			if (enough_small)
            {
                return true;
            }
		}

		return false;
	}


	/// <summary>
	/// The %meal_type% tag is replaced with the display text produced by DynamicVariableHandler,
	/// for example "small meal".
	/// </summary>
	public static string Task_Cook_Status(ref Task _t)
    {
		return "Prepare %meal_type%.";
	}


	/// <summary>
	/// Registers the meal_type variable. Its stored object is "small" or "large", and the defaults
	/// show "a meal" until a choice is made.
	/// </summary>
	public static void Task_Cook_DynamicVariable_Custom(ref string tag, ref Task.DynamicOption handler, ref Task.DynamicOptionPopulator populator, ref string defaultValue, ref object defaultObject)
    {
		tag = "meal_type";
		defaultValue = "a meal";
        defaultObject = "small";
		populator = new Task.DynamicOptionPopulator(DynamicVariablePopulator);
		handler = new Task.DynamicOption(DynamicVariableHandler);
	}


	/// <summary>
	/// Casts the flags directly, so GetPossibleMeals must already have stored them. That happens in
	/// Task_Cook_Conditions and at the end of each turn tick. Only sizes the location can currently
	/// afford are offered.
	/// </summary>
	public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<string, object> options)
    {
		var enough_small = (bool)_t.Location.CustomValues["enough_for_small"];
		var enough_large = (bool)_t.Location.CustomValues["enough_for_large"];

		if (enough_small)
        {
			options.Add("small meal", "small");
		}
		if (enough_large)
        {
			options.Add("large meal", "large");
		}
	}


	/// <summary>
	/// Maps the stored object to its display text. Any other value is passed through unchanged.
	/// </summary>
	public static void DynamicVariableHandler(ref Task _t, ref object data, ref string newValue)
    {
        var selected = (string)data;

		if (selected == "small")
        {
			selected = "small meal";
		}
        else if (selected == "large")
        {
			selected = "large meal";
		}
		
		newValue = selected;
	}


	/// <summary>
	/// Reports once per turn. A sentence is written for meals finished since the last report, and
	/// another if cooking stopped for lack of ingredients.
	/// </summary>
	public static void Task_Cook_OnTurnTick(ref Task _t)
    {
        var entry = new EntryBuilder(entry_location: _t.Location);
		string pre = null;

        var prepared = GetPreparedMeals(_t);
        if (prepared != null)
        {
			var survivors = $"{_t.AssignedSurvivors.ToString()} prepared {prepared.ToLower()}. ";
			// The count is read before the key is removed, so the tracker gets the number of meal
			// items, not the grouped text.
			var count = ((ItemCollection)_t.Location.CustomValues["prepared_meals"]).Count;

			if (_t.AssignedSurvivors.Count == 0)
            {
				// With nobody assigned, the sentence becomes passive, and the count chooses "has"
				// or "have".
				survivors = $"{prepared} {HelperFunctions.NounToPlural(count, "has", "have")} been prepared. ";
			}

			tracker.IncrementTaskVariable(tracker_key_meals, count);

			// Removing the list ensures each meal is reported only once. AddPreparedMeals starts a
			// new list for the next one.
			_t.Location.CustomValues.Remove("prepared_meals");
			// Appending to a null string gives just the appended text, so pre needs no initial
			// value.
			pre += survivors.ToFormattedSentence();
		}

		if (_t.Location.CustomValues.ContainsKey("!no_ingredients") && (bool)_t.Location.CustomValues["!no_ingredients"])
        {
            if (_t.AssignedSurvivors.Count > 0)
            {
				var s = _t.AssignedSurvivors.ToString();

				if (pre != null)
                {
					// When a meal sentence is already in pre, a pronoun replaces the names to
					// avoid repeating them.
					s = _t.AssignedSurvivors.HeSheThey();
				}

				pre = pre + s + " stopped preparing meals because " + _t.AssignedSurvivors.HeSheThey().ToLower() + " ran out of ingredients. ";
				// Unassigning everyone stops the task, and CleanUp below drops any partly reserved
				// ingredients and progress.
				_t.AssignedSurvivors.Clear();
            }
            else
            {
				pre += "There aren't enough ingredients at the " + _t.Location.Name.ToLower() + " to continue preparing meals. ";
            }

            CleanUp(_t);
        }

        entry.AddString(pre);
		entry.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
		entry.WriteToDiary(DiaryEntries.DiaryEntryPriorities.None);

		// Recomputes the availability flags after this turn's consumption, so the populator offers
		// only sizes that are still possible.
		GetPossibleMeals(ref _t);
	}


	/// <summary>
	/// Always returns false. Work is tracked through CustomValues, and finishing a meal starts the
	/// next one rather than ending the task.
	/// </summary>
	public static bool Task_Cook_OnSimulationTick(ref Task _t)
    {
		// Finalising removes the progress key, so the check below immediately reserves ingredients
		// for the next meal in the same tick.
		if (CookingComplete(_t))
        {
			Cooking_Finalise(_t);
		}

		if (!_t.Location.CustomValues.ContainsKey("!cooking_progress"))
        {
			// Until the first successful roll creates the progress key, this branch runs on every
			// tick and reselects the ingredients. If there are too few, it sets the ran-out flag
			// and skips the rolls.
			if (!Cooking_Initialise(_t))
            {
				return false;
			}
		}

		// Each survivor rolls separately, and each success adds one to the progress. Two
		// successful survivors in one tick advance progress by 2.
		foreach (var s in _t.AssignedSurvivors.ToList())
        {
			// Equipping the best cooking tool first lets the noise check and tool bonus below see
			// it.
			AssignTools(_t, s, "CookingBonus"); // tool_property
			MakeCookingNoise(_t, s);

			var calc = new TaskCalculator(_t, base_diff: 90, max_diff: 95, min_diff: 1);
			calc.AddSurvivorEffectivenessBonus(s);
			calc.AddCorpseToRoomRatioModifier();

            if (_t.Location.LocationType == Locations.LocationTypes.Diner)
            {
				calc.AddCustomModifier("Location bonus (diner)", 0.5f);
			}

			calc.AddSurvivorToolBonus(s, "CookingBonus");
			calc.AddRelationshipPenalty();

			var success = calc.RollAndAdjustRelationships();

			if (success)
			{
				// Only successful rolls move the counter. CookingComplete then compares it with
				// the meal size.
				SetProgress(_t);
			}
		}

		return false;
	}


	public static void Task_Cook_OnFirstRun(ref Task _t)
    {
	}


	/// <summary>
	/// Clears the ran-out flag, then reserves the first amount_needed ingredients (3 for small, 25
	/// for large) under "ingredients". Returns false and sets the flag again when too few are
	/// found.
	/// </summary>
	private static bool Cooking_Initialise(Task _t)
	{
		RanOutOfIngredients(_t, false);

		var food_type = _t.GetDynamicVariableObject<string>("meal_type");
		// An unrecognised meal type leaves this at 0, so the check passes with an empty
		// reservation.
		var amount_needed = 0;

		if (food_type == "small")
        {
			amount_needed = 3;
		}
		else if (food_type == "large")
		{
			amount_needed = 25;
        }

		var ingredients = GatherIngredients(_t);

		if (ingredients.Count >= amount_needed)
        {
			// GetRange takes exactly amount_needed items from the front, so the stored list never
			// holds more than the meal requires.
			var used_spices = GatherIngredients(_t).ToList().GetRange(0, amount_needed);

			if (!_t.Location.CustomValues.ContainsKey("ingredients"))
            {
				_t.Location.CustomValues.Add("ingredients", used_spices);
			}
			else
            {
				_t.Location.CustomValues["ingredients"] = used_spices;
			}

			return true;
		}

		RanOutOfIngredients(_t, true);
		return false;
	}


	/// <summary>
	/// Picks a random meal template, sums a value from every reserved ingredient into its
	/// NourishmentBonus, puts the meal at the location and queues it for the turn report. It then
	/// removes the progress and reservation keys so the next simulation tick starts over.
	/// </summary>
	private static string Cooking_Finalise(Task _t)
	{
		var food_type = _t.GetDynamicVariableObject<string>("meal_type");
		var amount_needed = 0;

		if (food_type == "small")
		{
			amount_needed = 3;
		}
		else if (food_type == "large")
		{
			amount_needed = 25;
		}

		Items.Item produced_meal = new Items.Item();
		// Ordering by random numbers shuffles the meal templates, so First below picks a random
		// non-special meal for small and a random special meal for large.
		var meals = Items.ItemDatabase.Where(item => item.PrimaryItemType == Items.Item.GameItemTypes.Food).Where
		(item => item.GetProperty<Items.Item.FoodProperties>().FoodType == Items.Item.FoodProperties.FoodTypes.Meal).OrderBy(item => GameManager.Random.Next()).ToList();

		if (food_type == "small")
        {
			var basicMeal = meals.First(m => !m.IsSpecial).Name;
			produced_meal = Items.ItemDatabase.GetItemWithName(basicMeal).Clone(true);
		}
		else if (food_type == "large")
		{
			var specialMeal = meals.First(m => m.IsSpecial).Name;
			produced_meal = Items.ItemDatabase.GetItemWithName(specialMeal).Clone(true);
        }

		int food_produced = 0;
		var ingredients = (List<Items.Item>)_t.Location.CustomValues["ingredients"];

		// The reserved list is built with exactly amount_needed items. Otherwise the ran-out flag
		// is set and no meal is made.
		if (ingredients.Count >= amount_needed)
        {
			foreach (var ing in ingredients)
            {
				var prop = ing.GetProperty<Items.Item.FoodProperties>();
				// The raw nourishment is counted once here and again inside num_to_add below.
				food_produced += (int)prop.NourishmentBonus;

				float chef_multiplier = _t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(_t);
				var base_food_value = prop.NourishmentBonus;
				var num_to_add = (int)Math.Ceiling((float)prop.NourishmentBonus + ((float)prop.NourishmentBonus * chef_multiplier));

				int toolBonus = (int)Math.Ceiling((double)(num_to_add * (_t.AssignedSurvivors.GetAllTotalItemBonusesForProperty(Items.Item.GameItemTypes.Tool, "CookingBonus") / 100f)));

				// num_to_add is doubled, the tool bonus is added, and the result is never below
				// the raw value. For example, with nourishment 2, multiplier 0.5 and tool bonus
				// 20: ceil(3)=3, ceil(0.6)=1 and 6+1=7, so this ingredient adds 2+7=9.
				num_to_add = (num_to_add + num_to_add) + toolBonus;
				num_to_add = Math.Max(num_to_add, (int)base_food_value);

				food_produced += (int)num_to_add;

				ing.Destroy();
				tracker.IncrementTaskVariable(tracker_key_ing, value: 1);
			}

			var props = produced_meal.GetProperty<Items.Item.FoodProperties>().GetAllPropertyValues();

			for (var i = 0; i < props.Count; i++)
            {
                // Only the NourishmentBonus entry is replaced. The template's other food property
                // values stay as they were.
                if (props.Keys[i] == "NourishmentBonus")
                {
					props[i] = food_produced;
				}
			}

			produced_meal.GetProperty<Items.Item.FoodProperties>().SetAllPropertyValues(props);

			_t.Location.AddItem(produced_meal);

			AddPreparedMeals(_t, produced_meal);
		}
		else
        {
			RanOutOfIngredients(_t, true);
		}

		// Removing these keys makes the next simulation tick run Cooking_Initialise for a new
		// meal.
		_t.Location.CustomValues.Remove("!cooking_progress");
		_t.Location.CustomValues.Remove("ingredients");
		return food_type;
	}


	private static void AssignTools(Task _t, SurvivorManager.Survivor s, string tool_property)
    {
		s.AssignItemWithBestProperty(_t, Items.Item.GameItemTypes.Tool, tool_property, Loudness.Low);
	}


	/// <summary>
	/// Returns obvious, primary-food items marked as Ingredient at the location. With
	/// ingredients_needed left at 0, every match is returned. If fewer than the requested number
	/// are found, the result is empty.
	/// </summary>
	private static ItemCollection GatherIngredients(Task _t, int ingredients_needed = 0)
	{
		var ingredients = _t.Location.GetAllItems().GetItemsOfType(Items.Item.GameItemTypes.Food, primaryOnly: true).GetItemsOfVisibility(Items.Item.ItemDistributionRule.GameItemVisibility.Obvious);
		var cooking_items = new ItemCollections();

		foreach (var item in ingredients)
		{
			var item_properties = item.GetProperty<Items.Item.FoodProperties>();

			if (item_properties.FoodType == Items.Item.FoodProperties.FoodTypes.Ingredient)
			{
				cooking_items.Add(item);
			}
		}

		if (cooking_items.Count >= ingredients_needed)
		{
			return cooking_items;
		}
		else
		{
			cooking_items.Clear();
			return cooking_items;
		}
	}


	/// <summary>
	/// Resets both flags to false and sets each one again from a single count. The thresholds of 3
	/// and 25 match Cooking_Initialise and the ConditionsText.
	/// </summary>
	private static ItemCollection GetPossibleMeals(ref Task _t)
    {
		if (!_t.Location.CustomValues.ContainsKey("enough_for_small"))
        {
			_t.Location.CustomValues.Add("enough_for_small", false);
		}
        else
        {
			_t.Location.CustomValues["enough_for_small"] = false;
		}

		if (!_t.Location.CustomValues.ContainsKey("enough_for_large"))
		{
			_t.Location.CustomValues.Add("enough_for_large", false);
		}
		else
		{
			_t.Location.CustomValues["enough_for_large"] = false;
		}

		var all_ingredients = GatherIngredients(_t);

        if (all_ingredients.Count >= 3)
        {
			_t.Location.CustomValues["enough_for_small"] = true;
		}

		if (all_ingredients.Count >= 25)
		{
			_t.Location.CustomValues["enough_for_large"] = true;
		}

		return all_ingredients;
	}


	/// <summary>
	/// The first success stores 1. Each later success adds one to the stored value.
	/// </summary>
	private static void SetProgress(Task _t)
	{
        if (!_t.Location.CustomValues.ContainsKey("!cooking_progress"))
        {
			_t.Location.CustomValues.Add("!cooking_progress", 1);
		}
		else
        {
			_t.Location.CustomValues["!cooking_progress"] = (int)_t.Location.CustomValues["!cooking_progress"] + 1;
		}
	}


	private static int GetProgress(Task _t)
	{
		if (!_t.Location.CustomValues.ContainsKey("!cooking_progress"))
		{
			return 0;
		}
		else
		{
			return (int)_t.Location.CustomValues["!cooking_progress"];
		}
	}


	/// <summary>
	/// Progress must exceed the meal size, so a small meal needs 4 successful rolls and a large one
	/// needs 26. When no progress key exists, cooking is never complete.
	/// </summary>
	private static bool CookingComplete(Task _t)
    {
		var food_type = _t.GetDynamicVariableObject<string>("meal_type");
		var amount_needed = 0;

		if (food_type == "small")
		{
			amount_needed = 3;
		}
		else if (food_type == "large")
		{
			amount_needed = 25;
		}

		return (_t.Location.CustomValues.ContainsKey("!cooking_progress") && (int)_t.Location.CustomValues["!cooking_progress"] > amount_needed);
	}


	/// <summary>
	/// Stores the flag the turn tick reads to stop the task. Cooking_Initialise resets it to false
	/// on each attempt.
	/// </summary>
	private static void RanOutOfIngredients(Task _t, bool ran_out)
    {
        if (!_t.Location.CustomValues.ContainsKey("!no_ingredients"))
        {
			_t.Location.CustomValues.Add("!no_ingredients", ran_out);
        }
        else
        {
			_t.Location.CustomValues["!no_ingredients"] = ran_out;
		}
    }


	/// <summary>
	/// Drops the reserved ingredient list and progress, so the next attempt starts from zero.
	/// </summary>
	private static void CleanUp(Task _t)
	{
		if (_t.Location.CustomValues.ContainsKey("ingredients"))
		{
			_t.Location.CustomValues.Remove("ingredients");
		}

		if (_t.Location.CustomValues.ContainsKey("!cooking_progress"))
        {
			_t.Location.CustomValues.Remove("!cooking_progress");
		}
	}


	/// <summary>
	/// Returns the queued meals as grouped text, or null when none are waiting. The turn tick uses
	/// null to skip the meal sentence.
	/// </summary>
	private static string GetPreparedMeals(Task _t)
	{
		var g = new ItemCollection();

		if (_t.Location.CustomValues.ContainsKey("prepared_meals"))
		{
			g = (ItemCollection)_t.Location.CustomValues["prepared_meals"];
		}

		if (g.Count > 0)
		{
			return g.ToGroupedString();
		}
		else
		{
			return null;
		}
	}


	private static void AddPreparedMeals(Task _t, Item meal)
	{
		if (!_t.Location.CustomValues.ContainsKey("prepared_meals"))
		{
			_t.Location.CustomValues.Add("prepared_meals", new ItemCollection());
		}

		var g = (ItemCollection)_t.Location.CustomValues["prepared_meals"];
		g.Add(meal);

		_t.Location.CustomValues["prepared_meals"] = g;
	}


	/// <summary>
	/// Any carried tool with a positive cooking bonus makes location noise at its own NoiseOnUse
	/// level. It also plays a sound if its name is in the table, so tools outside the table are
	/// silent but still noisy.
	/// </summary>
	private static void MakeCookingNoise(Task _t, SurvivorManager.Survivor s)
	{
		var utensils = new Dictionary<string, string>
		{
			{ "Frying pan", "tool_11_pan" },
			{ "Butter knife", "tool_12_knife" },
			{ "Wooden spoon", "tool_12_knife" },
			{ "Saucepan", "tool_11_pan" },
			{ "Carving knife", "tool_12_knife" }
		};

		foreach (var item in s.Items)
		{
			var tool_properrty = item.GetProperty<Items.Item.ToolProperties>();

			if (tool_properrty != null)
			{
				var bonus = 0;
				bonus = (int)tool_properrty.CookingBonus;

                if (bonus > 0)
                {
					if (utensils.ContainsKey(item.Name))
                    {
						AudioManager.Play(utensils[item.Name], AudioManager.VolumeLevels.Low, looped: false);
					}

					_t.Location.MakeNoise(item.NoiseOnUse, true);
				}
			}
		}
	}


}
