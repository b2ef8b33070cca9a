/*
 * Every 30 minutes of game time, updates which zombies next to each location are spotted.
 * Initialise sets the first trigger 30 minutes after the given date and OnTrigger moves the next
 * one on by 30 minutes. At each location with survivors, SpotCheck works out a target count from
 * fortification, relationships, daylight and head count, and spots more only when too few are. At
 * every location, each tool named "Motion sensor" spots all adjacent zombies.
 */
using System;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.ZombieManager;

// Script to run periodic zombie spotting checks
public class ZafehouseScript_PassiveSpot
{
	public static void PeriodicEvent_PassiveSpot_Initialise(ref DateTime first_trigger_date)
	{
		first_trigger_date = first_trigger_date.AddMinutes(30);
	}

	public static void PeriodicEvent_PassiveSpot_OnTrigger(ref DateTime next_trigger_date)
	{
		// Spotting
		foreach (var loc in GameState.Locations.AllLocations)
		{
			if (loc.Survivors.Count > 0)
				SpotCheck(loc);
				
			// Runs at every location, with or without survivors; each motion sensor found repeats
			// the spotting.
			ItemCollection items = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Tool, false);
			
			foreach (var item in items)
			{
				if (item.Name == "Motion sensor")
				{
					foreach (var zombie in loc.GetAdjacentZombies(Location.ZombieFilters.All))
					{
						zombie.Spot();
					}
				}
			}
		}

		next_trigger_date = next_trigger_date.AddMinutes(30);
	}

	/// <summary>
	/// Target = ceiling(adjacent × 0.1 × fortification × relationship × light × survivors), capped
	/// at adjacent. Example: 10 adjacent, Fortified (0.2), two survivors averaging 5 (0.5), by day
	/// gives 10 × 0.2 × 0.5 × 2 = 2; at night × 0.3 gives 0.6, rounded up to 1.
	/// </summary>
	private static void SpotCheck(Location loc)
	{
		// base spotting chance for the survivors
		float spotChance = 0.1f;
		
		// Factor in fortification
		switch (loc.GetFortificationLevel())
		{
			case Location.FortificationLevels.Fortified: spotChance *= 2; break;
			case Location.FortificationLevels.Secured: spotChance *= 1.5f; break;
		}
		
		int survivorsCount = loc.Survivors.Count;
		
		// Factor in relationship
		float relationshipMultiplier = 1;
		if (survivorsCount > 1)
		{
			// With one survivor the multiplier stays 1.
			relationshipMultiplier = loc.Survivors.GetAverageRelationshipScore() / 10;
		}
		
		float lookoutMultiplier = 1;
		if (!GameState.Time.IsDay)
		{
			lookoutMultiplier = 0.3F;
		}
		
		int admittedZombieCount = loc.GetAdjacentZombies(Location.ZombieFilters.All).Count;
		
		int numberOfZombiesSpotted = (int)Math.Ceiling(admittedZombieCount * (spotChance * relationshipMultiplier * lookoutMultiplier) * survivorsCount);
		
		// cap the numberOfZombiesSpotted by number of admitted zombies. DAMN YOU OVERZEALOUS LOOKOUTS!!
		numberOfZombiesSpotted = Math.Min(numberOfZombiesSpotted, admittedZombieCount);
		
		
		// Fewer zombies visible than should be spotted
		int zombiesToUnspot = loc.GetAdjacentZombies(Location.ZombieFilters.Spotted).Count - numberOfZombiesSpotted;
		
		// Negative means fewer are spotted than the target; the shortfall is filled from unspotted
		// zombies in list order. At or above the target nothing changes.
		if (zombiesToUnspot < 0)
		{
			// Time to spot more zombies!!
			ZombieCollection spottedZombies = loc.GetAdjacentZombies(Location.ZombieFilters.All);
		
			if (spottedZombies.Count > 0)
			{
				int unSpotCount = Math.Min(Math.Abs(zombiesToUnspot), spottedZombies.Count);
	
				for (int i = 0; i < spottedZombies.Count && unSpotCount > 0; i++)
				{
					if (spottedZombies[i].Spotted)
						continue;
					// spot this zombie
					spottedZombies[i].Spotted = true;
					unSpotCount--;
				}		
			}
		}
	}
}
