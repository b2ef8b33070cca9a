/*
 * Decides what happens when a group of survivors reaches a destination, and returns the room they
 * should occupy, or null when they do not end up inside. Two destinations kept in
 * GameState.Globals hand the arrival to a named dilemma, after any other move groups headed to the
 * same place have been folded into the arriving group. For every other destination, arrival events
 * fire and movement counters are touched first. An inaccessible destination then sends the group
 * elsewhere, and otherwise the raid action chooses one of three flows: spot rolls for an
 * investigation, a breach made of approach fights and an entry-room clearing fight, or an assault
 * that snipes, fights in close combat and shoots through windows. Each flow writes its story
 * through an EntryBuilder or DiaryManager, and moves items between survivors and the shared
 * itemPool.
 */
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.GameManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.ItemManager;
using static Tortevik.ZombieManager;
using static Tortevik.SurvivorManager;
using static Tortevik.BattleManager;
using static Tortevik.DiaryManager;
using static Tortevik.MapManager;
using static Tortevik.AudioManager;
using static Tortevik.TaskManager;

using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text;
using System.Linq;

public partial class CoreFunctions
{
    /// <summary>
    /// Returns the room the arriving group moves into, or null. Null comes back whenever the group
    /// stays outside, is redirected, dies, or is waiting on a dilemma. raidAction picks the flow.
    /// returning and originalRaidAction are read only by the Breach flow, to word a return trip,
    /// and entryCell is read only by the Assault flow, as the place where zombies leaving the
    /// building are put. itemPool is changed in place: weapons and ammunition are taken from it,
    /// and leftover survivor items are added back to it.
    /// </summary>
    public static Location.Room ProcessSurvivorsArrivingAtLocation(SurvivorCollection arrivingSurvivors, Location origin, Location destination, RaidActions raidAction, ItemCollection itemPool, TownBit entryCell, bool returning, RaidActions originalRaidAction)
    {
        // Each Globals entry is cast to Location, so it must hold a Location or null. The null
        // test comes first, so a destination is never matched against an unset special location.
        if ((Location)GameState.Globals["Believers_Location"] != null && destination == (Location)GameState.Globals["Believers_Location"])
        {

            // Built from the survivors who actually arrived, before the loop below appends the
            // lagging groups to arrivingSurvivors. It is handed to the dilemma as "first_ss",
            // apart from the merged "arriving_ss".
            SurvivorCollection firstSurvivors = new SurvivorCollection(arrivingSurvivors);
            List<SurvivorGroup> otherGroups = new List<SurvivorGroup>();
            SurvivorGroup firstGroup = null;
            // Both inner branches break, so only the first survivor of each group heading here is
            // looked at, and groups with no survivors are skipped. The first group whose lead
            // survivor is among the arrivals becomes firstGroup. Every other group ending here,
            // including a later one led by an arrival, goes into otherGroups. Example: groups A
            // (led by an arrival), B and C all end here, so firstGroup is A and otherGroups is [B,
            // C].
            foreach (SurvivorGroup group in SurvivorManager.SurvivorMoveGroups)
            {
                if (group.EndLocation == destination)
                {
                    foreach (Survivor survivor in group.Survivors)
                    {
                        if (firstGroup == null && arrivingSurvivors.Contains(survivor))
                        {
                            firstGroup = group;
                            break;
                        }
                        else
                        {
                            otherGroups.Add(group);
                            break;
                        }
                    }
                }
            }
            SurvivorCollection laggingSurvivors = new SurvivorCollection();
            // Folds each lagging group into the first group. Its survivors join both
            // arrivingSurvivors and laggingSurvivors, the group is flagged for removal, and its
            // survivors and items are appended to firstGroup before being cleared. The AddRange
            // calls must run before the Clear calls, or nothing would be carried over. This relies
            // on firstGroup having been found whenever otherGroups holds any group.
            foreach (SurvivorGroup group in otherGroups)
            {
                arrivingSurvivors.AddRange(group.Survivors);
                laggingSurvivors.AddRange(group.Survivors);
                group.MarkForRemoval = true;
                firstGroup.Survivors.AddRange(group.Survivors);
                firstGroup.ItemPool.AddRange(group.ItemPool);
                group.Survivors.Clear();
                group.ItemPool.Clear();
            }
            // These string keys are what the dilemma receives. "items" is the itemPool passed in
            // by the caller, and "lagging_ss" holds only the survivors who were merged in.
            Dictionary<string, Object> parameters = new Dictionary<string, Object>() {
          {"items", itemPool},
          {"arriving_ss", arrivingSurvivors},
          {"origin_loc", origin},
          {"first_ss", firstSurvivors},
          {"lagging_ss", laggingSurvivors},
        };
            // The dilemma runs first, and the two Believers flags are read afterwards, so the
            // outcome depends on what the dilemma left in Globals. Both entries are cast to bool
            // and must hold bools. If either flag is set, the group is returning or has left and
            // takes no room. Otherwise it is placed in a room from GetRandomRoom(true).
            EventsManager.StartDilemma("Believers", destination, parameters);
            if ((bool)GameState.Globals["Believers_SurvivorsReturning"] || (bool)GameState.Globals["Believers_SurvivorsLeft"])
            {
                return null;
            }
            return destination.GetRandomRoom(true);
        }
        else if ((Location)GameState.Globals["Outpost_Location"] != null && destination == (Location)GameState.Globals["Outpost_Location"])
        {

            // Same merge and dilemma flow as the Believers branch, for the location stored under
            // "Outpost_Location". The dilemma name and the two flags it reads are the Outpost
            // ones.
            SurvivorCollection firstSurvivors = new SurvivorCollection(arrivingSurvivors);
            List<SurvivorGroup> otherGroups = new List<SurvivorGroup>();
            SurvivorGroup firstGroup = null;
            foreach (SurvivorGroup group in SurvivorManager.SurvivorMoveGroups)
            {
                if (group.EndLocation == destination)
                {
                    foreach (Survivor survivor in group.Survivors)
                    {
                        if (firstGroup == null && arrivingSurvivors.Contains(survivor))
                        {
                            firstGroup = group;
                            break;
                        }
                        else
                        {
                            otherGroups.Add(group);
                            break;
                        }
                    }
                }
            }
            SurvivorCollection laggingSurvivors = new SurvivorCollection();
            foreach (SurvivorGroup group in otherGroups)
            {
                arrivingSurvivors.AddRange(group.Survivors);
                laggingSurvivors.AddRange(group.Survivors);
                group.MarkForRemoval = true;
                firstGroup.Survivors.AddRange(group.Survivors);
                firstGroup.ItemPool.AddRange(group.ItemPool);
                group.Survivors.Clear();
                group.ItemPool.Clear();
            }
            Dictionary<string, Object> parameters = new Dictionary<string, Object>() {
          {"items", itemPool},
          {"arriving_ss", arrivingSurvivors},
          {"origin_loc", origin},
          {"first_ss", firstSurvivors},
          {"lagging_ss", laggingSurvivors},
        };
            EventsManager.StartDilemma("Outpost", destination, parameters);
            if ((bool)GameState.Globals["Outpost_SurvivorsReturning"] || (bool)GameState.Globals["Outpost_SurvivorsLeft"])
            {
                return null;
            }
            return destination.GetRandomRoom(true);
        }
        else
        {

            // Arrival events fire before the inaccessibility check and before any raid action.
            // They run even for a group that is about to be turned away.
            RescueItemHelpers.FireGameStateEventsOnArrival(destination, arrivingSurvivors, itemPool);

            // Counter names used by the movement tracker. The three location counters are
            // incremented by zero here, so they are touched on every ordinary arrival, while only
            // the matching raid case below adds 1 to one of them and to the per-survivor counter.
            EventTracker eventTracker = Trackers.GetEventTracker("Event_MovementEvents");
            string kInvestigationsLocationVar = "Locations investigated";
            string kCombatInvestigationsSurvivorVar = "Most investigations";
            string kAssaultsLocationVar = "Locations assaulted";
            string kAssaultSurvivorVar = "Most assaults";
            string kBreachesLocationVar = "Locations breached";
            string kBreachSurvivorVar = "Most breaches";
            eventTracker.IncrementEventVariable(kInvestigationsLocationVar, 0);
            eventTracker.IncrementEventVariable(kAssaultsLocationVar, 0);
            eventTracker.IncrementEventVariable(kBreachesLocationVar, 0);
            // Occupation bonuses for the destination are applied before any flow. The three flows
            // below all run with them in place.
            CombatHelpers.ApplyLocationOccupationCombatBonuses(destination, arrivingSurvivors);

            // This builder collects the diary text for the inaccessible, Investigate and Assault
            // paths. The Breach path writes through its own builder.
            EntryBuilder eb = new EntryBuilder(destination);

            // An inaccessible destination always ends in a Low priority diary entry and a null
            // room. The group never enters, whatever the raid action.
            if (destination.Inaccessible)
            {
                string action = "arrived at";
                if (returning)
                {
                    action = "returned to";
                }
                eb.AddString(arrivingSurvivors.ToString() + " " + action + " the " + destination.Name.ToLower() + " at " + destination.Address + ", only to discover it was completely inaccessible... and likely to stay that way. ");
                // The origin counts as too dangerous when its zombie count is above twice the
                // group size. Example: three survivors give a limit of 6, so an origin holding 7
                // zombies is rejected, while one holding 6 is still a place they can go back to.
                int safetyLimit = (arrivingSurvivors.Count * 2);
                int originCount = origin.GetZombieCount();
                bool returnToOrigin = false;
                string noMoveString = "";
                // Three cases. An inaccessible origin, or an origin over the safety limit, sets
                // returnToOrigin, which triggers the search for another location below. Only the
                // third case leaves the flag false; the text then says they head back to the
                // origin, and no new location is set here.
                if (origin.Inaccessible)
                {
                    returnToOrigin = true;
                    noMoveString = "Unfortunately, previous events made it impossible for " + arrivingSurvivors.HimHerThem().ToLower() + " to head back to the " + origin.Name.ToLower() + ". ";
                }
                else if (originCount > safetyLimit)
                {
                    returnToOrigin = true;
                    noMoveString = arrivingSurvivors.HeSheThey() + " considered going back to the " + origin.Name.ToLower() + ", but felt it was too dangerous. ";
                }
                else
                {
                    noMoveString = "There wasn't much else for " + arrivingSurvivors.ToString() + " to do but make " + arrivingSurvivors.HisHerTheir().ToLower() + " back to the " + origin.Name.ToLower() + ". ";
                }
                Location newLocation = null;

                if (returnToOrigin)
                {
                    // The search starts from the destination and takes the survivors into account.
                    // Its result is used at once for Name and Address, so a location has to be
                    // found here.
                    newLocation = LocationManager.FindValidClosestAndSafestLocation(destination, arrivingSurvivors);

                    noMoveString += ("Instead, " + arrivingSurvivors.HeSheThey().ToLower() + " decided to take " + arrivingSurvivors.HisHerTheir().ToLower() + " chances with the " + newLocation.Name.ToLower() + " at " + newLocation.Address + ". ");
                    // The distance category is the LocationManager value current after the search.
                    // It only picks the travel-time sentence, and an unmatched category adds none.
                    if (LocationManager.ValidAndSafeLocationDistance == LocationManager.LocationSearchDistance.Neighbour)
                    {
                        noMoveString += "It's close by so " + arrivingSurvivors.ToString() + " should get there within the hour. ";

                    }
                    else if (LocationManager.ValidAndSafeLocationDistance == LocationManager.LocationSearchDistance.Near)
                    {
                        noMoveString += "Getting there should take an hour or two. ";

                    }
                    else if (LocationManager.ValidAndSafeLocationDistance == LocationManager.LocationSearchDistance.Far)
                    {
                        noMoveString += "The place is a fair hike; it'll be several hours before " + arrivingSurvivors.ToString() + " arrive. ";
                    }
                    // Points the current move group at the chosen location. This happens only in
                    // the two cases that set returnToOrigin.
                    LocationManager.SetNewLocationForCurrentMoveGroup( newLocation );
                }
                if (noMoveString.Length > 0)
                {
                    eb.AddString(noMoveString);
                }
                eb.WriteToDiary( DiaryEntry.DiaryEntryPriorities.Low );
                return null;
            }

            switch (raidAction)
            {
                // **************************************** Investigate
                case RaidActions.Investigate:
                    // The investigation counter for the location goes up by one, and each arriving
                    // survivor adds one to the per-survivor counter.
                    eventTracker.IncrementEventVariable(kInvestigationsLocationVar, 1);
                    foreach (Survivor survivor in arrivingSurvivors)
                    {
                        eventTracker.IncrementSurvivorEventVariable(kCombatInvestigationsSurvivorVar, survivor, 1);
                    }
                    // if the building isn't surrounded and there are survivors already here, just return to the first room
                    if (destination.Survivors.Count > 0 && !destination.IsSurrounded())
                    {
                        // The group moves straight into the first room without any scouting. This
                        // branch also skips the tracker-free narrative and the experience changes
                        // below.
                        return destination.Rooms[0];
                    }
                    int numZombiesSpotted = 0;
                    // Spot and Patrol tasks are taken from TaskDatabase, and all arrivals are
                    // assigned to both. Their calculators below are built from these tasks.
                    Task spotTask = TaskManager.TaskDatabase["Spot"].Clone();
                    Task patrolTask = TaskManager.TaskDatabase["Patrol"].Clone();

                    spotTask.AssignedSurvivors.AddRange(arrivingSurvivors);
                    patrolTask.AssignedSurvivors.AddRange(arrivingSurvivors);
                    ItemCollection usedTools = new ItemCollection();

                    // SpotBonus tools are drawn from itemPool for each survivor. Any tool actually
                    // equipped is recorded in usedTools for the narrative. Equipping has to happen
                    // before the rolls, so AddSurvivorToolBonus can see the tools, and Finish is
                    // called only after all inside rolls are done.
                    Equipper toolEquipper = new Equipper(itemPool, Item.GameItemTypes.Tool, "SpotBonus", false);
                    foreach (Survivor s in arrivingSurvivors)
                    {
                        if (toolEquipper.Equip(s))
                        {
                            usedTools.Add(toolEquipper.GetEquippedItemForSurvivor(s));
                        }
                    }
                    // totalScoutingRolls counts successful sightings, both outside and inside.
                    // failedScoutingRolls counts outside zombies that no survivor managed to spot.
                    int totalScoutingRolls = 0;
                    int failedScoutingRolls = 0;
                    // Each unspotted zombie outside gets, for each survivor in turn, a Spot roll
                    // that includes the tool bonus and then a Patrol roll without it. The first
                    // success marks the zombie, counts it and stops the inner loop. Example: with
                    // 2 survivors and 3 unspotted zombies, if only the second survivor's Patrol
                    // roll succeeds on the first zombie and the others all fail, numZombiesSpotted
                    // is 1 and failedScoutingRolls is 2.
                    foreach (Zombie z in destination.GetAdjacentZombies(Location.ZombieFilters.Unspotted))
                    {
                        foreach (Survivor s in arrivingSurvivors)
                        {
                            TaskCalculator scoutCalculator = new TaskCalculator(spotTask, 50, 95, 1);
                            scoutCalculator.MoveTask = "Investigate";
                            scoutCalculator.AddSurvivorEffectivenessBonus(s, 0f);
                            scoutCalculator.AddSurvivorToolBonus(s, "SpotBonus", 1f);
                            // because it's a distance exploration and the investigating survivors may not be pro foragers
                            scoutCalculator.AddRelationshipPenalty(0.5f);
                            if (scoutCalculator.Roll())
                            {
                                z.Spotted = true;
                                numZombiesSpotted++;
                                totalScoutingRolls++;
                                break;
                            }
                            TaskCalculator patrolCalculator = new TaskCalculator(patrolTask, 50, 95, 1);
                            patrolCalculator.MoveTask = "Investigate";
                            patrolCalculator.AddSurvivorEffectivenessBonus(s, 0f);
                            patrolCalculator.AddRelationshipPenalty(0.5f);
                            if (patrolCalculator.Roll())
                            {
                                z.Spotted = true;
                                numZombiesSpotted++;
                                totalScoutingRolls++;
                                break;
                            }
                        }
                        // A spotted zombie skips the failure count. The count only goes up after
                        // every survivor has failed both rolls.
                        if (z.Spotted)
                        {
                            continue;
                        }
                        failedScoutingRolls++;
                    }
                    // gString starts as null, but C# string concatenation treats null as empty, so
                    // the first += simply gives the opening sentence.
                    string gString = null;
                    gString += arrivingSurvivors.ToString() + " scouted around the perimeter of the " + destination.Name.ToLower() + ". ";
                    if (usedTools.Count > 0)
                    {
                        // With tools, the pronoun is lower-cased to follow "Using ...,". Without
                        // tools it starts the sentence, so its own capitalisation is kept.
                        gString += "Using " + usedTools.ToGroupedString().ToLower() + ", " + arrivingSurvivors.HeSheThey().ToLower();
                    }
                    else
                    {
                        gString += arrivingSurvivors.HeSheThey();
                    }
                    gString += " counted " + Utility.ToWord(numZombiesSpotted).ToLower() + " " + HelperFunctions.NounToPlural(numZombiesSpotted, "zombie", "zombies") + " outside. ";
                    // Inside counting only runs when the destination holds zombies. Otherwise all
                    // three trackers stay at zero and null.
                    int totalZombiesInside = 0;
                    int totalMostInSingleRoom = 0;
                    Location.Room roomWithMostZombies = null;
                    if (destination.GetZombieCount() > 0)
                    {
                        List<Location.Room> roomsInRandomOrder = new List<Location.Room>(destination.Rooms);
                        Functions.ShuffleList<Location.Room>(ref roomsInRandomOrder);

                        // For every zombie in a room, survivors roll in order until one succeeds.
                        // The flag is declared per zombie, so each zombie is counted at most once
                        // and later survivors do not roll for it. The room with the highest seen
                        // count is remembered, and because the test is strictly greater, a tie
                        // keeps the earlier room.
                        foreach (Location.Room room in destination.Rooms)
                        {
                            int zombiesInsideThisRoom = 0;
                            foreach (Zombie zombie in room.Zombies)
                            {
                                bool detectedInThisRoom = false;
                                foreach (Survivor s in arrivingSurvivors)
                                {
                                    if (!detectedInThisRoom)
                                    {
                                        TaskCalculator scoutCalculator = new TaskCalculator(spotTask, 50, 95, 1);
                                        scoutCalculator.MoveTask = "Investigate";
                                        scoutCalculator.AddSurvivorEffectivenessBonus(s, 0f);
                                        scoutCalculator.AddSurvivorToolBonus(s, "SpotBonus", 1f);
                                        // because the survivor is patrolling a remote location and may not be augmented by pro foragers
                                        scoutCalculator.AddRelationshipPenalty(0.5f);
                                        if (scoutCalculator.Roll())
                                        {
                                            detectedInThisRoom = true;
                                            zombiesInsideThisRoom += 1;
                                            totalZombiesInside++;
                                            totalScoutingRolls++;
                                        }
                                    }
                                }
                            }
                            if (zombiesInsideThisRoom > totalMostInSingleRoom) {
                                roomWithMostZombies = room;
                                totalMostInSingleRoom = zombiesInsideThisRoom;
                            }
                        }
                        // Debug output of successful sightings against the true zombie count at
                        // the destination.
                        InternalExtensions.StringToConsole("Spot check: " + totalScoutingRolls.ToString() + "/" + destination.GetZombieCount());
                    }
                    toolEquipper.Finish();
                    // Records how many zombies the group saw inside, not how many are there.
                    // Assault window shooting can overwrite this later.
                    destination.LastInsideZombiesCount = totalZombiesInside;

                    // The observer is the survivor with the highest Acumen.Full at 7 or more. The
                    // threshold rises to each match, and the test is >=, so on a tie the later
                    // survivor wins. Example: acumen values 8, 9 and 9 pick the third survivor.
                    // With no one at 7 or above, it stays null.
                    Survivor observationSurvivor = null;
                    int highAcumen = 7;
                      foreach( Survivor s in arrivingSurvivors ) {
                          if( s.Statistics.Acumen.Full >= highAcumen ) {
                              observationSurvivor = s;
                              highAcumen = s.Statistics.Acumen.Full;
                          }
                      }
                    // Narrative cases in order: zombies present but none seen; more than 10 seen
                    // with one room holding more than half, rounded up; some seen; and an empty
                    // building. Example: 12 seen gives a half of 6, so the busiest room needs 7 or
                    // more to be named.
                    if (destination.GetZombieCount() > 0 && totalZombiesInside == 0)
                    {
                        if ( observationSurvivor != null ) {
                            if ( arrivingSurvivors.Count > 1 ) {
                                gString += observationSurvivor.Name;
                            } else {
                                gString += observationSurvivor.HeShe();
                            }
                            gString += " heard zombies inside, but did not spot any though the windows. ";
                        } else {
                            gString += arrivingSurvivors.HeSheThey() + " looked through windows but did not spot any inside. ";
                        }
                    }
                    else if (destination.GetZombieCount() > 0 && totalZombiesInside > 10 && totalMostInSingleRoom > (int)Math.Ceiling(totalZombiesInside / 2.0f) && roomWithMostZombies != null )
                    {
                        gString += "Peering through windows, " + arrivingSurvivors.HeSheThey().ToLower() + " saw " + HelperFunctions.NounToPluralWithCount(totalZombiesInside, "zombie", "zombies").ToLower() + " inside. Most zombies were in the " + roomWithMostZombies.Name.ToLower() + ". ";
                    }
                    else if (destination.GetZombieCount() > 0 && totalZombiesInside > 0)
                    {
                        gString += "Peering through windows, " + arrivingSurvivors.HeSheThey().ToLower() + " saw " + HelperFunctions.NounToPluralWithCount(totalZombiesInside, "zombie", "zombies").ToLower() + " inside. ";
                    }
                    else if (destination.GetZombieCount() == 0)
                    {
                        gString += arrivingSurvivors.HeSheThey() + " peered through windows but did not see any zombies inside. ";
                        if ( observationSurvivor != null ) {
                            gString += observationSurvivor.Name + " thinks the place is empty. ";
                        }
                    }

                    // Mood only changes for groups of more than one. More failures than half of
                    // the successes counted leads to bickering and negative experience. Example: 3
                    // sightings and 2 outside failures give 0.67, so they bicker. A flawless run
                    // needs more than 5 sightings and no failures to earn positive experience.
                    if ( arrivingSurvivors.Count > 1 ) {

                        if ( (float) failedScoutingRolls / (float)totalScoutingRolls > 0.50f ) {
                            gString += "\n\n" + arrivingSurvivors.ToString() + " felt they could have done a better job scouting the location. They've been bickering ever since. ";
                            arrivingSurvivors.ApplyNegativeExperience( 1.0f, null );
                        } else if ( totalScoutingRolls > 5 && (float) failedScoutingRolls / (float)totalScoutingRolls == 0.0f ) {
                            gString += "\n\n" + arrivingSurvivors.ToString() + " are happy after the successful scouting run. ";
                            arrivingSurvivors.ApplyPositiveExperience( 1.0f, null );
                        }

                    }

                    // An investigation never moves the group inside. It always ends with a Low
                    // priority entry and a null room.
                    eb.AddString(gString);
                    eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);
                    return null;

                // **************************************** Breach
                case RaidActions.Breach:

                    // The breach counter for the location goes up by one, and each arriving
                    // survivor adds one to the per-survivor counter.
                    eventTracker.IncrementEventVariable(kBreachesLocationVar, 1);
                    foreach (Survivor survivor in arrivingSurvivors)
                    {
                        eventTracker.IncrementSurvivorEventVariable(kBreachSurvivorVar, survivor, 1);
                    }

                    // if the returning survivors found the location clear, just return them to the same place
                    if (returning && destination.GetZombieCount() == 0)
                    {
                        // A returning group that finds the destination empty gets a short return
                        // entry and goes straight into the first room. The wording follows
                        // originalRaidAction, and origin here is the place they are coming back
                        // from. Any other originalRaidAction adds nothing after the names.
                        string arrivingString = arrivingSurvivors.ToString();
                        string thisString = "";
                        if (arrivingSurvivors.Count == 1)
                        {
                            // A single survivor uses their own possessive. Groups use "their".
                            thisString = arrivingSurvivors[0].HisHer().ToLower();
                        }
                        else
                        {
                            thisString = "their";
                        }
                        if (originalRaidAction == RaidActions.Investigate)
                        {
                            arrivingString += " returned from " + thisString + " recon of the " + origin.Name.ToLower() + " at " + origin.Address + ".";
                        }
                        else if (originalRaidAction == RaidActions.Assault)
                        {
                            arrivingString += " returned from " + thisString + " assault on the " + origin.Name.ToLower() + " at " + origin.Address + ".";
                        }
                        else if (originalRaidAction == RaidActions.Breach)
                        {
                            arrivingString += " returned from " + thisString + " failed breaching attempt on the " + origin.Name.ToLower() + " at " + origin.Address + ".";
                        }
                        DiaryManager.AddEntry(destination, arrivingString);
                        return destination.Rooms[0];
                    }

                    // find out if the destination is secured
                    if (destination.Survivors.Count == 0 && destination.GetZombieCount() == 0 && destination.IsSecured)
                    {
                        // Free entry needs all three conditions: no survivors already there, no
                        // zombies, and the secured flag.
                        string lString = "Getting safely inside the " + destination.Name.ToLower() + " at " + destination.Address + " was not a problem for " + arrivingSurvivors.ToString() + ", thanks to previous efforts to secure it.";
                        DiaryManager.AddEntry(destination, lString);
                        return destination.Rooms[0];
                    }

                    // if there are other survivors at the destination, just return to the first room and come in
                    if (destination.Survivors.Count > 0)
                    {
                        // Survivors already inside always let the group in. The diary line is only
                        // written when zombies are inside or next to the building.
                        if (destination.GetZombieCount() > 0 || destination.GetAdjacentZombies(Location.ZombieFilters.All).Count > 0)
                        {
                            DiaryManager.AddEntry(destination, destination.Survivors.ToString(), " waited for the right moment and let " + arrivingSurvivors.ToString() + " inside.");
                        }

                        return destination.Rooms[0];
                    }

                    // if there are zombies inside, we have to go in blind and do a battle
                    Item highestScoringBreachTool = null;
                    // Candidate breach tools are items with ToolProperties whose BuildingBonus or
                    // DemolitionBonus is positive, scored by the sum of the two. The collection's
                    // FirstItem, under its default sort, becomes the breach tool. An empty pool or
                    // no qualifying tool leaves it null.
                    if (arrivingSurvivors.Count > 0 && itemPool.Count > 0)
                    {
                        ScoreCollection<Item> usableBreachingTools = new ScoreCollection<Item>();
                        foreach (Item item in itemPool)
                        {
                            Item.ToolProperties toolProperties = item.GetProperty<Item.ToolProperties>();
                            if (toolProperties != null)
                            {
                                if (toolProperties.BuildingBonus > 0 || toolProperties.DemolitionBonus > 0)
                                {
                                    usableBreachingTools.Add(item, toolProperties.BuildingBonus + toolProperties.DemolitionBonus);
                                }
                            }
                        }
                        if (usableBreachingTools.Count > 0)
                        {
                            highestScoringBreachTool = usableBreachingTools.FirstItem;
                        }
                    }

                    EntryBuilder eb_breach = new EntryBuilder(destination);

                    // Adjacent cells are scored by their "Zombies.Count" value. The attempt loop
                    // below pulls cells from either end of this collection.
                    ScoreCollection<TownBit> adjacentCellsScored = new ScoreCollection<TownBit>(destination.Building.AdjacentTownBits, "Zombies.Count");
                    List<TownBit> spawningCellsWithZombies = new List<TownBit>();

                    // Integer division by the number of entrances, so the destination needs at
                    // least one entrance here. Example: 8 adjacent cells and 2 entrances give 2 +
                    // 4 = 6 attempts. 3 cells and 4 entrances give 0, which is raised to 1, for 3
                    // attempts.
                    int breachAttempts = 2 + Math.Max(1, adjacentCellsScored.Count / destination.Entrances.Count);
                    string breachIntro = arrivingSurvivors.ToString() + " approached the " + destination.Name.ToLower() + " with the intention of breaking in. ";
                    Location.Entrance breachEntrance = null;
                    // Only entrances whose room can hold the whole group are scored: half a point
                    // per zombie in the room plus the room's capacity. Example: a room with 4
                    // zombies and capacity 6 scores 8. With the Descending sort, FirstItem is the
                    // highest-scoring entrance.
                    ScoreCollection<Location.Entrance> unguardedEntrances = new ScoreCollection<Location.Entrance>();
                    unguardedEntrances.SortMode = GameManager.Collections.SortModes.Descending;

                    foreach (Location.Entrance e in destination.Entrances)
                    {
                        Location.Room targetRoom = e.LeadsToRoom;
                        if (targetRoom.CanFitInRoom(arrivingSurvivors.Count))
                        {
                            float entranceScore = 0;
                            entranceScore += targetRoom.Zombies.Count * 0.5f;
                            entranceScore += targetRoom.Capacity;
                            unguardedEntrances.Add(e, entranceScore);
                        }
                    }

                    // When no entry room can hold the group, the breach ends with a diary note and
                    // a null room. No fights happen.
                    if (unguardedEntrances.Count == 0)
                    {
                        eb_breach.AddString("Unfortunately, the " + destination.Name.ToLower() + " was crawling with zombies. There was no way " + arrivingSurvivors.ToString() + " could get inside.");
                        eb_breach.AddString("An assault would help reduce their numbers and hopefully create an opening.");
                        eb_breach.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);
                        return null;
                    }
                    breachEntrance = unguardedEntrances.FirstItem;

                    // The intro wording follows the attempt count: 4 or fewer is easy, 8 or fewer
                    // takes some time, and anything above that takes a very long time.
                    if (breachAttempts <= 4)
                    {
                        breachIntro += "It was an easy place to get access to, so " + arrivingSurvivors.HeSheThey().ToLower() + " didn't have to spend much time finding a way inside.";
                    }
                    else if (breachAttempts <= 8)
                    {
                        breachIntro += arrivingSurvivors.HeSheThey() + " had to spend some time trying to find a way in, increasing the risk of a confrontation.";
                    }
                    else
                    {
                        breachIntro += "It was a difficult place to get into with few accessible entrances, so " + arrivingSurvivors.HeSheThey().ToLower() + " had to spend a very long time finding a good entry point.";
                    }

                    eb_breach.AddString(breachIntro);

                    // A Spot task and SpotBonus tools are set up for the cell-picking rolls. The
                    // tools are released with Finish before the weapons are handed out.
                    Task spotTaskBreach = TaskManager.TaskDatabase["Spot"].Clone();
                    spotTaskBreach.AssignedSurvivors.AddRange(arrivingSurvivors);

                    Equipper spotBonusToolBreach = new Equipper(itemPool, Item.GameItemTypes.Tool, "SpotBonus", false);

                    foreach (Survivor s in arrivingSurvivors)
                    {
                        spotBonusToolBreach.Equip(s);
                    }
                    int totalBreachesMade = 0;
                    // Each attempt, while cells remain, lets survivors roll in order. The first
                    // success takes the cell at the end of the scored list. If everyone fails, the
                    // cell at the start is taken. Either way the cell is removed and added to
                    // spawningCellsWithZombies, the list of cells whose zombies are fought on
                    // approach. So the attempt count caps how many cells are fought, and the rolls
                    // decide which end of the ordering supplies each one.
                    for (int i = 0; i < breachAttempts && adjacentCellsScored.Count > 0; i++)
                    {
                        TownBit lowestZombieBit = null;
                        foreach (Survivor s in arrivingSurvivors)
                        {
                            TaskCalculator calculator = new TaskCalculator(spotTaskBreach, 80, 95, 1);
                            calculator.MoveTask = "Breach";
                            calculator.AddSurvivorEffectivenessBonus(s, 0f);
                            calculator.AddSurvivorToolBonus(s, "SpotBonus", 1f);
                            // because the survivor is patrolling a remote location and may not be augmented by pro foragers
                            calculator.AddRelationshipPenalty(0.5f);
                            if (calculator.Roll())
                            {
                                lowestZombieBit = adjacentCellsScored.LastItem;
                                adjacentCellsScored.RemoveAt(adjacentCellsScored.Count - 1);
                                totalBreachesMade++;
                                break;
                            }
                        }
                        // if no one succeeded just pick the first one
                        if (lowestZombieBit == null)
                        {
                            lowestZombieBit = adjacentCellsScored.FirstItem;
                            adjacentCellsScored.RemoveAt(0);
                            totalBreachesMade--;
                        }
                        spawningCellsWithZombies.Add(lowestZombieBit);
                    }
                    spotBonusToolBreach.Finish();
                    // Survivors pick near-range weapons in best-combatant order. Any real weapon,
                    // meaning not a fist and not temporary, is removed from itemPool, so the next
                    // survivor cannot take the same item.
                    SurvivorCollection sOrderedByCombat = BattleManager.GetSurvivorsOrderedByBestCombatants(arrivingSurvivors);
                    foreach (Survivor addWeaponSurvivor in sOrderedByCombat)
                    {
                        BattleManager.EquipBestWeaponForSurvivor(addWeaponSurvivor, null, null, BattleManager.SurvivorBattleResult.CombatDistances.Near, false, itemPool);
                        if (addWeaponSurvivor.BattleProperties.AssignedWeapon != null && !addWeaponSurvivor.BattleProperties.AssignedWeapon.IsFistWeapon && !addWeaponSurvivor.BattleProperties.AssignedWeapon.Temporary)
                        {
                            itemPool.Remove(addWeaponSurvivor.BattleProperties.AssignedWeapon);
                        }
                    }
                    int ammoSurvivorsEquipped = 0;
                    // Ammunition is handed out in repeated passes. Each pass resets the counter
                    // that GrabAmmunition increments by ref, and the loop stops on the first pass
                    // in which nobody grabbed anything.
                    do
                    {
                        ammoSurvivorsEquipped = 0;
                        foreach (Survivor ammoSurvivor in sOrderedByCombat)
                        {
                            BattleManager.GrabAmmunition(ammoSurvivor, itemPool, ref ammoSurvivorsEquipped);
                        }
                    } while (ammoSurvivorsEquipped != 0);
                    BattleManager.CalculateDefenseBonuses(sOrderedByCombat, itemPool, DefensePreferenceWeights.Melee, null);
                    // These three arrays, like the damage table below, have five entries and are
                    // indexed by (int)breachEntrance.Accessibility. That value must fall from 0 to
                    // 4.
                    string[] breachingActionStrings = { "proved extremely difficult", "proved tricky", "required some effort", "proved simple", "proved very easy" };
                    string[] breachingEntrances = { "to a maintenance hatch on the roof", "to a balcony on the first floor", "to a side door", "to a side door", "straight through the front door" };
                    string[] spawningBitActionStrings = { "to a tiny window on the roof", "to a small, second-storey window", "to a ground-floor window", "to a ground-floor window", "to a set of large bay windows" };

                    // play the bash sound..
                    if (!InterfaceManager.SuppressBreachAudio)
                    {
                        string breachAudio = "";
                        // VeryHard and Hard entrances play the glass or wood sound, and every
                        // other accessibility plays the window or door sound. A window or
                        // non-window entrance decides which of each pair is used.
                        switch (breachEntrance.Accessibility)
                        {
                            case Location.Entry.EntryAccessibilities.VeryHard:
                                breachAudio = breachEntrance.IsWindow ? "breach_glass" : "breach_wood";
                                break;
                            case Location.Entry.EntryAccessibilities.Hard:
                                breachAudio = breachEntrance.IsWindow ? "breach_glass" : "breach_wood";
                                break;
                            default:
                                breachAudio = breachEntrance.IsWindow ? "breach_window" : "breach_door";
                                break;
                        }
                        if (breachAudio.Length > 0)
                        {
                            AudioManager.QueuePlay(breachAudio, 1000, AudioManager.VolumeLevels.Low, false);
                        }
                    }

                    // let the tool reduce zombie attack power in this location
                    float demolitionModifier = 1.0f;
                    if (highestScoringBreachTool != null)
                    {
                        // The tool's two bonuses are summed and capped at 100, divided by 80, and
                        // the share is capped at 0.75, so the modifier never drops below 0.25.
                        // Example: a sum of 20 gives 0.25 and a modifier of 0.75. A sum of 60, or
                        // anything higher, gives the floor of 0.25. Without a tool, the modifier
                        // stays at 1.
                        float totalToolBonus = (float)Math.Min(100, highestScoringBreachTool.GetPropertyValue(Item.GameItemTypes.Tool, "DemolitionBonus") + highestScoringBreachTool.GetPropertyValue(Item.GameItemTypes.Tool, "BuildingBonus"));

                        // we know our max is 100, so make that 100 and below will be a percentage
                        float inversePercentOfHit = totalToolBonus / 80.0f;
                        // .. but make sure the min isn't too low
                        inversePercentOfHit = Math.Min(0.75f, inversePercentOfHit);

                        demolitionModifier = 1.0f - inversePercentOfHit;
                    }

                    // Windows swap in the window phrase for the same accessibility index.
                    string breachDamageLocation = breachingEntrances[(int)breachEntrance.Accessibility];
                    if (breachEntrance.IsWindow)
                    {
                        breachDamageLocation = spawningBitActionStrings[(int)breachEntrance.Accessibility];
                    }

                    // Extra damage added for each accessibility index, from 24 down to 0.
                    int[] entranceDamageMultipliers = { 24, 18, 12, 8, 0 };
                    int entranceDamage = entranceDamageMultipliers[(int)breachEntrance.Accessibility];

                    List<BattleResult> allBreachFightResults = new List<BattleResult>();

                    bool hardFoughtWar = false;
                    string breachFightInjuryStrings = null;


                    // Each chosen cell that still holds zombies is fought in turn. The damage
                    // figure is (24 + entranceDamage) times the modifier, truncated. Example:
                    // index 1 adds 18, and with a 0.75 modifier gives 42 times 0.75, or 31. Injury
                    // text from each fight with survivors left is appended to a string that starts
                    // as null. If everyone dies, the fights stop and hardFoughtWar is set.
                    // Otherwise the survivors are cleaned up before the next cell.
                    foreach (TownBit spawningCell in spawningCellsWithZombies)
                    {
                        if (spawningCell.Zombies.Count > 0)
                        {
                            int finalPlayerDmgAmount = (int)((24 + entranceDamage) * demolitionModifier);
                            BattleManager.ImpromptuBattleCauseOfDeath = "Breach | Fighting at " + destination.Name + ", nearby cells";
                            BattleResult breachingResult = BattleManager.DoImpromptuBattleSimulation(arrivingSurvivors, spawningCell.Zombies, null, finalPlayerDmgAmount, false, BattleManager.SurvivorBattleResult.CombatDistances.Near);
                            BattleNarrativeParser parser = new BattleNarrativeParser(breachingResult, destination);
                            allBreachFightResults.Add(breachingResult);
                            if (breachingResult.SurvivorsAlive.Count > 0)
                            {
                                string thisIterationInjuryString = CombatHelpers.GetLatestInjuriesString(breachingResult, parser, breachingResult.SurvivorsAlive, "breach on approach");
                                if (thisIterationInjuryString != null)
                                {
                                    breachFightInjuryStrings += thisIterationInjuryString;
                                }
                            }
                            if (arrivingSurvivors.AllDead)
                            {
                                hardFoughtWar = true;
                                break;
                            }
                            else
                            {
                                BattleManager.CleanUpAfterImpromptuBattle(arrivingSurvivors, true);
                            }
                        }
                    }
                    if (!hardFoughtWar)
                    {
                        // The approach narrative is only built when someone survived. It names the
                        // route and the entry room.
                        string breachNarrativeString = arrivingSurvivors.HeSheThey() + " headed " + breachDamageLocation + " leading to the " + breachEntrance.LeadsToRoom.Name.ToLower() + ". ";
                        if (highestScoringBreachTool != null)
                        {
                            string toolString = "";
                            // Tool wording follows the modifier: 0.8 or more is useless, 0.6 or
                            // more helped a little, 0.4 or more was very useful, and below that
                            // got them in with no time at all. Example: a bonus sum of 40 gives
                            // 40/80 = 0.5 and a modifier of 0.5, which is "very useful".
                            if (demolitionModifier >= 0.8f)
                            {
                                toolString = "The " + highestScoringBreachTool.Name.ToLower() + " was practically useless at helping " + arrivingSurvivors.ToString() + " get inside.";
                            }
                            else if (demolitionModifier >= 0.6f)
                            {
                                toolString = "While the " + highestScoringBreachTool.Name.ToLower() + " didn't help much with breaking in, it made life easier.";
                            }
                            else if (demolitionModifier >= 0.4f)
                            {
                                toolString = "When it came to getting inside the " + highestScoringBreachTool.Name.ToLower() + " proved very useful.";
                            }
                            else
                            {
                                string ownershipString = "";
                                // The phrase for who brought the tool depends on group size: a
                                // single survivor's pronoun, "the pair" for two, and "the group"
                                // for more.
                                if (arrivingSurvivors.Count == 1)
                                {
                                    ownershipString = arrivingSurvivors[0].HeShe().ToLower();
                                }
                                else if (arrivingSurvivors.Count == 2)
                                {
                                    ownershipString = "the pair";
                                }
                                else
                                {
                                    ownershipString = "the group";
                                }
                                toolString = "It took no time at all to get inside using the " + highestScoringBreachTool.Name.ToLower() + " " + ownershipString + " brought along.";
                            }
                            breachNarrativeString += toolString;
                        }
                        else
                        {
                            breachNarrativeString += "Once " + arrivingSurvivors.HeSheThey().ToLower() + " got closer it " + breachingActionStrings[(int)breachEntrance.Accessibility] + " to access.";
                        }
                        if (breachFightInjuryStrings != null)
                        {
                            breachNarrativeString += "\n\n" + breachFightInjuryStrings;
                        }
                        // Kills are totalled across every approach fight with a fresh parser for
                        // each result. A space is added before the kill sentence only if the text
                        // does not already end in one.
                        if (allBreachFightResults.Count > 0)
                        {
                            int totalBreachZombiesKilled = 0;
                            foreach (BattleResult br in allBreachFightResults)
                            {
                                BattleNarrativeParser zHelper = new BattleNarrativeParser(br, destination);
                                totalBreachZombiesKilled += zHelper.GetTotalZombiesKilled();
                            }
                            if (totalBreachZombiesKilled > 0)
                            {
                                if (!breachNarrativeString.EndsWith(" "))
                                {
                                    breachNarrativeString += " ";
                                }
                                breachNarrativeString += arrivingSurvivors.HeSheThey() + " had to take out " + HelperFunctions.NounToPluralWithCount(totalBreachZombiesKilled, "zombie", "zombies").ToLower() + " before " + arrivingSurvivors.HeSheThey().ToLower() + " could break in.";
                            }
                        }
                        eb_breach.AddString(breachNarrativeString);
                    }

                    Location.Room bitToMoveInto = null;
                    if (!hardFoughtWar)
                    {
                        // After the approach fights, the group is split into dead and living. Only
                        // the living fight in the entry room. That room is closed to incoming
                        // zombies, and combat at the location is disabled for this turn before the
                        // clearing fight.
                        BattleManager.CleanUpAfterImpromptuBattle(arrivingSurvivors, true);
                        SurvivorCollection killedSurvivors = new SurvivorCollection();
                        SurvivorCollection survivingSurvivors = new SurvivorCollection();
                        foreach (Survivor s in arrivingSurvivors)
                        {
                            if (s.Dead)
                            {
                                killedSurvivors.Add(s);
                            }
                            else
                            {
                                survivingSurvivors.Add(s);
                            }
                        }
                        if (killedSurvivors.Count > 0)
                        {
                            eb_breach.AddString(killedSurvivors.ToString() + " didn't make it past the surrounding zombies. ");
                        }
                        bitToMoveInto = breachEntrance.LeadsToRoom;
                        bitToMoveInto.PreventZombiesFromEnterting = true;
                        destination.DisableCombatAtLocationForTurn = true;

                        string clearingString = "";
                        BattleManager.CalculateDefenseBonuses(survivingSurvivors, itemPool, DefensePreferenceWeights.Melee, null);
                        if (bitToMoveInto.Zombies.Count > 0)
                        {
                            // The zombie count is taken before the fight, so the "taking down"
                            // sentence reports how many were in the room. A lost clearing fight
                            // sets hardFoughtWar, which later replaces the whole breach entry with
                            // a death note.
                            int bitZombiesBeforeFight = bitToMoveInto.Zombies.Count;
                            BattleManager.ImpromptuBattleCauseOfDeath = "Breach | Fighting zombies in entry room at " + destination.Name;
                            BattleResult clearingResult = BattleManager.DoImpromptuBattleSimulation(survivingSurvivors, bitToMoveInto.Zombies, null, -1, false, BattleManager.SurvivorBattleResult.CombatDistances.Near);
                            BattleNarrativeParser parser = new BattleNarrativeParser(clearingResult, destination);
                            BattleManager.CleanUpAfterImpromptuBattle(arrivingSurvivors, false);
                            if (clearingResult.SurvivorsWon == false)
                            {
                                hardFoughtWar = true;
                            } else
                            {
                                string playerPronounString = "We";
                                if( arrivingSurvivors.Count == 1 ) {
                                    // A lone survivor is named by pronoun, and otherwise the
                                    // narrative uses "We". The pronoun is lower-cased when it
                                    // falls mid-sentence.
                                    playerPronounString = arrivingSurvivors[0].HeShe();
                                }
                                if (clearingResult.SurvivorsKilled.Count > 0)
                                {
                                    clearingString += clearingResult.SurvivorsKilled.ToString() + " " + clearingResult.SurvivorsKilled.WasWere().ToLower() + " killed as " + playerPronounString.ToLower() + " entered. ";
                                }
                                clearingString += playerPronounString + " cleared the room, taking down " + HelperFunctions.NounToPluralWithCount(bitZombiesBeforeFight, "zombie", "zombies").ToLower() + ". ";
                                CombatHelpers.PlayBattleAudio(clearingResult, parser, survivingSurvivors, destination, true);
                            }

                            BattleNarrativeParser finalparser = new BattleNarrativeParser(clearingResult, destination);

                            // The injury text, when present, is wrapped in blank lines. This runs
                            // whether the clearing fight was won or lost.
                            string latestInjuriesString = CombatHelpers.GetLatestInjuriesString(clearingResult, finalparser, clearingResult.SurvivorsAlive);
                            if (latestInjuriesString != null && latestInjuriesString != "")
                            {
                                clearingString += "\n\n" + latestInjuriesString + "\n\n";
                            }
                        }
                        else
                        {
                            clearingString += "There were no zombies inside the " + bitToMoveInto.Name.ToLower() + ". ";
                        }

                        // Inside thresholds: 4 or fewer is a handful, 10 or fewer is half a dozen
                        // or more, 15 or fewer is swarming, and above that they are surrounded.
                        // The count is read after the clearing fight.
                        if (destination.GetZombieCount() > 0)
                        {
                            if (destination.GetZombieCount() <= 4)
                            {
                                clearingString += "It sounds like there are only a handful of zombies wandering around in here. ";
                            }
                            else if (destination.GetZombieCount() <= 10)
                            {
                                clearingString += "We can hear half a dozen, maybe more, shambling outside the room. ";
                            }
                            else if (destination.GetZombieCount() <= 15)
                            {
                                clearingString += "But the " + destination.Name.ToLower() + " is swarming with them. We could be overwhelmed at any time. ";
                            }
                            else
                            {
                                clearingString += "However, they're bashing down the door and we're completely surrounded. ";
                            }
                        }
                        else
                        {
                            clearingString += "The whole location is silent. ";
                        }

                        // Outside thresholds: 1 or fewer reads as none, 5 or fewer is a small mob,
                        // 15 or fewer is a large mob, and above that is a horde.
                        int outsideZombiesCount = destination.GetAdjacentZombies(Location.ZombieFilters.All).Count;
                        if (outsideZombiesCount <= 1)
                        {
                            clearingString += "\n\nIt doesn't look like there are any zombies outside the " + destination.Name.ToLower() + ". ";
                        }
                        else if (outsideZombiesCount <= 5)
                        {
                            clearingString += "\n\nA small mob is gathering outside the " + destination.Name.ToLower() + ".";
                        }
                        else if (outsideZombiesCount <= 15)
                        {
                            clearingString += "\n\nA large mob is gathering outside the " + destination.Name.ToLower() + ".";
                        }
                        else
                        {
                            clearingString += "\n\nA horde of zombies awaits outside the " + destination.Name.ToLower() + ".";
                        }

                        if (clearingString.Length > 0)
                        {
                            eb_breach.AddString(clearingString);
                        }
                    }

                    if (hardFoughtWar)
                    {
                        // A total loss replaces the breach story. The builder is never written, so
                        // only this death entry appears and no room is returned.
                        DiaryManager.AddEntry(destination, "It's been a while since we heard from ", arrivingSurvivors.ToString(), ". ", arrivingSurvivors.HeSheThey() + " must have died trying to breach the ", destination.Name.ToLower(), ".");
                        return null;
                    }
                    else
                    {
                        // return any unused items
                        foreach (Survivor survivor in arrivingSurvivors)
                        {
                            // Everything survivors still carry goes back into itemPool. ToList
                            // takes a snapshot first, so removing items during the loop is
                            // allowed.
                            foreach (Item i in survivor.Items.ToList())
                            {
                                survivor.Items.Remove(i);
                                itemPool.Add(i);
                            }
                        }
                    }

                    eb_breach.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);

                    // In Survive mode, pool and caravan scripts react to the breach. The trap
                    // check is only given the survivors who are still alive.
                    if (GameState.GameMode == GameManager.GameModes.Survive)
                    {
                        ZafehouseScript_PoolEvents.TriggerStealResult(destination);
                        ZafehouseScript_PoolEvents.TriggerTrapResult(destination, arrivingSurvivors.Where(s => !s.Dead).ToList());
                        ZafehouseScript_CaravanEvents.CheckDeadRejectedDiscovery(destination, arrivingSurvivors);
                    }
                    // The room the breach entrance leads to, which the group now occupies.
                    return bitToMoveInto;

                // **************************************** Assault
                case RaidActions.Assault:

                    // The assault counter for the location goes up by one, and each arriving
                    // survivor adds one to the per-survivor counter.
                    eventTracker.IncrementEventVariable(kAssaultsLocationVar, 1);
                    foreach (Survivor survivor in arrivingSurvivors)
                    {
                        eventTracker.IncrementSurvivorEventVariable(kAssaultSurvivorVar, survivor, 1);
                    }

                    List<string> toolsEquipped = new List<string>();

                    Task snipeTask = TaskManager.TaskDatabase["Snipe"].Clone();
                    Task patrolTask2 = TaskManager.TaskDatabase["Patrol"].Clone();

                    bool didSnipe = false;

                    // Long-range weapons with AccuracyNear are offered in best-combatant order.
                    // Only survivors who actually got one become shooters. The equipper stays open
                    // until after the sniping, and Finish is called before melee weapons are
                    // handed out.
                    Equipper longRangeEquipper = new Equipper(itemPool, Item.GameItemTypes.Weapon, "AccuracyNear", true);
                    SurvivorCollection survivorsWhoCanShoot = new SurvivorCollection();
                    foreach (Survivor s in BattleManager.GetSurvivorsOrderedByBestCombatants(arrivingSurvivors))
                    {
                        if (longRangeEquipper.Equip(s))
                        {
                            survivorsWhoCanShoot.Add(s);
                        }
                    }

                    ZombieCollection killedZombies = new ZombieCollection();
                    ZombieCollection targetZombies = destination.GetAdjacentZombies(Location.ZombieFilters.All);
                    int targetsDetected = targetZombies.Count;

                    string sniping = arrivingSurvivors.ToString() + " assaulted the location. ";
                    List<float> localSafetyData = new List<float>();
                    // Sniping runs only with both targets and shooters. For each living zombie,
                    // each shooter with at least one round makes noise, records the weapon name
                    // for later sounds, and rolls. A roll that kills the zombie stops further
                    // shots at it. Every shot that reaches the ammo check uses one round, whether
                    // it hits or misses. A zombie that is hurt but not killed stays a target for
                    // the next shooter.
                    if (targetsDetected > 0 && survivorsWhoCanShoot.Count > 0)
                    {
                        didSnipe = true;
                        foreach (Zombie zombie in targetZombies.ToList())
                        {
                            if (!zombie.IsDead)
                            {
                                foreach (Survivor survivor in survivorsWhoCanShoot)
                                {
                                    Item equippedWep = longRangeEquipper.GetEquippedItemForSurvivor(survivor);
                                    if (BattleManager.SufficientAmmoForWeapon(equippedWep, 1, itemPool))
                                    {
                                        Item.WeaponProperties wep = equippedWep.GetProperty<Item.WeaponProperties>();
                                        destination.MakeNoise(equippedWep.NoiseOnUse, true);
                                        toolsEquipped.Add(equippedWep.Name);
                                        HelperFunctions.PlayWeaponSound(destination, equippedWep);
                                        snipeTask.AssignedSurvivors.AddRange(survivorsWhoCanShoot);
                                        TaskCalculator shootZombieCalculator = new TaskCalculator(snipeTask, 100, 95, 1);
                                        shootZombieCalculator.MoveTask = "Assault";
                                        shootZombieCalculator.AddSurvivorEffectivenessBonus(survivor, 0f);
                                        shootZombieCalculator.AddSurvivorWeaponBonus(survivor, "AccuracyNear", 1f);
                                        // assaults are loud activities and a bit more risky - SEEK preferred
                                        shootZombieCalculator.AddRelationshipPenalty(0.5f);
                                        if (shootZombieCalculator.Roll())
                                        {
                                            float doDamage = (int)wep.DamageNear;
                                            DamageResult result = zombie.ApplyDamage((int)doDamage, 100, survivor, null);
                                            if (!result.Missed && zombie.IsDead)
                                            {
                                                killedZombies.Add(zombie);
                                                BattleManager.ConsumeAmmunition(equippedWep, 1, itemPool);
                                                break;
                                            }
                                        }
                                        BattleManager.ConsumeAmmunition(equippedWep, 1, itemPool);
                                    }
                                }
                            }
                        }
                        // The shooters are added to the snipe task for each roll and cleared once
                        // the volley is done.
                        snipeTask.AssignedSurvivors.Clear();

                        // The sniping sentences are only written when more than one zombie was
                        // outside.
                        if (targetZombies.Count > 1)
                        {
                            sniping += survivorsWhoCanShoot.ToString() + " opened fire on the " + Utility.ToWord(targetsDetected).ToLower() + " zombies lurking around outside. ";
                            if (killedZombies.Count == targetsDetected)
                            {
                                sniping += survivorsWhoCanShoot.HeSheThey() + " took them all down. ";
                            }
                            else if (killedZombies.Count > 0)
                            {
                                sniping += survivorsWhoCanShoot.HeSheThey() + " took down " + Utility.ToWord(killedZombies.Count).ToLower() + " of them. ";
                            }
                            else if (killedZombies.Count == 0)
                            {
                                sniping += survivorsWhoCanShoot.HeSheThey() + " didn't hit a single zombie. ";
                            }
                        }
                        // A kill ratio is recorded for the mood check only when more than 5
                        // zombies were targeted. Example: 8 targets with 6 killed adds 0.75.
                        if (targetsDetected > 5)
                        {
                            localSafetyData.Add((float)killedZombies.Count / (float)targetsDetected);
                        }
                    }
                    else if (targetZombies.Count == 0)
                    {
                        sniping += arrivingSurvivors.HeSheThey() + " didn't spot any zombies outside. ";
                    }
                    longRangeEquipper.Finish();
                    // Melee weapons are assigned as in the breach flow. Ammunition passes then
                    // repeat until a pass grabs nothing, walking the survivors in arrival order.
                    foreach (Survivor addWeaponSurvivor in BattleManager.GetSurvivorsOrderedByBestCombatants(arrivingSurvivors))
                    {
                        BattleManager.EquipBestWeaponForSurvivor(addWeaponSurvivor, null, null, BattleManager.SurvivorBattleResult.CombatDistances.Near, false, itemPool);
                        if (addWeaponSurvivor.BattleProperties.AssignedWeapon != null && !addWeaponSurvivor.BattleProperties.AssignedWeapon.IsFistWeapon && !addWeaponSurvivor.BattleProperties.AssignedWeapon.Temporary)
                        {
                            itemPool.Remove(addWeaponSurvivor.BattleProperties.AssignedWeapon);
                        }
                    }
                    int assaultAmmoEquipped = 0;
                    do
                    {
                        assaultAmmoEquipped = 0;
                        foreach (Survivor ammoSurvivor in arrivingSurvivors)
                        {
                            BattleManager.GrabAmmunition(ammoSurvivor, itemPool, ref assaultAmmoEquipped);
                        }
                    } while (assaultAmmoEquipped != 0);
                    bool didCloseCombat = false;
                    // Zombies outside are counted again after sniping. The close-combat outcome is
                    // measured against this count.
                    ZombieCollection adjacentZombiesAfterSnipe = destination.GetAdjacentZombies(Location.ZombieFilters.All);
                    int adjacentZombieCount = adjacentZombiesAfterSnipe.Count;
                    int totalZombsKilledCC = 0;
                    if (adjacentZombieCount > 0)
                    {
                        ScoreCollection<BattleResult> closeCombatResults = new ScoreCollection<BattleResult>();
                        SurvivorCollection combatResultSurvivors = new SurvivorCollection();
                        List<Dictionary<Survivor, List<string>>> allInjuriesFromBattle = new List<Dictionary<Survivor, List<string>>>();

                        // Each living zombie outside leads to a group chosen for the survivors to
                        // fight. Zombies killed in an earlier fight are skipped, and so is a
                        // zombie for which no group is returned. Defense bonuses are recalculated
                        // before every fight. The first lost fight sets didCloseCombat and stops
                        // the loop. Each won fight is cleaned up and scored by its kills.
                        foreach (Zombie z in adjacentZombiesAfterSnipe.ToList())
                        {
                            if (z.IsDead)
                            {
                                continue;
                            }
                            ZombieCollection zombieGroup = CombatHelpers.GetZombieGroupToAttack(destination, z, arrivingSurvivors.Count, 1);
                            if (zombieGroup == null)
                            {
                                continue;
                            }
                            BattleManager.CalculateDefenseBonuses(arrivingSurvivors, itemPool, DefensePreferenceWeights.Melee, null);
                            BattleManager.ImpromptuBattleCauseOfDeath = "Assault | Fighting zombies while assaulting " + destination.Name;
                            BattleResult closeCombatResult = BattleManager.DoImpromptuBattleSimulation(arrivingSurvivors, zombieGroup, null, -1, false, BattleManager.SurvivorBattleResult.CombatDistances.Near);
                            BattleNarrativeParser parser = new BattleNarrativeParser(closeCombatResult, destination);
                            totalZombsKilledCC += parser.GetTotalZombiesKilled();
                            combatResultSurvivors.AddRange(closeCombatResult.SurvivorsKilled);
                            if (closeCombatResult.SurvivorsAlive.Count > 0)
                            {
                                allInjuriesFromBattle.Add(CombatHelpers.GetLatestSurvivorInjuriesAsDictionary(closeCombatResult, parser, closeCombatResult.SurvivorsAlive));
                            }
                            if (closeCombatResult.SurvivorsWon == false)
                            {
                                didCloseCombat = true;
                                break;
                            }
                            else
                            {
                                BattleManager.CleanUpAfterImpromptuBattle(arrivingSurvivors, true);
                                closeCombatResults.Add(closeCombatResult, parser.GetTotalZombiesKilled());
                            }

                        }
                        if (closeCombatResults.Count > 0)
                        {
                            // Audio plays for the first result in the scored collection, under its
                            // default sort, and only when at least one fight was won.
                            BattleResult winningResult = closeCombatResults[0];
                            BattleNarrativeParser winningParser = new BattleNarrativeParser(winningResult, destination);
                            CombatHelpers.PlayBattleAudio(winningResult, winningParser, arrivingSurvivors, destination, false);
                        }
                        // After a lost fight, the story names only the survivors killed in close
                        // combat and how many zombies they took down. The lines about remaining
                        // zombies, losses and injuries are only written when no fight was lost.
                        if (didCloseCombat)
                        {
                            sniping += "\n\n" + combatResultSurvivors.ToString() + " moved in for some close combat but " + combatResultSurvivors.WasWere().ToLower() + " slaughtered. ";
                            if (totalZombsKilledCC > 0)
                            {
                                sniping += combatResultSurvivors.HeSheThey() + " took " + HelperFunctions.NounToPluralWithCount(totalZombsKilledCC, "zombie", "zombies").ToLower() + " with " + combatResultSurvivors.HimHerThem().ToLower() + ". ";
                            }
                        }
                        else
                        {
                            // Wording follows the kill count against the zombies outside after
                            // sniping, and whether sniping happened. Example: 6 outside with 4
                            // killed reads as mopping up, followed by 2 still lurking.
                            if (totalZombsKilledCC == adjacentZombieCount)
                            {
                                if (didSnipe)
                                {
                                    sniping += "\n\nThe remaining " + HelperFunctions.NounToPluralWithCount(totalZombsKilledCC, "zombie", "zombies").ToLower() + " outside were wiped out after " + arrivingSurvivors.HeSheThey().ToLower() + " moved in for some close combat. ";
                                }
                                else
                                {
                                    sniping += "\n\n" + arrivingSurvivors.HeSheThey() + " didn't have any long range weapons, so " + arrivingSurvivors.HeSheThey().ToLower() + " moved in for some close combat around the perimeter, killing " + Utility.ToWord(totalZombsKilledCC).ToLower() + " of them. ";
                                }
                            }
                            else if (totalZombsKilledCC > 0)
                            {
                                if (didSnipe)
                                {
                                    sniping += "\n\n" + arrivingSurvivors.HeSheThey() + " moved in for some close combat around the perimeter to mop up after the sniping attempt. ";
                                }
                                else
                                {
                                    sniping += "\n\n" + arrivingSurvivors.HeSheThey() + " didn't have any long range weapons, so " + arrivingSurvivors.HeSheThey().ToLower() + " moved in for some close combat around the perimeter, wiping out " + Utility.ToWord(totalZombsKilledCC).ToLower() + " of them. ";
                                }
                            }
                            else if (totalZombsKilledCC == 0)
                            {
                                if (didSnipe)
                                {
                                    sniping += "\n\n" + arrivingSurvivors.HeSheThey().ToLower() + " moved in for some close combat around the perimeter, hoping to mop up after the sniping attempt, but failed miserably. ";
                                }
                                else
                                {
                                    sniping += "\n\n" + arrivingSurvivors.HeSheThey().ToLower() + " didn't have any long range weapons, so " + arrivingSurvivors.HeSheThey().ToLower() + " moved in for some close combat. " + arrivingSurvivors.HeSheThey() + " failed to take down a single zombie. ";
                                }
                            }
                            int zombiesStillActive = adjacentZombieCount - totalZombsKilledCC;
                            if (zombiesStillActive > 0)
                            {
                                sniping += HelperFunctions.NounToPluralWithCount(zombiesStillActive, "zombie", "zombies") + " still " + HelperFunctions.NounToPlural(zombiesStillActive, "lurks", "lurk") + " outside. ";
                            }
                            else
                            {
                                sniping += "There are no more zombies lurking around outside. ";
                            }
                            if (combatResultSurvivors.Count > 0)
                            {
                                sniping += "\n\nTragically, we lost " + combatResultSurvivors.ToString() + ". ";
                            }
                            if (allInjuriesFromBattle.Count > 0)
                            {
                                sniping += "\n\n" + CombatHelpers.MergeSurvivorInjuryDictionariesIntoString(allInjuriesFromBattle);
                            }
                        }
                        // Close-combat kill ratios join the mood data only when more than 5
                        // zombies were outside.
                        if (adjacentZombieCount > 5)
                        {
                            localSafetyData.Add((float)totalZombsKilledCC / (float)adjacentZombieCount);
                        }
                    }
                    // When no fight was lost, carried items go back to itemPool and survivors are
                    // cleaned up. After a loss this is skipped, and so is the whole window phase
                    // below.
                    if (!didCloseCombat)
                    {
                        foreach (Survivor survivor in arrivingSurvivors)
                        {
                            foreach (Item i in survivor.Items.ToList())
                            {
                                survivor.Items.Remove(i);
                                itemPool.Add(i);
                            }
                        }
                        BattleManager.CleanUpAfterImpromptuBattle(arrivingSurvivors, false);
                    }

                    if (arrivingSurvivors.Count > 0 && !didCloseCombat)
                    {
                        // Entry rooms are the distinct rooms that any entrance leads to. Only
                        // their zombies can be seen and shot at through the windows.
                        List<Location.Room> entryRooms = new List<Location.Room>();
                        foreach (Location.Room room in destination.Rooms)
                        {
                            foreach (Location.Entrance e in destination.Entrances)
                            {
                                if (e.LeadsToRoom == room && !entryRooms.Contains(room))
                                {
                                    entryRooms.Add(room);
                                }
                            }
                        }
                        ZombieCollection zombiesInEntryRooms = new ZombieCollection();
                        ZombieCollection zombiesShotThroughWindow = new ZombieCollection();

                        foreach (Location.Room room in entryRooms)
                        {
                            zombiesInEntryRooms.AddRange(room.Zombies);
                        }
                        int beforeShootZombiesInEntryRooms = zombiesInEntryRooms.Count;
                        // A second AccuracyNear equipper picks the shooters for the windows. It is
                        // finished after the shooting, whether or not anyone fired.
                        Equipper shootingWeaponEquipper = new Equipper(itemPool, Item.GameItemTypes.Weapon, "AccuracyNear", true);
                        SurvivorCollection survivorsWhoSupportShooted = new SurvivorCollection();
                        foreach (Survivor survivor in arrivingSurvivors)
                        {
                            if (shootingWeaponEquipper.Equip(survivor))
                            {
                                survivorsWhoSupportShooted.Add(survivor);
                            }
                        }
                        sniping += "\n\n";
                        if (zombiesInEntryRooms.Count > 0)
                        {
                            sniping += "Looking through windows, " + arrivingSurvivors.HeSheThey().ToLower() + " saw " + HelperFunctions.NounToPluralWithCount(zombiesInEntryRooms.Count, "zombie", "zombies").ToLower() + " inside. ";
                        }
                        else if (zombiesInEntryRooms.Count == 0 && destination.GetZombieCount() > 0)
                        {
                            sniping += arrivingSurvivors.HeSheThey() + " couldn't see any zombies through the windows, but " + arrivingSurvivors.HeSheThey().ToLower() + " could hear groaning and shuffling. ";
                        }

                        if (zombiesInEntryRooms.Count > 0 && survivorsWhoSupportShooted.Count > 0)
                        {
                            // Every shooter takes one shot per living zombie while ammunition
                            // lasts, and each shot uses one round. Unlike the outside volley, a
                            // kill does not stop the loop early; later shooters simply skip the
                            // dead zombie.
                            foreach (Zombie zombie in zombiesInEntryRooms)
                            {
                                foreach (Survivor survivor in survivorsWhoSupportShooted)
                                {
                                    Item equippedWep = shootingWeaponEquipper.GetEquippedItemForSurvivor(survivor);
                                    if (!zombie.IsDead && BattleManager.SufficientAmmoForWeapon(equippedWep, 1, itemPool))
                                    {
                                        Item.WeaponProperties wep = equippedWep.GetProperty<Item.WeaponProperties>();
                                        destination.MakeNoise(equippedWep.NoiseOnUse, true);
                                        toolsEquipped.Add(equippedWep.Name);
                                        TaskCalculator shootZombieCalculator = new TaskCalculator(snipeTask, 100, 95, 1);
                                        shootZombieCalculator.MoveTask = "Assault";
                                        shootZombieCalculator.AddSurvivorEffectivenessBonus(survivor, 0f);
                                        shootZombieCalculator.AddSurvivorWeaponBonus(survivor, "AccuracyNear", 1f);
                                        // assaults are loud activities and a bit more risky - SEEK preferred
                                        shootZombieCalculator.AddRelationshipPenalty(0.5f);

                                        if (shootZombieCalculator.Roll())
                                        {
                                            float doDamage = (int)wep.DamageNear;
                                            DamageResult result = zombie.ApplyDamage((int)doDamage, 100, survivor, null);
                                            if (!result.Missed && zombie.IsDead)
                                            {
                                                zombiesShotThroughWindow.Add(zombie);
                                            }
                                        }
                                        BattleManager.ConsumeAmmunition(equippedWep, 1, itemPool);
                                    }
                                }
                            }
                            // Only set when window shooting happened. It records the entry-room
                            // zombies left after the shooting, and never goes below zero.
                            destination.LastInsideZombiesCount = Math.Max(0, beforeShootZombiesInEntryRooms - zombiesShotThroughWindow.Count);
                            string playerPronoun = arrivingSurvivors.HeSheThey();
                            if (zombiesShotThroughWindow.Count > 0)
                            {

                                sniping += playerPronoun + " shot through the windows and took out " + Utility.ToWord(zombiesShotThroughWindow.Count).ToLower() + " of them. ";

                            }
                            else if (zombiesShotThroughWindow.Count == 0)
                            {
                                sniping += playerPronoun + " tried to shoot at them through the windows, but didn't hit anything inside. ";
                            }
                            if (beforeShootZombiesInEntryRooms > 5)
                            {
                                localSafetyData.Add((float)zombiesShotThroughWindow.Count / (float)beforeShootZombiesInEntryRooms);
                            }
                        }
                        shootingWeaponEquipper.Finish();

                        // Any zombie still inside or outside sends the group back to the origin.
                        // Otherwise the building is reported clear.
                        if (destination.GetZombieCount() > 0 || destination.GetAdjacentZombies(Location.ZombieFilters.All).Count > 0)
                        {
                            sniping += "\n\nThere are still zombies inside the " + destination.Name.ToLower() + " so " + (arrivingSurvivors.Count == 1 ? arrivingSurvivors[0].Name : "the team") + " retreated back to the " + origin.Name.ToLower() + ". ";
                        }
                        else
                        {
                            sniping += "\n\nThe " + destination.Name.ToLower() + " is clear of zombies... for now. ";
                        }

                        // Survivors who are still alive can flush zombies out of a building
                        // holding 5 or more. The chance is interpolated between 25 and 100 using
                        // the count divided by 25, and capped at 95. The quota is 30 percent of
                        // the count, truncated, so 5 zombies give 1 and 10 give 3.
                        if (destination.GetZombieCount() >= 5 && !arrivingSurvivors.AllDead)
                        {
                            int currentZCount = destination.GetZombieCount();
                            float percentZCount = currentZCount / 25f;
                            int probabilityToRemoveZombies = Math.Min(95, (int)Functions.Lerp(25, 100, percentZCount));
                            if (Functions.Roll(probabilityToRemoveZombies))
                            {
                                int totalZombiesRemoved = 0;
                                int zombiesToRemove = (int)(destination.GetZombieCount() * 0.30f);
                                int[] chanceToExit = { 20, 40, 60, 80, 100 };
                                ScoreCollection<Location.Entrance> availableEntrances = new ScoreCollection<Location.Entrance>();
                                // Only door entrances release zombies. Each zombie in the door's
                                // room leaves with a chance set by the door's accessibility, from
                                // 20 up to 100. Example: a door at index 2 releases each zombie on
                                // a roll of 60.
                                foreach (Location.Entrance e in destination.Entrances)
                                {
                                    if (!e.IsWindow)
                                    {
                                        int exitChance = chanceToExit[(int)e.Accessibility];
                                        int zombiesLeavingDoor = 0;
                                        foreach (Zombie zombie in e.LeadsToRoom.Zombies.ToList())
                                        {
                                            if (Functions.Roll(exitChance))
                                            {
                                                // A leaving zombie lands in entryCell, or on a 55
                                                // roll in a random cell next to it. It is removed
                                                // from the room, moved to the cell, and the cell
                                                // makes medium noise.
                                                TownBit zombieTargetBit = entryCell;
                                                if (Functions.Roll(55))
                                                {
                                                    zombieTargetBit = entryCell.GetRandomAdjacentBit(null);
                                                }
                                                e.LeadsToRoom.Zombies.Remove(zombie);
                                                zombie.CurrentTownBit = zombieTargetBit;
                                                zombieTargetBit.Zombies.Add(zombie);
                                                zombieTargetBit.MakeNoise(Loudness.Medium, false, 0);
                                                totalZombiesRemoved++;
                                                zombiesLeavingDoor++;
                                            }
                                            // The quota is checked after every zombie and again
                                            // after every door, so removal stops as soon as it is
                                            // reached. Each door is scored by how many zombies it
                                            // released before that check, so even the door that
                                            // fills the quota is recorded.
                                            if (totalZombiesRemoved >= zombiesToRemove)
                                            {
                                                break;
                                            }
                                        }
                                        availableEntrances.Add(e, zombiesLeavingDoor);
                                    }
                                    if (totalZombiesRemoved >= zombiesToRemove)
                                    {
                                        break;
                                    }
                                }
                                if (totalZombiesRemoved > 0 && availableEntrances.Count > 0)
                                {
                                    StringBuilder removalString = new StringBuilder();
                                    removalString.Append("As " + arrivingSurvivors.ToString() + " left, " + arrivingSurvivors.HeSheThey().ToLower() + " noticed " + Utility.ToWord(totalZombiesRemoved).ToLower());
                                    removalString.Append(" " + HelperFunctions.NounToPlural(totalZombiesRemoved, "zombie", "zombies") + " shamble out of the " + destination.Name.ToLower() + ". ");
                                    if (totalZombiesRemoved == 1)
                                    {
                                        // The room named is the one behind the first entrance in
                                        // the scored collection, under its default sort.
                                        removalString.Append("It came out of the " + availableEntrances[0].LeadsToRoom.Name.ToLower() + ".");
                                    }
                                    else
                                    {
                                        removalString.Append("Most of them came out of the " + availableEntrances[0].LeadsToRoom.Name.ToLower() + ".");
                                    }
                                    sniping += "\n\n" + removalString.ToString() + "\n\n";
                                }
                            }
                        }

                        // Groups of more than one average the recorded ratios: above 0.75 they get
                        // along better, and below 0.25 they blame each other. Example: ratios 0.75
                        // and 1.0 average 0.875, which is positive. With no ratios recorded the
                        // average is 0/0, a float NaN, which fails both tests, so mood is
                        // unchanged.
                        if (arrivingSurvivors.Count > 1)
                        {
                            string safetyResponse = null;
                            float totalSafety = 0;
                            foreach (float s in localSafetyData)
                            {
                                float safety = s;
                                totalSafety += safety;
                            }
                            float averageSafety = totalSafety / localSafetyData.Count;
                            if (averageSafety > 0.75f)
                            {
                                safetyResponse = "They're getting along better after the assault. ";
                                arrivingSurvivors.ApplyPositiveExperience(1.00f, null);
                            }
                            else if (averageSafety < 0.25f)
                            {
                                safetyResponse = "They're blaming one another for the assault not going to plan. ";
                                arrivingSurvivors.ApplyNegativeExperience(1.00f, null);
                            }
                            if (safetyResponse != null)
                            {
                                sniping += safetyResponse;
                            }
                        }

                        if (toolsEquipped.Count > 0)
                        {
                            // Weapon names are shuffled, and at most 5 sounds are queued, each
                            // with a delay from GameManager.Random.Next(100, 500). They play at
                            // full volume only when the destination is the selected location.
                            Functions.ShuffleList<string>(ref toolsEquipped);
                            int numWeaponSoundsToPlay = Math.Min(5, toolsEquipped.Count);
                            foreach (string n in toolsEquipped.GetRange(0, numWeaponSoundsToPlay))
                            {
                                string audioString = HelperFunctions.GetWeaponSound(n);
                                VolumeLevels vol = VolumeLevels.Full;
                                if (GameState.Locations.SelectedLocation != destination)
                                {
                                    vol = VolumeLevels.Low;
                                }
                                AudioManager.QueuePlay(audioString, GameManager.Random.Next(100, 500), vol, false);
                            }

                        }
                    }
                    // An assault always ends with the diary entry and a null room, whether or not
                    // a close-combat fight was lost.
                    eb.AddString(sniping);
                    eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.Low);
                    return null;
                // Any other raid action produces nothing and returns no room.
                default:
                    return null;
            }
        }
    }
}
