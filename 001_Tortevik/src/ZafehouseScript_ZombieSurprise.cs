/*
 * Runs a periodic game event in which quiet, occupied locations occasionally spring a zombie on a
 * survivor. Initialise creates the shared event tracker and sets the first trigger, and OnTrigger
 * runs on each trigger and schedules the next one an hour later. On a trigger, each survivor in a
 * qualifying location gets a random roll. An exploring survivor with a suitable room fights a
 * hidden zombie, and otherwise corpses in the location's rooms may rise and attack. CombatString
 * stages a one-zombie battle, writes narration for the diary and adds one corpse to the room,
 * while the tracker counts how often each outcome happens.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using static Tortevik.TaskManager;
using static Tortevik.ZombieManager;
using static Tortevik.ItemManager;


public class ZafehouseScript_ZombieSurprise
{
    /// <summary>
    /// This tracker is shared by all calls. It is only assigned in Initialise, and OnTrigger calls
    /// methods on it, so Initialise must run before the first trigger.
    /// </summary>
    private static EventTracker et;

    public static void PeriodicEvent_ZombieSurprise_Initialise(ref DateTime first_trigger_date)
    {
        // Each call replaces the tracker with a new object, so re-initialising starts counting
        // from a fresh tracker.
        et = new EventTracker("Event_ZombieStumble");

        // Trigger 30 minutes into the game
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    /// <summary>
    /// A location is only considered when it has survivors, no zombies and is not being breached.
    /// The next trigger is always pushed 60 minutes past the date passed in.
    /// </summary>
    public static void PeriodicEvent_ZombieSurprise_OnTrigger( ref DateTime next_trigger_date)
    {
        foreach (var loc in GameState.Locations.AllLocations)
        {
            if (loc.Survivors.Count > 0 && loc.GetZombieCount() == 0 && loc.BeingBreached() == false)
            {
                // ToList iterates over a snapshot, so changes to loc.Survivors during the loop do
                // not disturb the enumeration.
                foreach (var s in loc.Survivors.ToList())
                {
                    // Random.Next(0, 19) returns a value from 0 to 18, so each survivor has a 1 in
                    // 19 chance per trigger.
                    if (GameManager.Random.Next(0, 19) == 0)
                    {
                        var exploreTask = IsExploring(s, loc);
                        var hidingSpot = GetHidingSpot(loc);
                        // Both lookups must succeed: the survivor has to be on an ExploreLocation
                        // task here, and the location needs a room that GetHidingSpot accepts.
                        if (exploreTask != null && hidingSpot != null)
                        {
                            // search for zombies
                            var line = s.Name + " stumbled on a zombie while exploring the " + hidingSpot.Name.ToLower() + ". ";
                            line += CombatString(s, hidingSpot, loc);
                            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(line, loc,
                                                             DiaryManager.DiaryEntry.DiaryEntryPriorities.None));

                            // remove survivor
                            exploreTask.AssignedSurvivors.Remove(s);

                            // track event
                            et.IncrementEventVariable("Hidden zombies found", 1);
                            // This break leaves the survivor loop, so a location has at most one
                            // hidden-zombie encounter per trigger and the remaining survivors
                            // there get no roll.
                            break;
                        }

                        // search for 'corpses'
                        foreach (var room in loc.Rooms)
                        {
                            // This corpse search is reached only when the encounter above did not
                            // happen. Every corpse in every room gets its own roll, and the break
                            // below ends only that room's loop, so each room can produce at most
                            // one risen corpse for this survivor.
                            for (var i = 0; i < room.Corpses; ++i)
                            {
                                if (GameManager.Random.Next(0, 99) == 0 && GameManager.Random.Next(0, 1) == 0)
                                {
                                    var line2 = "One of the corpses in the " + room.Name.ToLower() + " wasn't quite dead and attacked " + s.Name + ". ";
                                    line2 += CombatString(s, room, loc, 0.5f);
                                    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(line2, loc,
                                                                     DiaryManager.DiaryEntry.DiaryEntryPriorities.None));

                                    // track event
                                    et.IncrementEventVariable("Not quite dead zombies", 1);
                                    break;
                                }
                            }
                        }
                    }
                }
            }
        }

        // Trigger in 1h again
        next_trigger_date = next_trigger_date.AddMinutes(60);
    }

    /// <summary>
    /// Returns narration text to append to a diary line. It runs the battle before building any
    /// text, because the narration reads the battle result.
    /// </summary>
    private static string CombatString(Survivor s, Location.Room room, Location loc, float zombie_modifier = 1.0f)
    {
        // spawn a zombie
        var zombies = new ZombieCollection();
        // The loop body runs once, creating a single zombie whose four constructor arguments are
        // all 1.0.
        for (var i = 0; i < 1; ++i)
        {
            var zombie_weakness = 1.0f;
            zombies.Add(new Zombie(zombie_weakness, zombie_weakness, zombie_weakness, zombie_weakness));
        }

        // fight it
        var survivors = new SurvivorCollection();
        survivors.Add(s);
        // The cause-of-death text is set on the static BattleManager before the simulation is
        // started.
        BattleManager.ImpromptuBattleCauseOfDeath = "Event | Surprised by zombie while exploring";
        var result = BattleManager.DoImpromptuBattleSimulation(survivors, zombies, loc, -1, false);
        // Cleanup runs immediately after the simulation and before the result is parsed for
        // narration and audio.
        BattleManager.CleanUpAfterImpromptuBattle(survivors);
        var narration = new BattleManager.BattleNarrativeParser(result, loc);
        CombatHelpers.PlayBattleAudio(result, narration, survivors, loc, false);

        // narrate
        var blowsonsurvivor = CombatHelpers.GetBlowsOnSurvivorFromZombies(result, s, true);
        // The text starts as null; C# string concatenation treats null as empty, so the first +=
        // yields only the appended text.
        String line = null;
        if (result.SurvivorsWon)
        {
            // survived
            var weapon = narration.GetSurvivorMostPopularWeapon(s);
            var weaponphrase = s.HeShe() + " grabbed a " + weapon.Name.ToLower() + " and";
            // For bare hands or a fist weapon the sentence is reworded, so the text never reads
            // "grabbed a bare hands".
            if (weapon.Name.ToLower() == "bare hands" || weapon.IsFistWeapon)
            {
                weaponphrase = "Using only " + s.HisHer().ToLower() + " bare hands, " + s.HeShe().ToLower();
            }
            // Index 0 means this line needs at least one killing blow by this survivor to be
            // recorded whenever the survivors win.
            line += weaponphrase + " " + CombatHelpers.AttackAdjective(weapon, false)
                + " it in the " + narration.ListKillingZombieBlowsBySurvivor(s)[0].LimbHit.ToString().ToLower() + ". ";
            // The injury clause is added only when GetBlowsOnSurvivorFromZombies returned a value.
            if (blowsonsurvivor != null)
            {
                line += s.HeShe() + " emerged from the fight with " + blowsonsurvivor.ToLower() + ". ";
            }
        }
        else
        {
            // lost
            line += s.HeShe() + " was caught off guard and perished. ";
            if (blowsonsurvivor != null)
            {
                line += "When we found " + s.HimHer().ToLower() + ", " + s.HeShe().ToLower() + " had " + blowsonsurvivor.ToLower() + ". "
                    + "At least " + s.HeShe().ToLower() + " took the zombie down with " + s.HimHer().ToLower() + ". ";
            }
        }

        // update stats
        room.Corpses += 1;

        // return narration
        return line;
    }

    /// <summary>
    /// Skips rooms whose purpose is Treat and public rooms. It returns the first remaining room
    /// that holds any item whose visibility is not Hidden, or null when no room qualifies.
    /// </summary>
    private static Location.Room GetHidingSpot(Location loc)
    {
        foreach (var room in loc.Rooms)
        {
            if (room.Purpose == Location.Room.Purposes.Treat
                || room.PrivacyLevel == Location.Room.PrivacyLevels.PublicRoom)
            {
                continue;
            }

            foreach (var item in room.Items)
            {
                if (item.CurrentVisibility != Item.ItemDistributionRule.GameItemVisibility.Hidden)
                {
                    return room;
                }
            }
        }

        return null;
    }

    /// <summary>
    /// Returns the first active task in the location named "ExploreLocation" that has this survivor
    /// assigned, or null if there is none.
    /// </summary>
    private static Task IsExploring(Survivor s, Location loc)
    {
        foreach (var task in loc.ActiveTasks)
        {
            if (task.Name == "ExploreLocation" && task.AssignedSurvivors.Contains(s))
            {
                return task;
            }
        }

        return null;
    }

    /// <summary>
    /// Collects the distinct injury names from all of this survivor's attacks against zombies in
    /// the given result. For example, bite, scratch, bite becomes the two names bite and scratch,
    /// which are joined by GetStringSeq; a single name is returned unchanged.
    /// </summary>
    public static String GetBlowsOnZombie(BattleManager.BattleResult br, Survivor s)
    {
        // simplified version, only consider during this implied battle
        var sbr = br.SurvivorBattleResults[s];
        var damages = new List<String>();
        foreach (var da in sbr.AttacksAgainstZombiesResults)
        {
            foreach (var i in da.Injuries)
            {
                // The Contains check keeps each injury name once, in the order it first appears.
                if (!damages.Contains(i.Name))
                {
                    damages.Add(i.Name);
                }
            }
        }

        if (damages.Count > 1)
        {
            // list
            return HelperFunctions.GetStringSeq(damages);
        }
        else if (damages.Count == 1)
        {
            // insert directly
            return damages[0];
        }
        else
        {
            // (needed because this could be empty and the line becomes nonsensical)
            return "<<no injuries recorded>>";
        }
    }

}
