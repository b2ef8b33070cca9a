/*
 * Each hour, every accessible location with a fence above level zero may lose fence level, with
 * both the chance and the size of the loss growing with nearby zombies. Initialise puts the first
 * run 30 minutes after the given date, and each OnTrigger sets the next run 60 minutes on.
 */
using System;
using System.Linq;
using Tortevik;

public class ZafehouseScript_FenceEvents
{
    private static int maxDegradeAmount = 10;
    private static int minDegradeAmount = 1;
    private static int zombieGroupSize = 5;

    public static void PeriodicEvent_FenceEvents_Initialise(ref DateTime first_trigger_date)
    {
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_FenceEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        next_trigger_date = next_trigger_date.AddMinutes(60);

        foreach (var loc in GameState.Locations.AllLocations.GetAccessible())
        {
            int extent = FortificationManager.GetFortificationTypeLevel(loc, FortificationManager.FortificationTypes.FENCE);
            //Only degrade if the fence exists
            if (FortificationManager.HasFence(loc) && extent > 0)
            {
                // Zombies within radius 1 are counted in groups of zombieGroupSize, rounded up, so
                // 1 to 5 zombies give 1 and 12 give 3.
                int nZombies = (int)Math.Ceiling((float)loc.GetZombiesInRadiusAroundLocation(1, false).Count() / 
                    ZafehouseScript_FenceEvents.zombieGroupSize);
                double cutoffChance = (double)extent / FortificationManager.completedFortLevel;
                //cutoffChance is: I am strong so I am safe
                //We create breaches if:
                //more zombies than this fortification's level / level of a fully fortified structure
                cutoffChance -= (double)nZombies / FortificationManager.completedFortLevel;

                // A roll above cutoffChance degrades the fence: with extent 6, 12 zombies and a
                // completedFortLevel of 10, cutoff is 0.6 - 0.3 = 0.3, so about 70% of rolls
                // degrade.
                if (GameManager.Random.NextDouble() > cutoffChance)
                {
                    // The loss is the zombie-group count passed through Clamp with
                    // minDegradeAmount and maxDegradeAmount.
                    int degradeAmount = nZombies.Clamp(ZafehouseScript_FenceEvents.minDegradeAmount, ZafehouseScript_FenceEvents.maxDegradeAmount);
                    FortificationManager.SetFortificationTypeLevel(loc, FortificationManager.FortificationTypes.FENCE, 
                        extent - degradeAmount);
                }
            }
        }
    }
}
