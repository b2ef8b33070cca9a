/*
 * Fires experimental traps at random near survivors. Initialise loads the "Event_TrapEvent"
 * tracker into the static et, which FireTrap increments, so Initialise must run first. Each hourly
 * trigger shuffles the living survivors and, where a survivor's location holds traps whose names
 * start with "Experimental", may fire one and write the result to the diary. FireTrap plays a
 * sound, makes noise, may injure the survivors present and removes the fired trap.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using static Tortevik.DiaryManager;

public class ZafehouseScript_TrapEvents
{
    private static EventTracker et;

    private static string event_key_misfire = "Trap misfires";

    public static void PeriodicEvent_TrapEvents_Initialise(ref DateTime first_trigger_date)
    {
        et = Trackers.GetEventTracker("Event_TrapEvent");
        et.IncrementEventVariable(event_key_misfire, 0);
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_TrapEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        List<Survivor> survivors = new List<Survivor>();

        survivors.AddRange(GameState.Survivors.LivingSurvivors);
        GameManager.Functions.ShuffleList<Survivor>(ref survivors);

        foreach (Survivor s in survivors)
        {
            if (s.Location != null)
            {
                // Traps are gathered per survivor, so a location holding three survivors gets
                // three rolls per trigger.
                List<Location.Room.Trap> traps = GetExperimentalTraps(s.Location);
                if (traps.Count > 0)
                {
                    // If Next excludes its upper bound, only 0 passes: a 1 in 39 chance per roll.
                    if (GameManager.Random.Next(0, 39) == 0)
                    {
                        EntryBuilder eb = new EntryBuilder(s.Location);
                        eb.AddString(FireTrap(traps, s.Location));
                        eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
                    }
                }
            }
        }

        next_trigger_date = next_trigger_date.AddMinutes(60);
    }

    private static string FireTrap(List<Location.Room.Trap> traps, Location loc)
    {
        et.IncrementEventVariable(event_key_misfire, 1);

        AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.High, false, false, false);
        loc.MakeNoise(Loudness.High);
        // The list is shuffled and non-empty here, so traps[0] is a random experimental trap.
        Location.Room.Trap trap = traps[0];

        Location.Room room = null;
        // The room is needed for the message and for removal; the trap came from these rooms'
        // ActiveTraps, so room gets set.
        foreach (Location.Room r in loc.Rooms)
        {
            foreach (Location.Room.Trap ti in r.ActiveTraps)
            {
                if (ti == trap)
                {
                    room = r;
                    break;
                }
            }
        }

        string s = "The " + trap.Name.ToLower() + " in the " + room.Name.ToLower() + " fired unexpectedly. ";

        List<string> injured = new List<string>();
        // Loops over a copy, so changes CauseInjury may make to loc.Survivors do not disturb the
        // loop; each survivor has a 1 in 4 chance.
        foreach (Survivor si in loc.Survivors.ToList())
        {
            if (GameManager.Random.Next(0, 4) == 0)
            {
                injured.Add(si.Name + " suffered " + HelperFunctions.CauseInjury(si, null, "Dilemma | Killed by experimental trap").ToLower());
            }
        }

        if (injured.Count > 0)
        {
            s += HelperFunctions.GetStringSeq(injured) + ". ";
        }
        else
        {
            s += "Fortunately, no-one was injured. ";
        }

        // Removing the fired trap keeps it from firing again on a later trigger.
        room.ActiveTraps.Remove(trap);

        return (s);
    }

    private static List<Location.Room.Trap> GetExperimentalTraps(Location loc)
    {
        List<Location.Room.Trap> r = new List<Location.Room.Trap>();

        foreach (Location.Room room in loc.Rooms)
        {
            foreach (Location.Room.Trap trap in room.ActiveTraps)
            {
                if (trap.Name.StartsWith("Experimental"))
                {
                    r.Add(trap);
                }
            }
        }

        GameManager.Functions.ShuffleList<Location.Room.Trap>(ref r);
        return (r);
    }
}
