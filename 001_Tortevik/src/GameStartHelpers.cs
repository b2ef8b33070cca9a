/*
 * Sets up a new game. Initialise runs the setup for the current GameState.GameMode, then builds
 * the year's weather and registers the item sets. Each mode setup adjusts locations and loot
 * boosts, writes an intro diary entry at the starting location, hands out starting items and
 * raises any zero base stat on living survivors to 1. Rescue and Repair also add the rescue items
 * of their own group, discover a starting note and mark a hint location on the map. Results go
 * into GameState.Globals and into registries held by the helper classes.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.RescueItemManager;

/// <summary>
/// Stateless static entry point. Initialise is the only public setup call; the hint lookups are
/// public so other code can also use them.
/// </summary>
public class GameStartHelpers
{
	/// <summary>
	/// The mode setup runs first and the weather and item sets run after it. If GameMode matches
	/// none of the three cases, only the weather and item sets are set up.
	/// </summary>
	public static void Initialise()
	{
		switch (GameState.GameMode)
		{
			case GameManager.GameModes.Rescue:
				RescueSetup();
				break;
			case GameManager.GameModes.Repair:
				RepairSetup();
				break;
			case GameManager.GameModes.Survive:
				SurviveSetup();
				break;
		}

		// The rain and storm tables are replaced on every call, while the rain duration and delay
		// limits are only filled in when missing.
		WeatherSetup();

		ItemSetSetup();
	}

	static void ItemSetSetup()
	{
		// ItemSetHelper must be initialised before any AddSet call. Items are looked up by their
		// exact display name, so renaming an item in the database also means changing the string
		// here.
		ItemSetHelper.Initialise();

		ItemCollection kopisSet = new ItemCollection();
		kopisSet.Add(ItemDatabase.GetItemWithName("Kopis"));
		kopisSet.Add(ItemDatabase.GetItemWithName("Dory"));
		kopisSet.Add(ItemDatabase.GetItemWithName("Hoplon"));

		string spartanSetName = "Ancient Greece";
		string spartanSetDescription = "Warfare in Ancient Greece";
		ItemSet spartanSet = new ItemSet(spartanSetName, spartanSetDescription, kopisSet);

		ItemCollection katanaSet = new ItemCollection();
		katanaSet.Add(ItemDatabase.GetItemWithName("Katana"));
		katanaSet.Add(ItemDatabase.GetItemWithName("Kanabo"));
		katanaSet.Add(ItemDatabase.GetItemWithName("Kabuto"));

		string samuraiSetName = "Sengoku";
		string samuraiSetDescription = "Weapons from the Sengoku Period";
		ItemSet samuraiSet = new ItemSet(samuraiSetName, samuraiSetDescription, katanaSet);

		ItemCollection armouredFoot = new ItemCollection();
		armouredFoot.Add(ItemDatabase.GetItemWithName("Mace"));
		armouredFoot.Add(ItemDatabase.GetItemWithName("Long sword"));
		armouredFoot.Add(ItemDatabase.GetItemWithName("Hauberk"));

		string armouredFootSetName = "Hastings";
		string armouredFootSetDescription = "The Battle of Hastings";
		ItemSet armouredFootSet = new ItemSet(armouredFootSetName, armouredFootSetDescription, armouredFoot);


		ItemCollection vikings = new ItemCollection();
		vikings.Add(ItemDatabase.GetItemWithName("Broad axe"));
		vikings.Add(ItemDatabase.GetItemWithName("Round shield"));
		vikings.Add(ItemDatabase.GetItemWithName("Gambeson"));

		string vikingsSetName = "Vikings";
		string vikingsSetDescription = "The Viking Age";
		ItemSet vikingsSet = new ItemSet(vikingsSetName, vikingsSetDescription, vikings);

		ItemCollection dragonsCall = new ItemCollection();
		dragonsCall.Add(ItemDatabase.GetItemWithName("Sickle"));
		dragonsCall.Add(ItemDatabase.GetItemWithName("Qiang"));
		dragonsCall.Add(ItemDatabase.GetItemWithName("Chain whip"));

		string dragonsCallName = "China";
		string dragonsCallDescription = "The Middle Kingdom";
		ItemSet dragonsCallSet = new ItemSet(dragonsCallName, dragonsCallDescription, dragonsCall);
		

		// This set holds four items where every other set holds three.
		ItemCollection pistolsSMGs = new ItemCollection();
		pistolsSMGs.Add(ItemDatabase.GetItemWithName("Swordstick"));
		pistolsSMGs.Add(ItemDatabase.GetItemWithName("Shoe knife"));
		pistolsSMGs.Add(ItemDatabase.GetItemWithName("Hand crossbow"));
		pistolsSMGs.Add(ItemDatabase.GetItemWithName("Silenced submachine gun"));

		string pistolsSMGsName = "Cold War";
		string pistolsSMGsDescription = "Cold War Experiments";
		ItemSet pistolsSMGsSet = new ItemSet(pistolsSMGsName, pistolsSMGsDescription, pistolsSMGs);

		// Sets are registered in the same order they are built above.
		ItemSetHelper.AddSet(spartanSet);
		ItemSetHelper.AddSet(samuraiSet);
		ItemSetHelper.AddSet(armouredFootSet);
		ItemSetHelper.AddSet(vikingsSet);
		ItemSetHelper.AddSet(dragonsCallSet);
		ItemSetHelper.AddSet(pistolsSMGsSet);
	}


	static void WeatherSetup()
	{
		// rainDays gets an entry for every day from 0 to 364. stormNights gets one only for days 1
		// to 364, because the day 0 branch writes rainDays alone.
		Dictionary<int, bool> rainDays = new Dictionary<int, bool>();
		Dictionary<int, bool> stormNights = new Dictionary<int, bool>();

		for (int i = 0; i < 365; i++)
		{
			// The first day is always dry, whatever the frequency settings.
			if (i == 0)
				rainDays[i] = false;
			else if (GameManager.Random.NextDouble() <= RescueVariables.RainFrequency)
			{
				// A day rains when its draw is at or below RainFrequency. A second draw against
				// StormFrequency is made only on rain days, so storms are a share of rain days.
				// For example, 0.3 and 0.5 give storms on about 15% of days 1 to 364.
				rainDays[i] = true;
				if (GameManager.Random.NextDouble() <= RescueVariables.StormFrequency)
				{
					stormNights[i] = true;
				}
				else
				{
					stormNights[i] = false;
				}
			}
			else
			{
				rainDays[i] = false;
				stormNights[i] = false;
			}
		}

		GameState.Globals["RainDays"] = rainDays;
		GameState.Globals["StormNights"] = stormNights;

		// Limits already set in Globals are kept, so only the missing ones take the
		// RescueVariables defaults.
		if (!GameState.Globals.ContainsKey("MaxRainDuration"))
			GameState.Globals["MaxRainDuration"] = RescueVariables.MaxRainDuration;
		if (!GameState.Globals.ContainsKey("MaxRainDelay"))
			GameState.Globals["MaxRainDelay"] = RescueVariables.MaxRainDelay;
	}

	static void SurviveSetup()
	{
		// Survive mode has no rescue items or notes. It seeds factories and survivor pools, and
		// its hint points at a likely survivor location.
		LocationCustomiser.CustomiseLocations(null);

		// The factory calls run in a fixed order: initialise, then register the defaults, then
		// output the variables.
		FactoryManager.initialise();
		FactoryManager.registerDefaults();
		FactoryManager.outputResourceFactoryVariables();

		MagicDebug.SetRelationshipsToNatural();

		//Describe start
		Location startLocation = GameState.Locations.StartingLocation;
		// A new diary day is created before any entry is added, so the photo and the intro both
		// land on the first day.
		DiaryManager.CreateNewDay();
		DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(GameState.Locations.StartingLocation.LocationImage, GameState.Locations.StartingLocation));
		EntryBuilder intro = new EntryBuilder(startLocation);
		intro.AddString("The end of the line. Everyone else is gone. ");
		intro.AddString("The town is quiet, but it won't stay that way. ");
		intro.AddString("If we find a flashlight or a beacon, we could signal other survivors without attracting zombies. ");
		intro.AddString("There's an address scrawled on the wall. Might be a good place to start looking, but we'll need to move fast. ");
		intro.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.High);

		//Handle starting stuff
		CoreFunctions.ConfigureStartingItems();
		intro.AddString(GetStartingItemDescription(startLocation));

		// Only a base value of exactly 0 is raised to 1; any other value is left as it is. The
		// same floor is repeated in every mode setup.
		foreach (var survivor in GameState.Survivors.LivingSurvivors)
		{
			if (survivor.Statistics.Acumen.BaseValue == 0)
				survivor.Statistics.Acumen.BaseValue = 1;
			if (survivor.Statistics.Vigour.BaseValue == 0)
				survivor.Statistics.Vigour.BaseValue = 1;
			if (survivor.Statistics.Wits.BaseValue == 0)
				survivor.Statistics.Wits.BaseValue = 1;
			if (survivor.Statistics.Grit.BaseValue == 0)
				survivor.Statistics.Grit.BaseValue = 1;
		}

		// The pools must be initialised before GetSurviveLocationHint below, which reads
		// PoolHelper.GetSurvivorLocations.
		PoolHelper.Initialise();

        // Survive passes the largest factors of the three modes: 2.0 for ingredients, snacks and
        // ammo, 1.25 for meals and 1.0 for medicine.
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Ingredient, 2.0f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Meal, 1.25f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Snack, 2.0f);
		LocationCustomiser.BoostAmmo(2.0f);
        LocationCustomiser.BoostMed(1.0f);

		// Try to show special location.
		Location specialLocation = GetSurviveLocationHint();
		// If no survivor location is found, the map is left unmarked.
		if (specialLocation != null)
		{
			specialLocation.SetMapSymbolState(Location.MapSymbolStates.Solid);
			specialLocation.SetQuestionMarkState(true);
			specialLocation.ShowTooltip = true;
			specialLocation.TooltipText = "Possible survivor location?" + Environment.NewLine + "(Add your own symbols and notes to locations by right-clicking on them.)";
		}
	}

	/// <summary>
	/// Rescue mode adds every rescue item in the "rescue" group and discovers the "Note" item. It
	/// then points the player at a radio or frequency clue.
	/// </summary>
	static void RescueSetup()
	{
		LocationCustomiser.CustomiseLocations(null);

		MagicDebug.SetRelationshipsToNatural();

		//Describe start
		Location startLocation = GameState.Locations.StartingLocation;
		DiaryManager.CreateNewDay();
		DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(GameState.Locations.StartingLocation.LocationImage, GameState.Locations.StartingLocation));
		EntryBuilder intro = new EntryBuilder(startLocation);
		intro.AddString("We made it. ");
		// Survivors are taken from the starting location, so the occupation list and the
		// relationship text describe only that group.
		intro.AddString(GetOccupationIntro(startLocation.Survivors));

		//Handle starting stuff
		CoreFunctions.ConfigureStartingItems();
		intro.AddString(GetStartingItemDescription(startLocation));
		intro.AddString(GetRelationshipIntro(startLocation.Survivors));

		// Rescue variables are set before any rescue item is added to the game.
		RescueItemHelpers.SetRescueVariables();

		//Add Starting Rescue Items
		foreach (var kvp in RescueItemDatabase)
		{
			// Items are selected by an exact match on the group string.
			if (kvp.Value.RescueItemGroup == "rescue")
			{
				("Adding " + kvp.Value.Name + " to current game via RescueSetup").StringToConsole();


				kvp.Value.AddToCurrentGame();
			}
		}
		// The "Note" entry is looked up by key and marked as discovered at the start.
		RescueItemDatabase["Note"].Discover();

        // Every loot factor is 1.0 in this mode.
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Ingredient, 1.0f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Meal, 1.0f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Snack, 1.0f);
		LocationCustomiser.BoostAmmo(1.0f);
        LocationCustomiser.BoostMed(1.0f);

		{
			// The hint is chosen from GameState.Globals["RescueLocationDictionary"] and is random
			// among the matching locations.
			Location hintLocation = GetClassicLocationHint();
			if (hintLocation != null)
			{
				hintLocation.SetMapSymbolState(Location.MapSymbolStates.Solid);
				hintLocation.SetQuestionMarkState(true);
				hintLocation.ShowTooltip = true;
				hintLocation.TooltipText = "Possible rescue clue?" + Environment.NewLine + "(Add your own symbols and notes to locations by right-clicking on them.)";
			}


			intro.AddString("We found a note saying that a rescue operation was underway and a chopper will arrive soon, but we don't know where or when. We should scour the town to discover as much information as possible. \n\nAn address was scrawled on the back of the note: " + hintLocation.Address + ". It might be worth investigating. ");
			RescueItemHelpers.SendRescueItemInitialisationToDebugger();
		}

		// The diary entry is written only after all the intro parts, including the hint address,
		// have been appended.
		intro.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.High);


		{
			// This applies the same zero-to-1 stat floor as in Survive mode.
			foreach (var survivor in GameState.Survivors.LivingSurvivors)
			{
				if (survivor.Statistics.Acumen.BaseValue == 0)
					survivor.Statistics.Acumen.BaseValue = 1;
				if (survivor.Statistics.Vigour.BaseValue == 0)
					survivor.Statistics.Vigour.BaseValue = 1;
				if (survivor.Statistics.Wits.BaseValue == 0)
					survivor.Statistics.Wits.BaseValue = 1;
				if (survivor.Statistics.Grit.BaseValue == 0)
					survivor.Statistics.Grit.BaseValue = 1;
			}
		}
	}

	/// <summary>
	/// Repair applies its loot boosts before the relationship and diary steps, while the other
	/// modes apply them later.
	/// </summary>
	static void RepairSetup()
	{
		LocationCustomiser.CustomiseLocations(null);

        // Ingredients and snacks get a factor of 1.25, ammo 1.5, and meals and medicine 1.0.
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Ingredient, 1.25f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Meal, 1.0f);
        LocationCustomiser.BoostFood(global::Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Snack, 1.25f);
		LocationCustomiser.BoostAmmo(1.5f);
        LocationCustomiser.BoostMed(1.0f);

		MagicDebug.SetRelationshipsToNatural();

		//Describe start
		Location startLocation = GameState.Locations.StartingLocation;
		DiaryManager.CreateNewDay();
		DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(GameState.Locations.StartingLocation.LocationImage, GameState.Locations.StartingLocation));
		EntryBuilder intro = new EntryBuilder(startLocation);
		intro.AddString("We made it. ");
		intro.AddString(GetOccupationIntro(startLocation.Survivors));

		//Handle starting stuff
		CoreFunctions.ConfigureStartingItems();
		intro.AddString(GetStartingItemDescription(startLocation));
		intro.AddString(GetRelationshipIntro(startLocation.Survivors));

		// Vehicle variables are set before the repair items are added and before
		// GetRoadKillLocationHint reads the vehicle globals.
		VehicleVictoryHelpers.SetVehicleVariables();


		//Add Starting Rescue Items
		foreach (var kvp in RescueItemDatabase)
		{
			// Only items whose group is exactly "repair" are added.
			if (kvp.Value.RescueItemGroup == "repair")
			{
				("Adding " + kvp.Value.Name + " to current game via RepairSetup").StringToConsole();

				kvp.Value.AddToCurrentGame();
			}
		}

		// This runs after the repair items have been added to the current game.
		VehicleVictoryHelpers.ConfigureRescueItemAndVehiclePhotoForRoadKill();

		// The "RepairNote" entry is looked up by key and marked as discovered at the start.
		RescueItemDatabase["RepairNote"].Discover();

		{
			// The hint is one of the needed part locations, a location holding the "Map" item, or
			// the vehicle location.
			Location hintLocation = GetRoadKillLocationHint();
			if (hintLocation != null)
			{
				hintLocation.SetMapSymbolState(Location.MapSymbolStates.Solid);
				hintLocation.SetQuestionMarkState(true);
				hintLocation.ShowTooltip = true;
				hintLocation.TooltipText = "Possible vehicle or part?" + Environment.NewLine + "(Add your own symbols and notes to locations by right-clicking on them.)";
			}

			intro.AddString("We met someone at the outskirts of town. He said he was part of scavenger group looking for some spare parts, but they were attacked and he was the only one who survived. \n\nHe said there might be a vehicle in town that we could probably patch up if we had the right parts. \n\nBut there's a catch. The outskirts are infested and getting more dangerous by the day. We'll need to find a map before we even think about leaving. \n\nBefore leaving, the scavenger said we might want to check out " + hintLocation.Address + ". ");
			VehicleVictoryHelpers.OutputVehicleVictoryStatus();
		}

		intro.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.High);


		{
			foreach (var survivor in GameState.Survivors.LivingSurvivors)
			{
				if (survivor.Statistics.Acumen.BaseValue == 0)
					survivor.Statistics.Acumen.BaseValue = 1;
				if (survivor.Statistics.Vigour.BaseValue == 0)
					survivor.Statistics.Vigour.BaseValue = 1;
				if (survivor.Statistics.Wits.BaseValue == 0)
					survivor.Statistics.Wits.BaseValue = 1;
				if (survivor.Statistics.Grit.BaseValue == 0)
					survivor.Statistics.Grit.BaseValue = 1;
			}
		}
	}

	/// <summary>
	/// Each survivor's occupation name is collected in collection order, joined by ToGroupedString
	/// and lowercased into a single sentence.
	/// </summary>
	static string GetOccupationIntro(SurvivorCollection s_s)
	{
		var names = s_s.Select(s => s.Occupation.Name).ToList();
		var groupName = names.ToGroupedString().ToLower();

		string res = "Among our fragile group, we have " + groupName + ". ";

		return res;
	}

	/// <summary>
	/// popularity[0] is taken as min and the last entry as max. For a ranking [A, B, C] the text
	/// reads "The three of us are wary of each other. C isn't adjusting well to the group, but A
	/// might be able to hold everyone together. ", assuming ToWord gives "three". When min and max
	/// are the same object, as with a single survivor, only the opening clause and a full stop are
	/// returned.
	/// </summary>
	static string GetRelationshipIntro(SurvivorCollection s_s)
	{
		string res = "The " + s_s.Count.ToWord().ToLower() + " of us are wary of each other";

		SurvivorCollection popularity = s_s.GetSurvivorsRankedByPopularity();

		Survivor min = popularity[0];
		Survivor max = popularity[popularity.Count - 1];

		if (min == max)
			return res + ". ";
		else
		{
			if (max != null)
				res += ". " + max.Name + " isn't adjusting well to the group";

			if (min != null)
				res += ", but " + min.Name + " might be able to hold everyone together. ";

			if (max == null && min == null)
				res += ". ";

			return res;
		}
	}

	/// <summary>
	/// Returns null when the location has no item overview, so the caller appends nothing
	/// meaningful for an empty start.
	/// </summary>
	static string GetStartingItemDescription(Location loc)
	{
		string res = HelperFunctions.GetBriefItemOverviewAtLocation(loc);

		if (res != null)
			return "We arrived with " + res.ToLower() + ". ";
		else
			return null;
	}

	/// <summary>
	/// Location order is shuffled before filtering, so LastOrDefault picks at random among
	/// non-start locations whose rescue item is named "Radio" or "Frequency". It returns null if
	/// there are none.
	/// </summary>
	public static Location GetClassicLocationHint()
	{
		var holder = GameState.Globals["RescueLocationDictionary"] as Dictionary<Location, RescueItem>;
		var hintChoice = new List<Location>();
		var priorityGroups = new List<string>(){ "Radio" , "Frequency" };
		
		foreach (var location in holder.Keys.ToList().Shuffled())
		{
			if (location != GameState.Locations.StartingLocation && priorityGroups.Contains(holder[location].Name))
			{
				hintChoice.Add(location);
			}
		}
		return hintChoice.LastOrDefault();
	}

	/// <summary>
	/// Shuffling before the stable OrderBy breaks ties between equal zombie counts at random. The
	/// result is a non-null survivor location with the fewest zombies, or null if there is none.
	/// </summary>
	public static Location GetSurviveLocationHint()
	{
		return PoolHelper.GetSurvivorLocations().Values.ToList()
			.Shuffled()
			.Where(loc => loc != null)
			.OrderBy(loc => loc.GetZombieCount())
			.FirstOrDefault();
	}

	/// <summary>
	/// Candidates may repeat, since a location holding several parts appears once per part, which
	/// raises its chance. The first candidate in shuffled order that is not the starting location
	/// is returned; null is returned only if every candidate is the start.
	/// </summary>
	public static Location GetRoadKillLocationHint()
	{
		var holder = GameState.Globals["RescueLocationDictionary"] as Dictionary<Location, RescueItem>;
		var hintChoice = new List<Location>();
		var vehiclePartsLocations = GameState.Globals["VehiclePartsLocations"] as Dictionary<string, Location>;
		var vehiclePartsNameList = GameState.Globals["VehiclePartsNeededAll"] as List<string>;

		// Each needed part name must be a key in VehiclePartsLocations, or the Dictionary indexer
		// throws KeyNotFoundException.
		foreach (string s in vehiclePartsNameList)
		{
			hintChoice.Add(vehiclePartsLocations[s]);
		}

		foreach (var kvp in holder)
		{
			if (kvp.Value.Name == "Map")
			{
				hintChoice.Add(kvp.Key);
			}
		}

		hintChoice.Add(GameState.Globals["VehicleLocation"] as Location);

		foreach (var location in hintChoice.Shuffled())
		{
			if (location != GameState.Locations.StartingLocation)
			{
				return location;
			}
		}
		return null;
	}

}
