/*
 * Runs a caravan event only in Survive mode. It first fires 60 minutes in and then hourly. While
 * ZafehouseScript_Dilemma_Caravan.isHelping() is true, it may have a rejected survivor killed and
 * may clear zombies around a besieged location. Each outcome calls forceHelpState(false), but both
 * checks run in the same trigger, so both can happen at once. CheckDeadRejectedDiscovery writes
 * the follow-up entry when survivors reach a death location that PoolHelper has recorded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

public class ZafehouseScript_CaravanEvents {
    static int minutesBetweenEvents = 60;
    static float chanceToKillReject = 0.5f;
    static readonly List<Tortevik.GameManager.GameModes> allowedModes = new List<Tortevik.GameManager.GameModes>(){Tortevik.GameManager.GameModes.Survive};
    static int maxZombiesToKillIfSurrounded = 30;

    public static void PeriodicEvent_CaravanEvents_Initialise(ref DateTime first_trigger_date)
    //Called when the object is created. Allows you to override the default initial trigger date
    {
        first_trigger_date = first_trigger_date.AddMinutes(60);
    }

    public static void PeriodicEvent_CaravanEvents_OnTrigger(ref DateTime next_trigger_date)
    //Called when the object triggers
    {
        if (!allowedModes.Contains(Tortevik.GameState.GameMode))
        {
            // Outside the allowed modes the event pushes itself ten years ahead instead of
            // stopping, so it stays scheduled but never acts in practice.
            next_trigger_date = next_trigger_date.AddYears(10);
            return;
        }
        
        //Update the next_trigger_date
        next_trigger_date = next_trigger_date.AddMinutes(minutesBetweenEvents);

        //Check if should trigger effect for caravan helping
        if (!ZafehouseScript_Dilemma_Caravan.isHelping()) return;
        // NextDouble is in [0,1), so with chanceToKillReject at 0.5 about half of the triggers
        // take this branch; raising the value makes the kill rarer.
        if (Tortevik.GameManager.Random.NextDouble() > chanceToKillReject)
        {
            Tortevik.LocationManager.Location deathLoc = PoolHelper.tryAndKillRejectedSurvivor();
            Tortevik.LocationManager.Location reporterLocation = Tortevik.GameState.Locations.AllLocations.ToList().GetPopulated(1).Random();
            if (deathLoc != null && reporterLocation != null)
            {
                StringBuilder builder = new StringBuilder();
                var movingSurvivor = Tortevik.GameState.Locations.AllLocations.ToList().GetSurvivorsOnActiveTask("Spot").Random();
                if (movingSurvivor != null)
                {
                    // A survivor on the Spot task, if there is one, replaces the random reporter
                    // location and is the only case where the entry names the death location.
                    reporterLocation = movingSurvivor.Location;
                    builder.Append(movingSurvivor.Name + " says " + movingSurvivor.HeShe().ToLower() + " heard some gunshots in the distance. ");
                    builder.Append(movingSurvivor.HeShe() + " thinks " + movingSurvivor.HeShe().ToLower() + " saw movement near the " + deathLoc.GetNameAndAddress() + ". ");
                }
                else
                {
                    movingSurvivor = reporterLocation.Survivors.Random();
                    builder.Append(movingSurvivor.Name + " says " + movingSurvivor.HeShe().ToLower() + " heard some gunshots in the distance. ");
                }
                Tortevik.DiaryManager.AddEntry(reporterLocation, builder.ToString());
            }
            // Help ends whenever a death location came back, whether or not a diary entry could be
            // written.
            if (deathLoc != null) ZafehouseScript_Dilemma_Caravan.forceHelpState(false);
        }
        
        // Candidates have survivors, no zombies inside and no breach, and are either surrounded or
        // have more than 30 adjacent zombies; one is chosen at random.
        var loc = Tortevik.GameState.Locations.AllLocations.ToList().Shuffled().Where(location => location.Survivors.Count > 0 && location.GetZombieCount() == 0 && !location.BeingBreached() && (location.IsSurrounded() || location.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.All).Count > maxZombiesToKillIfSurrounded)).Random();
        if (loc != null)
        {
            IEnumerable<Tortevik.ZombieManager.Zombie> zs = loc.GetZombiesInRadiusAroundLocation(1f, false).Take(maxZombiesToKillIfSurrounded);
            // At most 30 zombies within radius 1 are first copied into a list, and then each one
            // is killed.
            zs.ToList().ForEach(z => z.Kill());
            Tortevik.AudioManager.QueuePlay("carskid");
            Tortevik.AudioManager.QueuePlay("gunfire", 3750, Tortevik.AudioManager.VolumeLevels.Low);
            Tortevik.DiaryManager.AddEntry(loc, "The caravan came back, but this time they didn't ask for anything. Instead, they wiped out dozens of zombies. Let's hope the noise doesn't attract more. ");
            ZafehouseScript_Dilemma_Caravan.forceHelpState(false);
        }
    }


    public static void CheckDeadRejectedDiscovery(Tortevik.LocationManager.Location loc, Tortevik.SurvivorManager.SurvivorCollection ss)
    {
        if (PoolHelper.GetRejectedDeathLocations().ContainsKey(loc))
        {
            string rejectName = PoolHelper.GetRejectedDeathLocations()[loc];
            
            StringBuilder builder = new StringBuilder();
            builder.Append(ss.ToString() + " found " + rejectName + "'s body at the " + loc.Name.ToLower() + ". ");
            builder.Append("It was riddled with gunshot wounds. ");
            builder.Append("\n\nThere was a note pinned to the body. It said \"We found this person following you. Looked like they were up to no good. Consider this a gift. We've repaid our debt.\" ");
            Tortevik.DiaryManager.AddEntry(loc, builder.ToString());
            // The record is cleared by the reject's name, not the location, after the entry is
            // written.
            PoolHelper.removeRejectedSurvivorDeath(rejectName);
        }
    }
}
