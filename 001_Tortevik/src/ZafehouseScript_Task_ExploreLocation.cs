/*
 * Defines an idle Explore task that turns up non-obvious items at an investigated, zombie-free
 * location. Initialise sets a tick interval of 60, the requirements and the gerund; Conditions and
 * the end of each turn tick use UnfoundItemsAtLocation to decide whether anything is left. Each
 * turn tick rolls per non-obvious item for every assigned survivor, makes found items obvious,
 * writes one diary line and clears the assigned survivors once nothing qualifies. Simulation ticks
 * try rescue-item and factory discovery, and the string helpers join names into an English list.
 */
using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.DiaryManager;

using static Tortevik.GameManager.Collections;

public class ZafehouseScript_Task_ExploreLocation
{
	public static void Task_ExploreLocation_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
	{
		tickInterval = 60;
		personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High);
		statisticsRequirements = new Survivor.SurvivorStatistics(1, 3, 2, 0);
		isIdleTask = true;
		extraParameters.Add("Gerund", "Exploring");
	}
	
	public static bool Task_ExploreLocation_Conditions(ref Task _t)
	{
		//must have been investigated (survivors hold it) and not been explored yet
		//make sure no zombies are on the location
		if (_t.Location.DiscoveryState == Tortevik.LocationManager.DiscoveryStates.Investigated && UnfoundItemsAtLocation(_t) && _t.Location.GetZombieCount() == 0)
			return true;
		
		return false;
	}
	
	public static string Task_ExploreLocation_Status(ref Task _t)
	{
		return "Explore location.";
	}
	
	/// <summary>
	/// Each survivor finds at most one item per tick, as the loop breaks on the first success. An
	/// item found by an earlier survivor is Obvious when later survivors build their list, so it is
	/// not found twice.
	/// </summary>
	public static void Task_ExploreLocation_OnTurnTick(ref Task _t)
	{
		ItemCollection foundItems = new ItemCollection();
		SurvivorCollection foundBy = new SurvivorCollection();
		
		foreach(Survivor s in _t.AssignedSurvivors)
		{	
			var availableItems = new ItemCollection();
			
			foreach(var room in _t.Location.Rooms)
				foreach (var thing in room.Items)
					if (thing.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Obvious)
						availableItems.DumbAdd(thing);
					
			// Iterates a copy, so Remove inside the loop leaves the enumerated sequence unchanged.
			foreach (Item item in availableItems.ToList())
			{
				var roll = new TaskCalculator(_t, 50f, 95f, 1.0f);
				roll.AddSurvivorEffectivenessBonus(s);
				roll.AddSurvivorToolBonus(s, "SearchBonus", 1.0f);
				
				if (roll.Roll())
				{
					item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious;
					item.MarkAsFound(_t.Location);
					availableItems.Remove(item);
					foundItems.Add(item);
					foundBy.Add(s);
					
					if (item.SpecialUse == "Vehicle part")
						InterfaceManager.AddBookOilStain();
					
					// Finds are counted on the SearchRooms task's tracker, not this task's.
					var tt = Trackers.GetTaskTracker(Tortevik.TaskManager.TaskDatabase["SearchRooms"]);
					tt.IncrementTaskVariable("Items found", 1);
					break;
				}
			}
		}
		
		if (foundItems.Count > 0)
		{
			string s = "";
			
			// The diary names every finder but describes only the first item; a stack over one
			// uses its quantity in words and its plural name.
			if (foundItems[0].Stacks && foundItems[0].Quantity > 1)
				s = foundBy.ToString() + " found " + Utility.ToWord(foundItems[0].Quantity).ToLower() + " " + foundItems[0].PluralName.ToLower() + " while exploring.";	
			else
				s = foundBy.ToString() + " found " + HelperFunctions.AorAnWithString(foundItems[0].Name).ToLower() + " while exploring.";	

			DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(s, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.Low));
			if (foundBy.Count > 0)
				HelperFunctions.OutputShowerCountEntry(foundBy[0], _t.Location);
		}

		// Obvious items count too, so survivors are cleared only once no item here is Obvious or
		// Hidden.
		if (!UnfoundItemsAtLocation(_t))
			_t.AssignedSurvivors.Clear();
	}
		
	/// <summary>
	/// Assigned survivors get a chance at rescue items and factories here on every simulation tick,
	/// apart from the item rolls.
	/// </summary>
	public static bool Task_ExploreLocation_OnSimulationTick(ref Task _t)
	{
		RescueItemHelpers.TryDiscoverItemAtLocation(_t.Location, _t.AssignedSurvivors);
		FactoryManager.tryToDiscoverFactoryAtLocation(_t.Location, _t.AssignedSurvivors, true);
		
		return false;
	}
	
	public static void Task_ExploreLocation_OnFirstRun(ref Task _t)
	{
	}
	
	public static string ItemsToString(ItemCollection items)
	{
		var stringList = new List<string>();
		
		foreach (Item item in items)
			stringList.Add(item.Name);
		
		if (stringList.Count > 0)
			return GetStringSeq(stringList);
		else
			return null;
	}
	
	/// <summary>
	/// Appends ", " after all but the last two names and " and " after the second-to-last: [a, b,
	/// c] gives "a, b and c"; one name stays as is, an empty list gives null. The list passed in is
	/// modified.
	/// </summary>
	public static string GetStringSeq(List<string> str_list)
	{
		for (int n = 0; n < str_list.Count; n++)
		{
			if (n == str_list.Count - 2)
				str_list[n] += " and ";
			
			else if (n < str_list.Count - 2)
				str_list[n] += ", ";
		}
		
		string ret = "";
		
		foreach (string s in str_list)
			ret += s;
		
		if (ret == "")
			return null;
		else
			return ret;
	}
	
	/// <summary>
	/// True when any item at the location has Obvious or Hidden visibility; other visibilities do
	/// not count.
	/// </summary>
	public static bool UnfoundItemsAtLocation(Task _t)
	{	
		var allUnfoundItems = _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
		
		allUnfoundItems.AddRange(_t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Hidden));

		if (allUnfoundItems.Count > 0)
			return true;
		else
			return false;
	}
}
