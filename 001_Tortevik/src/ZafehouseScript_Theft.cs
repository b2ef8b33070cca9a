/*
 * Removes painkillers from calm occupied locations. The event first fires 30 minutes in, then
 * every 60. Each trigger checks each location with survivors, no zombies and no breach.
 * PainkillerTheft acts only when the survivor held in the "AddictedSurvivor" global is present,
 * and destroys at most one Painkillers item per check.
 */
using System;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;

public class ZafehouseScript_Theft
{
    public static void PeriodicEvent_Theft_Initialise(ref DateTime first_trigger_date)
    {
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_Theft_OnTrigger(ref DateTime next_trigger_date)
    {
        foreach (Location loc in GameState.Locations.AllLocations)
        {
            if (loc.Survivors.Count > 0 && loc.GetZombieCount() == 0 && !loc.BeingBreached())
            {
                PainkillerTheft(loc);
            }
        }

        next_trigger_date = next_trigger_date.AddMinutes(60);
    }

    private static void PainkillerTheft(Location loc)
    {
        Survivor psup = (Survivor)GameState.Globals["AddictedSurvivor", null];

        if (psup != null && loc.Survivors.Contains(psup))
        {
            DebugManager.Log.Write("Checking if painkiller thief stole painkillers");

            ItemCollection lootPool = loc.GetAllItems().GetItemsOfType(Item.GameItemTypes.Medicine);
            foreach (Item loot in lootPool)
            {
                if (loot.Name == "Painkillers")
                {
                    // If Next excludes its upper bound as System.Random does, only 99 passes:
                    // about 1 in 100 per item, and break stops after the first destroyed.
                    if (GameManager.Random.Next(0, 100) > 98)
                    {
                        loot.Destroy();
                        break;
                    }
                }
            }
        }
    }
}
