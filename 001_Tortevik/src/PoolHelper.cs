/*
 * Tracks a pool of survivors the player has not yet met, keeping every piece of its state in
 * GameState.Globals under the string keys below so that it lives with the game's globals rather
 * than in this static class. Initialise must run first to create each collection and timestamp;
 * every later call reads them back through those keys. Each pool survivor is either placed at a
 * location or floating (mapped to null); placement is reshuffled over time, at least one floater
 * is kept where possible, and discovery or attraction takes a survivor out of the map and queues
 * it with SurvivorManager. Separate location-to-string dictionaries record stolen and trapped
 * locations with a report, and the locations where a rejected survivor was killed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Tortevik;
using Survivor = Tortevik.SurvivorManager.Survivor;

public class PoolHelper
{
   /// <summary>
   /// These strings are the GameState.Globals keys for all pool state; renaming one makes the code
   /// read and write a different entry.
   /// </summary>
   private static string survivor_locations_key = "SurvivorPoolLocations";
   private static string last_survivor_contacted = "LastSurvivorContacted";

   private static string rejected_survivors_key = "RejectedSurvivorList";
   private static string stolen_locations_key = "MeddledLocationsStolen";
   private static string trapped_locations_key = "MeddledLocationsTrapped";
   private static string rejected_killed_loc_key = "RejectedKillAtLocation";

   private static string last_meddle_date_key = "LastMeddleDate";
   private static string last_contact_date = "LastContactDate";
   private static string last_survivor_move = "LastSurvivorMove";
   private static string last_discovery_date = "LastDiscoveryDate";

   /// <summary>
   /// Each delay is compared with elapsed TotalHours using a strict greater-than, so exactly 8
   /// hours after the last move does not yet count as due.
   /// </summary>
   private static int survivor_movement_delay = 8; // time before they move hours
   private static int survivor_contact_delay = 24; // time YOU wait to be contacted
   private static int survivor_attraction_delay = 12;  // time before you meet new survivor
   /// <summary>
   /// Only handed out by getInitialSurvivorDelay; nothing in this class compares against it.
   /// </summary>
   private static int initial_attraction_delay = 0;

   /// <summary>
   /// Static and not stored in Globals, so it outlives a cleared game; Initialise therefore also
   /// checks the Globals key before refusing to run again.
   /// </summary>
   private static bool initialised = false;

   public enum MeddleEvents {
      TRAP, STEAL, UNLOCK
   }

   public static void Initialise() {
      // A game cleared since (its globals with it) is set up again
      if (initialised && GameState.Globals.ContainsKey(survivor_locations_key)) throw new Exception("Survivor pool already initialised");
      initialised = true;

      // Each entry is created only when absent, so existing values in Globals are kept; timestamps
      // start at the current date, so every elapsed-hours check begins at zero.
      if (!GameState.Globals.ContainsKey(survivor_locations_key)) {
         GameState.Globals[survivor_locations_key] = new Dictionary<Survivor, LocationManager.Location>();
      }

      if (!GameState.Globals.ContainsKey(last_survivor_contacted)) {
         // Stays null until SetSurvivorContacted stores a survivor.
         GameState.Globals[last_survivor_contacted] = null;
      }
      if (!GameState.Globals.ContainsKey(last_survivor_move)) {
         GameState.Globals[last_survivor_move] = GameManager.CurrentDate;
      }
      if (!GameState.Globals.ContainsKey(last_contact_date)) {
         GameState.Globals[last_contact_date] = GameManager.CurrentDate;
      }
      if (!GameState.Globals.ContainsKey(last_discovery_date)) {
         GameState.Globals[last_discovery_date] = GameManager.CurrentDate;
      }

      if (!GameState.Globals.ContainsKey(rejected_survivors_key)) {
         GameState.Globals[rejected_survivors_key] = new List<string>();
      }
      if (!GameState.Globals.ContainsKey(stolen_locations_key)) {
         GameState.Globals[stolen_locations_key] = new Dictionary<Tortevik.LocationManager.Location, string>();
      }
      if (!GameState.Globals.ContainsKey(trapped_locations_key)) {
         GameState.Globals[trapped_locations_key] = new Dictionary<Tortevik.LocationManager.Location, string>();
      }
      if (!GameState.Globals.ContainsKey(rejected_killed_loc_key)) {
         GameState.Globals[rejected_killed_loc_key] = new Dictionary<Tortevik.LocationManager.Location, string>();
      }
      if (!GameState.Globals.ContainsKey(last_meddle_date_key)) {
         GameState.Globals[last_meddle_date_key] = GameManager.CurrentDate;
      }

      // Runs on every Initialise, even when the locations dictionary already existed, so every
      // survivor in the pool is placed again before a floater is guaranteed.
      RandomlyPlaceSurvivors();
      GuaranteeFloatingSurvivor();
   }

   public static List<string> GetRejectedSurvivors() {
      return GameState.Globals.GetValue<List<string>>(rejected_survivors_key);
   }

   public static int hoursSinceLastDiscovery() {
      // The int cast truncates, so 11.9 elapsed hours reads as 11.
      return (int)(GameManager.CurrentDate - GameState.Globals.GetValue<DateTime>(last_discovery_date)).TotalHours;
   }

   public static int hoursSinceLastMeddle() {
      return (int)(GameManager.CurrentDate - GameState.Globals.GetValue<DateTime>(last_meddle_date_key)).TotalHours;
   }

   public static void SetLastMeddle() {
      GameState.Globals[last_meddle_date_key] = GameManager.CurrentDate;
   }

   public static Dictionary<Survivor, LocationManager.Location> GetSurvivorLocations() {
      return GameState.Globals.GetValue<Dictionary<Survivor, LocationManager.Location>>(survivor_locations_key);
   }

   public static string GetStolenReport(LocationManager.Location loc) {
      // A null result means either that the location has no stolen entry or that its stored report
      // was null.
      if (GetStolenLocations().ContainsKey(loc)) return GetStolenLocations()[loc];

      return null;
   }

   public static string GetTrappedReport(LocationManager.Location loc) {
      if (GetTrappedLocations().ContainsKey(loc)) return GetTrappedLocations()[loc];

      return null;
   }

   /// <summary>
   /// The loc != null test makes a null argument return an empty list instead of the floating
   /// survivors, which are the ones mapped to null.
   /// </summary>
   public static List<Survivor> GetSurvivorsAtLocation(LocationManager.Location loc) {
      return GetSurvivorLocations()
                  .Where(kvp => (kvp.Value == loc) && (loc != null))
                  .Select(kvp => kvp.Key)
                  .ToList();
   }

   public static void AddRejectedSurvivor(string name) {
      // Duplicates are not checked, so one name can be listed twice; removal takes out one
      // occurrence per call.
      GameState.Globals.GetValue<List<string>>(rejected_survivors_key).Add(name);
   }

   public static void RemoveRejectedSurvivor(string name) {
      var rejected = GameState.Globals.GetValue<List<string>>(rejected_survivors_key);
      if ((name != null) && (rejected.Contains(name))) {
         rejected.Remove(name);
      }
   }

   public static Dictionary<LocationManager.Location, string> GetRejectedDeathLocations() {
      return GameState.Globals.GetValue<Dictionary<LocationManager.Location, string>>(rejected_killed_loc_key);
   }

   /// <summary>
   /// Candidates are accessible, hold no survivors, are not already stolen or trapped, are not
   /// Secured and are not being breached; callers treat a null result as having no candidate.
   /// </summary>
   public static LocationManager.Location ChooseLocationToMeddle() {
      return GameState.Locations.AllLocations
                        .Where(loc => (
                                 (loc != null) &&
                                 !loc.Inaccessible &&
                                 (loc.Survivors.Count == 0) &&
                                 (!(GetMeddledLocations()).Contains(loc)) &&
                                 (loc.GetFortificationLevel() != LocationManager.Location.FortificationLevels.Secured) &&
                                 (!loc.BeingBreached())
                              ))
                        .Random();
   }

   /// <summary>
   /// Same filter as ChooseLocationToMeddle, except it excludes existing kill sites instead of
   /// meddled locations, so a kill site may also be a meddled location.
   /// </summary>
   public static LocationManager.Location ChooseLocationToKillRejected() {
      return GameState.Locations.AllLocations
                        .Where(loc => (
                                 (loc != null) &&
                                 !loc.Inaccessible &&
                                 (loc.Survivors.Count == 0) &&
                                 (!(GetRejectedDeathLocations()).ContainsKey(loc)) &&
                                 (loc.GetFortificationLevel() != LocationManager.Location.FortificationLevels.Secured) &&
                                 (!loc.BeingBreached())
                  ))
                        .Random();
   }

   public static void removeRejectedSurvivorDeath(string rejectedSurvivorName) {
      // ToList takes a snapshot first, because removing from a Dictionary while enumerating it
      // throws InvalidOperationException.
      foreach (var kvp in (GetRejectedDeathLocations())
                        .Where(kvp => (kvp.Value == rejectedSurvivorName))
                        .ToList()) {
         GetRejectedDeathLocations().Remove(kvp.Key);
      }
   }

   public static void removeRejectedSurvivor(string rejectedSurvivorName) {
      if ((GetRejectedSurvivors()).Contains(rejectedSurvivorName)) {
         GetRejectedSurvivors().Remove(rejectedSurvivorName);
      }
   }

   /// <summary>
   /// Both arguments are optional and are picked at random when null. A name already in the death
   /// dictionary, or a location that already holds a kill, makes the call return null, so each name
   /// is killed once and each location holds one name. On success the name moves from the rejected
   /// list to the dictionary: with rejected ["A","B"], choosing "B" at L gives {L:"B"} and a list
   /// of ["A"].
   /// </summary>
   public static LocationManager.Location tryAndKillRejectedSurvivor(LocationManager.Location loc = null, string rejectedSurvivorName = null) {
      if (loc == null) loc = ChooseLocationToKillRejected();
      if (rejectedSurvivorName == null) rejectedSurvivorName = GetRejectedSurvivors().Random();
      if ((loc == null) || (rejectedSurvivorName == null)) return null;

      Dictionary<LocationManager.Location, string> rejectedKillLocations = GetRejectedDeathLocations();
      if (rejectedKillLocations.ContainsValue(rejectedSurvivorName) ||
          rejectedKillLocations.ContainsKey(loc)) {

         return null;
      }

      rejectedKillLocations[loc] = rejectedSurvivorName;
      removeRejectedSurvivor(rejectedSurvivorName);

      return loc;
   }

   /// <summary>
   /// Picks the location with ChooseLocationToMeddle; when that yields null, nothing is recorded.
   /// </summary>
   public static void AddMeddledLocation(MeddleEvents meddleEvent, string prepReport) {
      AddMeddledLocation(meddleEvent, ChooseLocationToMeddle(), prepReport);
   }

   /// <summary>
   /// Only STEAL and TRAP are recorded; an UNLOCK event leaves both dictionaries unchanged.
   /// </summary>
   public static void AddMeddledLocation(MeddleEvents meddleEvent, LocationManager.Location loc, string prepReport) {
      if (loc == null) return;

      if (meddleEvent == MeddleEvents.STEAL) {
         SetStolenLocation(loc, prepReport);
      }
      else if (meddleEvent == MeddleEvents.TRAP) {
         SetTrappedLocation(loc, prepReport);
      }
   }
   public static void RemoveMeddledLocation(LocationManager.Location loc) {
      if (loc == null) return;

      // The stolen entry is checked first, so a location present in both dictionaries loses only
      // its stolen entry on this call.
      if (GetStolenLocations().ContainsKey(loc)) {
         GetStolenLocations().Remove(loc);
      } else if (GetTrappedLocations().ContainsKey(loc)) {
         GetTrappedLocations().Remove(loc);
      }
   }

   private static void SetTrappedLocation(LocationManager.Location loc, string prepReport) {
      // Adding null first and then assigning has the same effect as assigning through the indexer;
      // an existing report is overwritten.
      if (!GetTrappedLocations().ContainsKey(loc))
         GetTrappedLocations().Add(loc, null);

      GetTrappedLocations()[loc] = prepReport;
   }
   private static void SetStolenLocation(LocationManager.Location loc, string prepReport) {
      if (!GetStolenLocations().ContainsKey(loc))
         GetStolenLocations().Add(loc, null);

      GetStolenLocations()[loc] = prepReport;
   }
   public static Dictionary<LocationManager.Location, string> GetStolenLocations() {
      return GameState.Globals.GetValue<Dictionary<LocationManager.Location, string>>(stolen_locations_key);
   }
   public static Dictionary<LocationManager.Location, string> GetTrappedLocations() {
      return GameState.Globals.GetValue<Dictionary<LocationManager.Location, string>>(trapped_locations_key);
   }

   /// <summary>
   /// Stolen keys come first, then trapped keys; a location in both dictionaries appears twice.
   /// </summary>
   public static List<LocationManager.Location> GetMeddledLocations() {
      var stolen = GetStolenLocations().Keys.ToList();
      var trapped = GetTrappedLocations().Keys.ToList();
      var all = new List<LocationManager.Location>(stolen);
      all.AddRange(trapped);

      return all;
   }
   /// <summary>
   /// Leaves the last-meddle timestamp as it is, so hoursSinceLastMeddle keeps counting from the
   /// previous meddle.
   /// </summary>
   public static void ClearMeddledLocations() {
      GetStolenLocations().Clear();
      GetTrappedLocations().Clear();
   }

   public static void RandomlyPlaceSurvivors(SurvivorManager.SurvivorCollection ss = null) {
      // With no collection given, the whole SurvivorPool is placed; survivors already in the map
      // but not in ss keep their entries.
      if (ss == null) ss = GameState.Survivors.SurvivorPool;

      Dictionary<Survivor, LocationManager.Location> currLocations = GetSurvivorLocations();
      // Valid targets are non-compound, accessible, Unsecured locations with no survivors, ordered
      // by zombie count.
      List<LocationManager.Location> validLocations = GameState.Locations.AllLocations
                        .Where(loc => (
                                 !loc.Building.IsCompound &&
                                 (loc.Survivors.Count == 0) &&
                                 !loc.Inaccessible &&
                                 (loc.GetFortificationLevel() == LocationManager.Location.FortificationLevels.Unsecured)
                              ))
                        .OrderBy(loc => loc.GetZombieCount())
                        .ToList();
      // DefaultIfEmpty(0) keeps Max from throwing when no location qualifies.
      int maxCount = validLocations.Select(l => l.GetZombieCount()).DefaultIfEmpty(0).Max();

      // Survivors are shuffled so that, when locations run out, which ones end up floating is
      // random.
      foreach (Survivor s in ss.ToList().Shuffled()) {
         if (!currLocations.ContainsKey(s)) {
            currLocations.Add(s, null);
         }

         LocationManager.Location loc;

         if (validLocations.Count > 0) {
            // The weight is maxCount minus the location's count: with counts 0, 3 and 5 the
            // weights are 5, 2 and 0, so the fullest location gets weight zero.
            loc = validLocations.GetRandomElementByWeight(l => (maxCount - l.GetZombieCount())); //weighting lower zombie count  locations higher
            currLocations[s] = loc;
            // Each location takes at most one survivor, because it is removed once chosen.
            validLocations.Remove(loc);
         }
         else {
            // More survivors than valid locations leaves the remainder floating.
            currLocations[s] = null;
         }
      }

      // The move clock resets even when only part of the pool was placed.
      GameState.Globals[last_survivor_move] = GameManager.CurrentDate;
   }

   public static int getHoursSinceLastSurvivorShift() {
      // Reads the same entry that ShiftSurvivors compares against survivor_movement_delay,
      // truncated to whole hours.
      return (int)(GameManager.CurrentDate - (DateTime)(GameState.Globals[last_survivor_move])).TotalHours;
   }

   public static int getInitialSurvivorDelay() {
      return initial_attraction_delay;
   }

   /// <summary>
   /// Acts only when no survivor is floating: one placed survivor chosen at random is unplaced (set
   /// to null) but stays in the pool. An empty map is left unchanged.
   /// </summary>
   public static void GuaranteeFloatingSurvivor() {
      if (GetFloatingSurvivors().Count() == 0) {
         var survivors = GetSurvivorsInLocations();
         var currLocations = GetSurvivorLocations();
         Survivor s = survivors.Random();
         if ((s != null) && currLocations.ContainsKey(s)) {
            currLocations[s] = null;
         }
      }
   }

   public static void ShiftSurvivors(bool force = false) {
      ShiftSurvivors(null, force);
   }

   public static void ShiftSurvivors(SurvivorManager.SurvivorCollection ss = null, bool force = false) {
      // force skips the delay check entirely.
      if (force) {
         RandomlyPlaceSurvivors(ss);
      }
      else if ((GameManager.CurrentDate - GameState.Globals.GetValue<DateTime>(last_survivor_move)).TotalHours > survivor_movement_delay) {
         RandomlyPlaceSurvivors(ss);
      }

      // Runs on every call, whether or not placement happened.
      GuaranteeFloatingSurvivor();
   }

   public static List<Survivor> GetSurvivorsInLocations() {
      return GetSurvivorLocations()
                        .Where(s_loc => (s_loc.Value != null))
                        .Select(s_loc => s_loc.Key)
                        .ToList();
   }

   private static List<Survivor> GetFloatingSurvivors() {
      return GetSurvivorLocations()
                        .Where(s_loc => (s_loc.Value == null))
                        .Select(s_loc => s_loc.Key)
                        .ToList();
   }

   public static void SetSurvivorContacted(Survivor s) {
      // Resets the contact clock that ContactableSurvivors measures from.
      GameState.Globals[last_contact_date] = GameManager.CurrentDate;
      GameState.Globals[last_survivor_contacted] = s;
   }

   private static List<Survivor> ContactableSurvivors() {
      List<Survivor> survivors = new List<Survivor>();

      // Returns every placed survivor only once more than 24 hours have passed since the last
      // contact; before that the list is empty.
      if ((GameManager.CurrentDate - GameState.Globals.GetValue<DateTime>(last_contact_date)).TotalHours > survivor_contact_delay) {
         survivors = GetSurvivorsInLocations();
      }

      return survivors;
   }

   private static bool queueDiscovery(Survivor s, LocationManager.Location loc, SurvivorManager.SurvivorCollection discoverers, bool attracted) {
      if (s != null) {
         // Each key is added only when absent, so a survivor already carrying found_location,
         // discoverers or attracted keeps the older value.
         if (!s.CustomValues.ContainsKey("found_location"))
            s.CustomValues.Add("found_location", loc);

         if (!s.CustomValues.ContainsKey("discoverers"))
            s.CustomValues.Add("discoverers", discoverers);

         if (!s.CustomValues.ContainsKey("attracted"))
            s.CustomValues.Add("attracted", attracted);

         SurvivorManager.QueuePoolSurvivorDiscovery(s);
         // After queueing, the survivor leaves the location map and is neither placed nor
         // floating; the discovery clock is reset, which postpones attraction.
         removeSurvivorFromPoolHelper(s);
         GameState.Globals[last_discovery_date] = GameManager.CurrentDate;
         return true;
      }
      // false is returned only for a null survivor.
      return false;
   }

   public static bool tryToDiscoverSurvivorAtLocation(LocationManager.Location loc, SurvivorManager.SurvivorCollection discoverers) {
      // Refuses unless Initialise has run in this session or a saved game is being played, since
      // the Globals entries may not exist otherwise.
      if (!initialised && !DataManager.IsPlayingSavedGame) return false;

      // Picks one random survivor placed at loc; when Random yields null, nothing is queued and
      // the result is false.
      return queueDiscovery(GetSurvivorsAtLocation(loc).Random(), loc, discoverers, false);
   }

   public static bool tryToAttractSurvivor(bool force, LocationManager.Location loc, SurvivorManager.SurvivorCollection discoverers) {
      if (!initialised && !DataManager.IsPlayingSavedGame) return false;

      // Attraction needs force or more than 12 hours since the last discovery of either kind; it
      // draws from floaters only and flags the survivor as attracted.
      if (force || (hoursSinceLastDiscovery() > survivor_attraction_delay)) {
         var floaters = GetFloatingSurvivors().Shuffled();
         // FirstOrDefault on the shuffled floaters gives a random one, or null when none float,
         // which returns false.
         return queueDiscovery(floaters.FirstOrDefault(), loc, discoverers, true);
      }

      return false;
   }

   private static void removeSurvivorFromPoolHelper(Survivor s) {
      Dictionary<Survivor, LocationManager.Location> currLocations = GetSurvivorLocations();
      if ((s != null) && currLocations.ContainsKey(s)) {
         currLocations.Remove(s);
      }
   }

   /// <summary>
   /// Dumps names and locations (FLOATING for null), counts, the rejected names, meddle reports and
   /// caravan kills to the debugger.
   /// </summary>
   public static void OutputSurvivorLocations() {
      DebugHelper dh = new DebugHelper("Survivor pool locations", 30);
      foreach (var kvp in GetSurvivorLocations()) {
         string loc = kvp.Value == null ? "FLOATING" : kvp.Value.GetNameAndAddress(false);
         dh.Add(kvp.Key.Name, loc);
      }
      dh.Add("Survivors in locs", GetSurvivorsInLocations().Count());
      dh.Add("Floaters", GetFloatingSurvivors().Count);
      dh.Add("Rejected", GetRejectedSurvivors().GetStringSeq());
      // A direct cast of the same entry ShiftSurvivors reads with GetValue.
      dh.Add("Last shift", ((DateTime)(GameState.Globals[last_survivor_move])).ToLongDateString());

      dh.Add("Hours since meddle", hoursSinceLastMeddle());
      dh.Add("Meddles: Traps", GetTrappedLocations().Count);
      foreach(var kvp in GetTrappedLocations()) { dh.Add("Trapped: " + kvp.Key.GetNameAndAddress(false), kvp.Value); }
      dh.Add("Meddles: Stolen", GetStolenLocations().Count);
      foreach (var kvp in GetStolenLocations()) { dh.Add("Stolen: " + kvp.Key.GetNameAndAddress(false), kvp.Value); }

      dh.Add("Caravan helping", ZafehouseScript_Dilemma_Caravan.isHelping());
      dh.Add("Caravan kills", GetRejectedDeathLocations().Count);
      foreach (var kvp in GetRejectedDeathLocations()) { dh.Add("Caravan kill: " + kvp.Value, kvp.Key.GetNameAndAddress(false)); }

      dh.OutputToDebugger();
   }
}
