/*
 * Runs a periodic event that first fires 30 minutes after its start date and then every 60
 * minutes. On each trigger it may fire one outdoor trap at every accessible location that has both
 * traps and nearby zombies. After a trap fires, a diary entry is written. A survivor on a Spot,
 * Snipe or Patrol task sees the shot and reports the kills and wounds. If there is no such
 * survivor, a random survivor only hears it.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.TaskManager;
using static Tortevik.ZombieManager;

public class ZafehouseScript_OutdoorTrapEvents {
  private static float baseChanceToFire = 0.01f;
  private static float zombieChanceModifier = 1.5f;
  private static float zombieRadius = 1f;
  /// <summary>
  /// These task names decide who counts as a witness, and they must match the names checked in the
  /// entry text below.
  /// </summary>
  private static string[] reportTasks = new string[] { "Spot", "Snipe", "Patrol" };

  public static void PeriodicEvent_OutdoorTrapEvents_Initialise(ref DateTime first_trigger_date) {
    first_trigger_date = first_trigger_date.AddMinutes(30);
  }

  public static void PeriodicEvent_OutdoorTrapEvents_OnTrigger(ref System.DateTime next_trigger_date) {
    next_trigger_date = next_trigger_date.AddMinutes(60);
    foreach (Location loc in GameState.Locations.AllLocations.GetAccessible()) {
      var traps = OutdoorTrapHelper.GetTrapsAtLocation(loc);
      var zs = loc.GetZombiesInRadiusAroundLocation(zombieRadius, false);
      if (traps.Count > 0 && zs.Count() > 0) {
        // The chance grows linearly with the zombie count. For example, 4 zombies give 0.01 × 1.5
        // × 4 = 0.06, a 6% chance. At 67 or more zombies the chance is above 1, so the trap always
        // fires.
        var chance = baseChanceToFire * zombieChanceModifier * zs.Count();
        if (GameManager.Random.NextDouble() < chance) {
          Location.Room.Trap trap = traps.Random();
          var ztargs = new ZombieCollection();
          // Only the first MaximumTargets zombies in the radius are passed to the trap.
          ztargs.AddRange(zs.Take(trap.MaximumTargets));
          var result = OutdoorTrapHelper.FireOutdoorTrap(loc, trap, ztargs);
          // The trap has already fired at this point. The return ends the whole trigger, so no
          // later location is checked until the next trigger.
          if (loc.Survivors.Count() == 0) return;
          AudioManager.Play("com_6_trap_firing");
          bool seen = true;
          // Pairs each active task with its assigned survivors and keeps only the reporting tasks.
          // It then orders the pairs by a random key and takes one survivor, or null if there is
          // none.
          var surv = loc.ActiveTasks.SelectMany(t => t.AssignedSurvivors, (t, s) => new { t, s }).Where(c => reportTasks.Contains(c.t.Name)).OrderBy(c => GameManager.Random.NextDouble()).Select(c => c.s).FirstOrDefault();
          if (surv == null) {
            surv = loc.Survivors.Random();
            seen = false;
          }
          var ed = new EntryBuilder(loc);
          if (seen) {
            var entry = "While on watch, ";
            // The first task that holds the survivor sets the opening words, and the loop stops
            // there.
            foreach (Task t in loc.ActiveTasks) {
              if (t.AssignedSurvivors.Contains(surv)) {
                if (t.Name == "Snipe") { entry = "As " + surv.HeShe().ToLower() + " sniped, "; break; }
                else if (t.Name == "Spot") { entry = "While on watch, "; break; }
                else if (t.Name == "Patrol") { entry = "During " + surv.HisHer().ToLower() + " patrol, "; break; }
                else break;
              }
            }
            entry += surv.Name + " saw the " + trap.Name.ToLower() + " fire, ";
            if (result.zsKilled + result.zsWounded == 0)
              entry += "but it didn't hit any zombies. ";
            // With 2 killed and 1 wounded this gives "killing two and wounding one zombie."; with
            // 1 killed and none wounded it gives "killing one zombie. ".
            if (result.zsKilled > 0) {
              var zombie = result.zsKilled == 1 ? "zombie" : "zombies";
              entry += "killing " + Utility.ToWord(result.zsKilled).ToLower() +
                " " + (result.zsWounded > 0 ? "and " : zombie + ". ");
            }
            if (result.zsWounded > 0) {
              var zombie = result.zsWounded == 1 ? "zombie" : "zombies";
              entry += "wounding " + Utility.ToWord(result.zsWounded).ToLower() + " " + zombie + ". ";
            }
            ed.AddString(entry);
          } else {
            var entry = surv.Name + " heard a trap fire outside. ";
            if (result.zsKilled + result.zsWounded == 0)
              entry += "Doesn't sound like it hit anything. ";
            else
              entry += "Sounds like it might have hit something. ";
            ed.AddString(entry);
          }
          ed.WriteToDiary();
        }
      }
    }
  }
}
