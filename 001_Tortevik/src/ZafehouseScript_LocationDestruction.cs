using System;
using System.Linq;
using Tortevik;
using static Tortevik.GameManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using System.Collections.Generic;
using System.Text;


/*
 * ** DEMO **
 * 
 * This script takes a "candidate" location (accessible, surrounded by enough zombies for its
 * fortification level, and not too populated) and makes it inaccessible, as if zombies had
 * broken through the fortifications.
 * 
 * A diary entry is then written at a populated location; if a survivor is spotting, the entry
 * names the overrun location.
 *
 */
public class ZafehouseScript_LocationDestruction
{


    #region Parameters for what defines a candidate location 

    static int interiorMinimum = 0;

    static int maxSurvivors = 0; // This many survivors or fewer and the location is candidate.

    static int minNumberOfAccessibleLocs = 5; // Do not destroy locations unless the number of accessible ones is at least this. 

    static int minDaysBetweenDestruction = 2;

    static bool shiftSurvivorsOnDestroy = true; //allow shifting of inside survivors to meet rest requirements on destruction



    //the number of adjacent zombies required to for "invasion" based on fortification level of the location
    static Dictionary<Location.FortificationLevels, int> fortLevelMinZombies = new Dictionary<Location.FortificationLevels, int>
    {
        {Location.FortificationLevels.Fortified, 50},
        {Location.FortificationLevels.Secured, 40},
        {Location.FortificationLevels.Unsecured, 30}
    };

    
    static List<GameModes> allowedModes = new List<GameModes>
    {
        GameModes.Repair

    };

    #endregion


    /// <summary>
	/// Subscribe: Timeline - Game Events: Periodic Events: Initialise
    /// </summary>
    public static void PeriodicEvent_LocationDestruction_Initialise(ref DateTime first_trigger_date)
    {
        first_trigger_date = first_trigger_date.AddMinutes(1);

    }


    /// <summary>
	/// Subscribe: Timeline - Game Events: Periodic Events: On Trigger
    /// </summary>
    public static void PeriodicEvent_LocationDestruction_OnTrigger(ref DateTime next_trigger_date)
    {

        if (!allowedModes.Contains(GameState.GameMode))
        {
            next_trigger_date = next_trigger_date.AddYears(10);
            return;

        }
        next_trigger_date = next_trigger_date.AddDays(minDaysBetweenDestruction);


        if (getAccessible().Count < minNumberOfAccessibleLocs)
            return;

        Location destroyed = getCandidateLocs(fortLevelMinZombies, interiorMinimum, maxSurvivors).Random();

        if (destroyed != null)
        {

            destroyed.Inaccessible = true;
            // Find a random occupied location to write the diary message.
            Location diaryLocation = GameState.Locations.AllLocations.ToList().GetPopulated(1).Random();
            if (diaryLocation != null)
            {
                StringBuilder msg = new StringBuilder();
                msg.Append("Sounds like zombies have overrun a location in town. ");
                
                    // Pick a random survivor who is spotting and add their name to the diary entry.
                    Survivor spotter = GameState.Locations.AllLocations.ToList().GetSurvivorsOnActiveTask("Spot").Random();
                    if (spotter != null)
                    {
                        diaryLocation = spotter.Location; // Diary entries should be written in their own locations.
                        msg.Append(spotter.Name + " thinks it was the " + destroyed.GetNameAndAddress(true) + ". ");
                    }
                    DiaryManager.AddEntry(diaryLocation,msg.ToString());
                

                


            }


            //try shift survivors from inside
            if (shiftSurvivorsOnDestroy)
            {
                PoolHelper.ShiftSurvivors(true);
            }

        }

    }



    public static List<Location> getCandidateLocs(Dictionary<Location.FortificationLevels, int> fortLevelMinZombies, int interiorMinimum, int maxSurvivors)
    {
        List<Location> list = getInfestedLocs(fortLevelMinZombies, interiorMinimum).Intersect(getVacantLocs(maxSurvivors)).ToList();
        return list;

    }

    public static List<Location> getInfestedLocsDebug()
    {

        return getInfestedLocs(fortLevelMinZombies, interiorMinimum);

    }

    public static List<Location> getInfestedLocs(Dictionary<Location.FortificationLevels, int> fortLevelMinZombies, int interiorMinimum)
    {
        return getAccessible().Where(loc => loc.GetAdjacentZombies().Count() >= fortLevelMinZombies[loc.GetFortificationLevel()]
            ).ToList();

    }

    public static bool isDestructionPossible(Dictionary<Location.FortificationLevels, int> fortLevelMinZombies, int interiorMinimum, int maxSurvivors, int minRequired)
    {
        List<Location> candidateList = getCandidateLocs(fortLevelMinZombies, interiorMinimum, maxSurvivors);
        if (candidateList.Count() <= minRequired)
        {
            return false;
        }

        return true;
    }

    public static List<Location> getVacantLocs(int maxSurvivors)
    {
        return getAccessible().Where(loc => loc.Survivors.Count <= maxSurvivors).ToList();
    }

    public static List<Location> getAccessible()
    {
        return GameState.Locations.AllLocations.Where(loc => loc != null && !loc.Inaccessible).ToList();
    }






}
