/*
 * Tracks the traps placed outdoors at each location. It keeps a per-location trap list in the
 * game's global store and a running count on each location. Initialise creates the dictionary
 * under a fixed key if it is absent and sets each accessible location's outdoor trap limit. The
 * getters call Initialise lazily when the dictionary or a limit is missing, so globals from a
 * cleared game are rebuilt on first use. Placing and removing a trap update the list and the
 * location's OutdoorTrapCount together. Firing a trap spends one use, damages each zombie given
 * and removes the trap once its uses run out.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.ZombieManager;

public static class OutdoorTrapHelper
    {
        /// <summary>
        /// Key of the Location-to-trap-list dictionary in GameState.Globals, so the lists live with
        /// the game's globals rather than in a static field.
        /// </summary>
        private static string trapLocDictKey = "traps_at_locations_key";
        /// <summary>
        /// Set by Initialise and read only to decide whether a repeat call throws.
        /// </summary>
        private static bool initialised = false;

        public static void Initialise()
        {
            // A game cleared since (its globals with it) is set up again
            if (initialised && GameState.Globals.ContainsKey(trapLocDictKey))
                throw new Exception("OutdoorTrapHelper already initialised");

            if (!GameState.Globals.ContainsKey(trapLocDictKey))
                GameState.Globals[trapLocDictKey] = new Dictionary<Location, List<Location.Room.Trap>>();

            foreach (Location loc in GameState.Locations.AllLocations.GetAccessible())
            {
                // One outdoor trap slot per ten indoor traps, rounded up: a maximum of 25 gives
                // ceil(2.5) = 3, and a maximum of 0 stays 0.
                loc.MaxOutdoorTrapCount = (int)Math.Ceiling(loc.GetMaximumTraps() / 10f);
            }
            initialised = true;
        }

        public static int GetMaxOutdoorTrapCount(Location loc)
        {
            // A limit of zero is read as not yet set up, which triggers Initialise.
            if (loc.MaxOutdoorTrapCount == 0)
                Initialise();
            return loc.MaxOutdoorTrapCount;
        }

        private static Dictionary<Location, List<Location.Room.Trap>> GetTrapDict()
        {
            if (!GameState.Globals.ContainsKey(trapLocDictKey))
                Initialise();
            return GameState.Globals.GetValue<Dictionary<Location, List<Location.Room.Trap>>>(trapLocDictKey);
        }

        public static List<Location.Room.Trap> GetTrapsAtLocation(Location loc)
        {
            Dictionary<Location, List<Location.Room.Trap>> traps = GetTrapDict();
            // An empty list is created and stored on first request, so callers get a list that is
            // already held in the dictionary and can be changed in place.
            if (!traps.ContainsKey(loc))
                traps[loc] = new List<Location.Room.Trap>();
            return traps[loc];
        }

        public static void SetOutdoorTrap(Location loc, Location.Room.Trap trap)
        {
            List<Location.Room.Trap> traps = GetTrapsAtLocation(loc);
            traps.Add(trap);
            // OutdoorTrapCount must move with the list; RemoveOutdoorTrap takes it back down only
            // when the trap was actually in the list.
            loc.OutdoorTrapCount += 1;
            GetTrapDict()[loc] = traps;
        }

        public static void RemoveOutdoorTrap(Location loc, Location.Room.Trap trap)
        {
            List<Location.Room.Trap> traps = GetTrapsAtLocation(loc);
            if (traps.Contains(trap))
            {
                traps.Remove(trap);
                loc.OutdoorTrapCount -= 1;
                GetTrapDict()[loc] = traps;
            }
        }

        public static OutdoorTrapResult FireOutdoorTrap(Location loc, Location.Room.Trap trap, ZombieCollection zs)
        {
            // The use is spent before any zombie is hit, so a trap with 1 use fires once, reports
            // usesLeft 0 and is removed.
            trap.Uses -= 1;
            OutdoorTrapResult result = new OutdoorTrapResult();
            foreach (Zombie z in zs)
            {
                BattleManager.DamageResult dmg = BattleManager.ApplyTrapToZombie(trap, z);
                // A killed zombie counts only as killed. A zombie counts as wounded only if it
                // survived with at least one affected limb, and one with no affected limbs counts
                // as neither.
                if (dmg.ZombieKilled)
                    result.zsKilled++;
                else if (dmg.AffectedLimbs.Count > 0)
                    result.zsWounded++;
            }
            result.usesLeft = trap.Uses;
            if (trap.Uses <= 0)
                RemoveOutdoorTrap(loc, trap);
            return result;
        }

        public static Location.Room.Trap CreateTrap(Location.Room.Trap.TrapDamageMagnitude damage, Location.Room.Trap.TrapImmobilisationMagnitude slowdown, int targets, int uses, string name)
        {
            return BattleManager.CreateTrap(damage, slowdown, targets, uses, name);
        }

        public static void OutputOutdoorTrapStatus()
        {
            DebugHelper dh = new DebugHelper("Outdoor Trap Status");
            foreach (KeyValuePair<Location, List<Location.Room.Trap>> kv in GetTrapDict())
            {
                dh.Add(kv.Key.GetNameAndAddress(false), kv.Value.Count());
            }
            dh.OutputToDebugger();
        }
    }
