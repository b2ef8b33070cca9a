/*
 * Runs the "Trapped" dilemma: zombies break into a weakly barricaded storage room at a crowded
 * location, and the group must choose between locking a survivor in and rushing to help.
 * Dilemma_Trapped_Initialise seeds the persistent cooldown values in GameState.Globals.
 * Dilemma_Trapped_Conditions checks the game mode, the cooldown and the hour, then picks the
 * location, room, entrance and victim, and the description and answer handlers read that choice
 * back from the static d_ fields. Each answer builds one or two impromptu battles from
 * uniform-strength zombies and turns the BattleResult into narrative text through the string
 * helpers. It then adjusts survivor experience and writes a high-priority diary entry, while the
 * tracker records the setup, the chosen answer and the pre-battle items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using System.Windows.Forms;
using static Tortevik.LocationManager;

public class ZafehouseScript_Dilemma_Trapped
{
    /// <summary>
    /// Fetched in Dilemma_Trapped_Initialise. The other handlers and DoMainBattle use it without a
    /// null check, so Initialise must run before any of them.
    /// </summary>
    private static DilemmaTracker tracker;
    /// <summary>
    /// The dilemma is offered only in these two game modes; any other mode makes
    /// Dilemma_Trapped_Conditions return false at once.
    /// </summary>
    private static List<Tortevik.GameManager.GameModes> gameModes = new List<Tortevik.GameManager.GameModes>()
        {
            Tortevik.GameManager.GameModes.Rescue,
            Tortevik.GameManager.GameModes.Survive
        };

    /// <summary>
    /// The d_ fields carry the scene chosen in Dilemma_Trapped_Conditions over to the description
    /// and answer handlers, which read it rather than recomputing it. That scene is the location,
    /// room, entrance word ("window" or "door") and victim. Nothing here clears them after a
    /// dilemma, so a later LongDescription reuses them instead of taking its fallback.
    /// </summary>
    private static Location d_location = null;
    private static Location.Room d_room = null;
    private static string d_attacked_entrance = null;
    private static Tortevik.SurvivorManager.Survivor d_lamb = null;

    /// <summary>
    /// Writes the persisted trap state to the debugger. It unboxes LastTrapped, TrappedDelayDay and
    /// TrappedDelayHour directly, so Dilemma_Trapped_Initialise must have stored those globals
    /// first; the three reference values print "None" while still null.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        EntryBuilder builder = new EntryBuilder(null);
        builder.AddString("--- Trapped Status ---");
        builder.AddString("Last location: " + ((Location)GameState.Globals["TrappedLocation"] == null ? "None" : ((Location)GameState.Globals["TrappedLocation"]).Name));
        builder.AddString("Last room: " + ((Location.Room)GameState.Globals["TrappedRoom"] == null ? "None" : ((Location.Room)GameState.Globals["TrappedRoom"]).Name));
        builder.AddString("Last trap date: " + ((DateTime)GameState.Globals["LastTrapped"]).ToString());
        builder.AddString("Last trapped survivor: " + ((Tortevik.SurvivorManager.Survivor)GameState.Globals["TrappedLamb"] == null ? "None" : ((Tortevik.SurvivorManager.Survivor)GameState.Globals["TrappedLamb"]).Name));
        builder.AddString("Next potential trapping (days): " + ((int)GameState.Globals["TrappedDelayDay"]).ToString());
        builder.AddString("Next potential trap hour: " + ((int)GameState.Globals["TrappedDelayHour"]).ToString());
        builder.WriteToDebugger();
    }

    public static List<string> Dilemma_Trapped_Initialise(ref Tortevik.EventsManager.Dilemma _d)
    {
        // Keyed on the dilemma's short description and kept in the static field, so every handler
        // below records into this same tracker.
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

        // The returned identifiers name the answers offered; the first two match the
        // Dilemma_TrappedAnswer and Dilemma_TrappedAnswer2 handler prefixes below.
        List<string> answers = new List<string>();

        answers.Add("TrappedAnswer");
        answers.Add("TrappedAnswer2");
        answers.Add("TrappedAnswer3");
        answers.Add("TrappedAnswer4");

        // A default DateTime makes the day gap in Conditions very large, so the day cooldown does
        // not block the first trap; only the hour check does.
        GameState.Globals["LastTrapped"] = new DateTime();
        GameState.Globals["TrappedRoom"] = null;
        GameState.Globals["TrappedRoomEntrance"] = null;
        GameState.Globals["TrappedLamb"] = null;
        GameState.Globals["TrappedLocation"] = null;

        GameState.Globals["TrappedDelayDay"] = GameManager.Random.Next(0, 1);
        // The first trap can only fire when the game clock's hour is 20; after a trap, Conditions
        // replaces this with a random hour.
        GameState.Globals["TrappedDelayHour"] = 20;

        _d.PhotoTexture = InterfaceManager.TextureAssets["trapped_1_hands.jpg"];

        return answers;
    }

    /// <summary>
    /// Returns true when the dilemma should fire now. As a side effect it records the chosen scene
    /// in the d_ fields and in the globals. Locations are scanned in AllLocations order and the
    /// first one that qualifies wins.
    /// </summary>
    public static bool Dilemma_Trapped_Conditions(ref Tortevik.EventsManager.Dilemma _d)
    { 
        if (!gameModes.Contains(GameState.GameMode))
        {
            return false;
        }

        TimeSpan diff = new TimeSpan();
        // Only whole days of the gap are compared. With a delay of 1, a trap at 14:00 on day 3
        // makes the next one possible from 14:00 on day 4, and the hour check must still match.
        diff = GameManager.CurrentDate - ((DateTime)GameState.Globals["LastTrapped"]);

        // control how often trapped survivor events occur
        if (diff.Days < (int)GameState.Globals["TrappedDelayDay"])
        {
            return false;
        }

        // control hour trap can happen
        if ((int)GameState.Globals["TrappedDelayHour"] != GameManager.CurrentDate.Hour)
        {
            return false;
        }

        foreach (Location loc in GameState.Locations.AllLocations)
        {
            // we want locations that are quite populated, where the zombies have been watching for a while
            if (loc.Survivors.Count >= 3 && loc.GetZombieCount() == 0 && loc.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.Spotted).Count >= 5)
            {
                // verify that none of the survivors are combat ready
                if (loc.Survivors.Where(s => s.BreachingCombatMode).Count() != 0)
                {
                    continue;
                }

                // AttackedRoom already requires a weak entrance into the room, so entrance is
                // non-null whenever attacked is non-null.
                Location.Room attacked = AttackedRoom(loc);
                string entrance = GetEntrance(loc, attacked);
                Tortevik.SurvivorManager.Survivor lamb = GetLeastPopularSurvivor(loc.Survivors);

                // If no storage room or no victim is found, the loop moves on to the next location
                // rather than returning false.
                if (attacked != null && lamb != null)
                {
                    d_attacked_entrance = entrance;
                    d_lamb = lamb;
                    d_room = attacked;
                    d_location = loc;
                    _d.Location = loc;

                    // update trackers to store the delay so this event won't happen too often
                    GameState.Globals["TrappedDelayDay"] = 1;
                    GameState.Globals["TrappedDelayHour"] = GameManager.Random.Next(0, 23);
                    GameState.Globals["LastTrapped"] = GameManager.CurrentDate;
                    // Stored in the globals as well, so OutputDilemmaStatus can report the last
                    // trap.
                    GameState.Globals["TrappedRoom"] = d_room;
                    GameState.Globals["TrappedLamb"] = lamb;
                    GameState.Globals["TrappedLocation"] = loc;
                    GameState.Globals["TrappedRoomEntrance"] = entrance;
                    return true;
                }
            }
        }

        return false;
    }

    public static string Dilemma_Trapped_ShortDescription( ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Trapped";
    }

    public static string Dilemma_Trapped_LongDescription( ref Tortevik.EventsManager.Dilemma _d)
    {
        // Fallback for when no scene has been chosen yet. It takes the selected location, a random
        // room and entrance, and the first living survivor, so it needs a selected location and at
        // least one living survivor.
        if (d_location == null)
        {
            d_location = GameState.Locations.SelectedLocation;
            _d.Location = d_location;
            d_room = d_location.GetRandomRoom();
            // Unlike GetEntrance, this ignores barricade strength and only turns IsWindow into the
            // word used in the text.
            d_attacked_entrance = ((Location.Entry)d_room.GetRandomEntrance()).IsWindow ? "window" : "door";
            d_lamb = GameState.Survivors.LivingSurvivors[0];
        }

        string msg = "We can hear " + d_lamb.Name + " shouting for help from the " + d_room.Name.ToLower() + ". A bunch of zombies must have " +
            "got in through the unbarricaded " + d_attacked_entrance + ". \n\n" +
            "We don't know how many zombies are in there, but we can lock the door from the outside. This would trap " + d_lamb.Name + " inside, " +
            "but it will give us time to prepare. ";

        // Registers the location with the tracker each time the description is produced.
        tracker.Initialise(d_location);

        return msg;
    }

    public static string Dilemma_Trapped_OnClick( ref Tortevik.EventsManager.Dilemma _d)
    {
        return null;
    }

    public static string Dilemma_TrappedAnswer_ShortDescription( ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Lock the door.";
    }

    public static string Dilemma_TrappedAnswer_OnClick( ref Tortevik.EventsManager.Dilemma _d)
    {
        string resolution = null;

        // Copies the static scene into locals. The diary text dereferences them, so Conditions or
        // the LongDescription fallback must have set them.
        string attacked_entrance = d_attacked_entrance;
        Location.Room attacked = d_room;
        Tortevik.SurvivorManager.Survivor lamb = d_lamb;
        Location loc = d_location;

        string diary = "We were careless. We hadn't barricaded the " + attacked_entrance + " leading into the " +
            attacked.Name.ToLower() + ". We heard " + lamb.Name + " screaming for help, but it was too late. \n\n" + 
            "We decided to lock the door from the outside. ";

        // Zombies in the room are 3 plus a quarter of the spotted adjacent zombies, rounded up; 10
        // spotted gives 3 + ceil(2.5) = 6.
        int zombies = 3 + (int)Math.Ceiling(loc.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.Spotted).Count * 0.25f);
        // The victim fights alone against zombies of strength 1.
        Tortevik.BattleManager.BattleResult br = LambBattle(loc, lamb, zombies, 1);

        int lamb_kills = NumberOfZombiesKilledByLamb(br, lamb);
        // Zombies left to break out: with 6 in the room and 2 killed by the victim, 4 go on to
        // face the rest of the group.
        int remaining_zs = zombies - lamb_kills;
        
        resolution += "\n\n" + LambBattleString(br, lamb, loc);

        if (br.SurvivorsWon)
        {
            resolution += "\n\n" + lamb.HeShe() + " knew we'd locked " + lamb.HimHer().ToLower() + " in there and is understandably distraught. Would " +
                lamb.HeShe().ToLower() + " have done the same to someone else? ";

            // Only a surviving victim triggers this negative experience, and in that case no
            // second battle is fought.
            HelperFunctions.ApplyNegativeExperienceOnSurvivor(d_location.Survivors, lamb, 5, null);
        }
        else
        {
            if (remaining_zs > 0)
            {
                // The group fights the escaped zombies at half strength, so each zombie the victim
                // killed before dying shrinks this follow-up fight.
                Tortevik.BattleManager.BattleResult br2 = DoMainBattle(loc, loc.Survivors, remaining_zs, 0.5f);
                resolution += MainBattleString(br2, loc);
            } else
            {
                // When the victim killed every zombie before dying, no second battle is fought.
                resolution += lamb.Name + " may have died, but " + lamb.HeShe().ToLower() + " took them all down with " + lamb.HimHer().ToLower() + ". ";
            }
        }

        // The group's reactions are added in every outcome, whether the victim lived or died, and
        // they come before the battle resolution in the diary text.
        diary += ApplySacrificalLambExperience(loc.Survivors, lamb);

        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(diary + resolution, 
            loc, Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.High));

        // Records which answer was taken, keyed on the dilemma's short description.
        tracker.StoreChoice(_d.ShortDescription);

        return null;
    }

    public static string Dilemma_TrappedAnswer2_ShortDescription( ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Run in and help.";
    }

    public static string Dilemma_TrappedAnswer2_OnClick( ref Tortevik.EventsManager.Dilemma _d)
    {
        string resolution = null;

        string attacked_entrance = d_attacked_entrance;
        Location.Room attacked = d_room;
        Tortevik.SurvivorManager.Survivor lamb = d_lamb;
        Location loc = d_location;

        string diary = "We were careless. We hadn't barricaded the " + attacked_entrance + " leading into the " +
            attacked.Name.ToLower() + ". We heard " + lamb.Name + " screaming for help - " + lamb.HeShe().ToLower() + " was trapped. \n\n" +
            "Unprepared for a battle, we ran to help anyway.";

        // Zombies faced are 2 plus half the spotted adjacent zombies, rounded up: 5 spotted gives
        // ceil(4.5) = 5, and 10 gives 7. For the same spotted count of four or more, this is never
        // fewer than the room count in "Lock the door".
        int zombies = (int)Math.Ceiling(2d + loc.GetAdjacentZombies(Location.ZombieFilters.Spotted).Count * 0.5);
        // All survivors at the location fight together against zombies of strength 2, twice the
        // strength of the victim's lone fight.
        Tortevik.BattleManager.BattleResult br = DoMainBattle(loc, loc.Survivors, zombies, 2);
        resolution = MainBattleString(br, loc);

        // Gratitude needs the victim alive and at least one other survivor at the location.
        if (!d_lamb.Dead && d_location.Survivors.Count > 1)
        {
            resolution += "\n\n" + d_lamb.Name + " is grateful to those who helped. ";
            HelperFunctions.ApplyPositiveExperienceOnSurvivor(loc.Survivors, lamb, 3, null);
        }

        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(diary + resolution, loc, 
               Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.High));

        tracker.StoreChoice(_d.ShortDescription);

        return null;
    }
    
    /// <summary>
    /// Restarts the day cooldown from the current date without changing the stored room, victim or
    /// hour.
    /// </summary>
    public static void SetLastTrapped()
    {
        Tortevik.GameState.Globals["LastTrapped"] = Tortevik.GameManager.CurrentDate;
    }

    
    /// <summary>
    /// Splits the survivors into those prejudiced against the victim and the rest, applies
    /// experience to each side, and returns a sentence describing their reactions. It returns null
    /// when both groups end up empty.
    /// </summary>
    public static string ApplySacrificalLambExperience(Tortevik.SurvivorManager.SurvivorCollection s_s, Tortevik.SurvivorManager.Survivor lamb)
    {
        string retString = null;
        Tortevik.SurvivorManager.SurvivorCollection non_prejs = new Tortevik.SurvivorManager.SurvivorCollection();
        Tortevik.SurvivorManager.SurvivorCollection prejs = new Tortevik.SurvivorManager.SurvivorCollection();

        // add all survivors that aren't lamb and who aren't prejudiced against lamb
        foreach (Tortevik.SurvivorManager.Survivor s in s_s)
        {
            non_prejs.Add(s);
        }

        // The removal is guarded, so a collection that does not contain the victim is handled too.
        if (non_prejs.Contains(lamb))
        {
            non_prejs.Remove(lamb);
        }

        // Moves each survivor with a prejudice against the victim from non_prejs into prejs.
        foreach (Tortevik.SurvivorManager.Survivor s in s_s.ToList())
        {
            if (Tortevik.SurvivorManager.PrejudicesExists(s, lamb))
            {
                non_prejs.Remove(s);
                prejs.Add(s);
            }
        }

        if (non_prejs.Count > 0)
        {
            // The unhappy group takes negative experience of 1 as a whole.
            non_prejs.ApplyNegativeExperience(1f, null);

            foreach (Tortevik.SurvivorManager.Survivor s1 in non_prejs)
            {
                // Each pairing of an unhappy survivor with a prejudiced one gets negative
                // experience of 2, applied to a two-member collection.
                foreach (Tortevik.SurvivorManager.Survivor s2 in prejs)
                {
                    if (s1 != s2)
                    {
                        GetPairInCollection(s1, s2).ApplyNegativeExperience(2f, null);
                    }
                }
            }

            // Matches the verb to the group size: "was" for one survivor, "were" for several.
            string was = "was";
            if (non_prejs.Count > 1)
            {
                was = "were";
            }

            // The sentence reads "<unhappy group> was/were unhappy about locking <victim> in with
            // the zombies", continued with " but " when a prejudiced sentence follows, otherwise
            // ended with a full stop.
            retString += non_prejs.ToString() + " " + was + " unhappy about locking " + lamb.Name + " in with the zombies";

            if (prejs.Count > 0)
            {
                retString += " but ";
            } else
            {
                retString += ". ";
            }
        }

        if (prejs.Count > 0)
        {
            // Prejudiced survivors gain experience of 2 together.
            prejs.ApplyPositiveExperience(2f, null);
            retString += prejs.ToString() + " didn't much like " + lamb.HimHer().ToLower() + " anyway.";
        }

        return retString;
    }
    
    /// <summary>
    /// Builds a collection of exactly two survivors, so the collection's experience methods act on
    /// that single pair.
    /// </summary>
    public static Tortevik.SurvivorManager.SurvivorCollection GetPairInCollection(Tortevik.SurvivorManager.Survivor s1, Tortevik.SurvivorManager.Survivor s2)
    {
        Tortevik.SurvivorManager.SurvivorCollection coll = new Tortevik.SurvivorManager.SurvivorCollection()
        {
            s1, s2
        };

        return coll;
    }
    
    /// <summary>
    /// Returns the first room in loc.Rooms order whose purpose is Storage and that has an entrance
    /// with barricade strength under 10, or null when there is none.
    /// </summary>
    private static Location.Room AttackedRoom(Location loc)
    {
        Location.Room r = null;

        foreach (Location.Room room in loc.Rooms)
        {
            if (room.Purpose == Location.Room.Purposes.Storage || room.Purpose == Location.Room.Purposes.Storage)
            {
                if (GetEntrance(loc, room) != null)
                {
                    r = room;
                    break;
                }
            }
        }

        return r;
    }
    
    /// <summary>
    /// Checks every entrance leading into the room. The loop does not stop at a match, so when
    /// several qualify, the last one in loc.Entrances decides between "window" and "door". It
    /// returns null if no entrance is weaker than 10.
    /// </summary>
    private static string GetEntrance(Location loc, Location.Room room)
    {
        string entrance = null;

        foreach (Location.Entrance e in loc.Entrances)
        {
            if (e.LeadsToRoom == room)
            {
                if (e.BarricadeStrength < 10)
                {
                    if (e.IsWindow)
                    {
                        entrance = "window";
                    }
                    else
                    {
                        entrance = "door";
                    }
                }
            }
        }

        return entrance;
    }

    /// <summary>
    /// Sums each survivor's relationship scores, Relationships[s1, s2], toward every other
    /// survivor, truncating each to int, and keeps the lowest total. Earlier survivors win ties
    /// because the comparison is strict.
    /// </summary>
    private static Tortevik.SurvivorManager.Survivor GetLeastPopularSurvivor(Tortevik.SurvivorManager.SurvivorCollection loc_survivors)
    {
        Tortevik.SurvivorManager.Survivor unpop = null;
        // Starting at 51 means a survivor is picked only if their total is below 51. An empty
        // collection, or totals all at 51 or more, gives null. Example: scores of 20 and 15 total
        // 35, which beats 51.
        int lowest_score = 51;

        foreach (Tortevik.SurvivorManager.Survivor s1 in loc_survivors)
        {
            int score = 0;
            foreach (Tortevik.SurvivorManager.Survivor s2 in loc_survivors)
            {
                if (s1 != s2)
                {
                    score += (int)Tortevik.SurvivorManager.Relationships[s1, s2].Score;
                }
            }

            if (score < lowest_score)
            {
                unpop = s1;
                lowest_score = score;
            }
        }

        if (lowest_score > 51)
        {
            return null;
        }

        return unpop;
    }

    /// <summary>
    /// Builds z_s zombies with all four constructor values set to strength and fights them against
    /// a collection holding only the victim. It then plays the battle audio and cleans up before
    /// returning the result for narration.
    /// </summary>
    private static Tortevik.BattleManager.BattleResult LambBattle(Location loc, Tortevik.SurvivorManager.Survivor lamb, int z_s, float strength)
    {
        Tortevik.ZombieManager.ZombieCollection zcoll = new Tortevik.ZombieManager.ZombieCollection();

        for (int i = 0; i < z_s; i++)
        {
            float med = strength;
            zcoll.Add(new Tortevik.ZombieManager.Zombie(med, med, med, med));
        }

        Tortevik.SurvivorManager.SurvivorCollection scoll = new Tortevik.SurvivorManager.SurvivorCollection();
        scoll.Add(lamb);

        // Set immediately before the simulation; DoMainBattle sets its own text before its fight.
        Tortevik.BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Locked inside room and left to die";

        Tortevik.BattleManager.BattleResult br = Tortevik.BattleManager.DoImpromptuBattleSimulation(scoll, zcoll, loc, -1);
        Tortevik.BattleManager.BattleNarrativeParser bp = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);
        CombatHelpers.PlayBattleAudio(br, bp, scoll, loc, false);

        Tortevik.BattleManager.CleanUpAfterImpromptuBattle(scoll, false);

        return br;
    }

    /// <summary>
    /// Counts the victim's attacks flagged as killing a zombie; the caller subtracts this from the
    /// number of zombies placed in the room.
    /// </summary>
    private static int NumberOfZombiesKilledByLamb(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor lamb)
    {
        int leftover_zs = 0;
        foreach (Tortevik.ZombieManager.Zombie.DamageResult dr in br.SurvivorBattleResults[lamb].AttacksAgainstZombiesResults)
        {
            if (dr.ZombieKilled)
            {
                leftover_zs++;
            }
        }

        return leftover_zs;
    }

    private static string LambBattleString(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor lamb, Location loc)
    {
        Tortevik.BattleManager.BattleNarrativeParser bp = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);

        int total_zs = bp.GetTotalZombiesInvolved();
        string avenge = null;

        string lamb_weapon = bp.GetSurvivorMostPopularWeapon(lamb).Name;
        string lamb_wounds = GetMajorBlowsOnSurvivor(br, lamb);
        string zomb_wounds = null;

        // The list is ordered by damage, highest first by default, so element 0 is the zombie the
        // victim hurt most. It is empty if the victim landed no attack, which leaves zomb_wounds
        // null and skips the weapon sentence.
        List<Tortevik.ZombieManager.Zombie> most_hurt = ZombieThatReceivedMostDamageBySurvivor(br, lamb, loc);

        if (most_hurt.Count > 0)
        {
            zomb_wounds = GetMajorBlowsOnZombie(br, lamb, most_hurt[0]);
        }

        if (br.SurvivorsWon)
        {
            avenge += lamb.Name + " not only held them back, " + lamb.HeShe().ToLower() + " wiped all " + 
                HelperFunctions.NounToPluralWithCount(total_zs, "zombie", "zombies").ToLower() + " out. ";

            if (lamb_weapon != null && zomb_wounds != null)
            {
                avenge += "Using a " + lamb_weapon.ToLower() + " " + lamb.HeShe().ToLower() + " focused on one zombie, causing massive damage to its " + 
                    zomb_wounds.ToLower() + ". ";
            }

            if (lamb_wounds != null)
            {
                avenge += lamb.HeShe() + " ended up with a " + lamb_wounds;
            }
            else
            {
                avenge += "Remarkably, " + lamb.HeShe().ToLower() + " came through without any major injuries";
            }

            // The sentence ends with an infection clause when anyone in the battle was infected,
            // otherwise with a full stop.
            if (br.SurvivorsInfected.Count > 0)
            {
                avenge += ", but more seriously, " + lamb.HeShe().ToLower() + " has been infected.";
            }
            else
            {
                avenge += ". ";
            }
        }
        else
        {
            // The room name comes from the static d_room rather than from a parameter.
            avenge += "\n\n" + "It didn't take long - in a few moments, they tore " + lamb.HimHer().ToLower() + " to shreds and burst out of the " +
                d_room.Name.ToLower() + ". ";
        }

        return avenge;
    }
   
    /// <summary>
    /// Same construction as LambBattle, but for a whole survivor collection. It first records the
    /// location's obviously visible items with the tracker, before any fighting.
    /// </summary>
    private static Tortevik.BattleManager.BattleResult DoMainBattle(Location loc, Tortevik.SurvivorManager.SurvivorCollection s_coll, 
            int remaining_zs, float strength)
    {
        tracker.StorePreBattleItemLoadout(loc.GetAllItems().GetItemsOfVisibility(Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious));
        Tortevik.ZombieManager.ZombieCollection zcoll = new Tortevik.ZombieManager.ZombieCollection();

        for (int i = 0; i < remaining_zs; i++)
        {
            float med = strength;
            zcoll.Add(new Tortevik.ZombieManager.Zombie(med, med, med, med));
        }

        Tortevik.BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Trying to help the survivor trapped in room";

        Tortevik.BattleManager.BattleResult br = Tortevik.BattleManager.DoImpromptuBattleSimulation(s_coll, zcoll, loc, -1);
        Tortevik.BattleManager.BattleNarrativeParser bp = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);
        CombatHelpers.PlayBattleAudio(br, bp, s_coll, loc, false);

        Tortevik.BattleManager.CleanUpAfterImpromptuBattle(s_coll, false);

        return br;
    }

    /// <summary>
    /// Collects the distinct non-null weapons the survivor attacked with, in order of first use.
    /// </summary>
    private static Tortevik.ItemManager.ItemCollection GetWeps(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor s)
    {
        Tortevik.ItemManager.ItemCollection items = new Tortevik.ItemManager.ItemCollection();

        Tortevik.BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
        foreach (Tortevik.ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults)
        {
            Tortevik.ItemManager.Item weapon = null;

            if (dr.WeaponUsed != null)
            {
                weapon = dr.WeaponUsed;
            }

            if (weapon != null && !items.Contains(weapon))
            {
                items.Add(weapon);
            }
        }

        return items;
    }

    /// <summary>
    /// Collects the distinct names of serious, critical or fatal injuries the survivor took. It
    /// returns null for none, the single name for one, and a list joined by GetStringSeq for
    /// several.
    /// </summary>
    public static string GetMajorBlowsOnSurvivor(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor s)
    {
        Tortevik.BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
        List<string> wounds = new List<string>();

        foreach (Tortevik.SurvivorManager.Survivor.DamageResult dr in sbr.AttacksFromZombiesResults)
        {
            foreach (Tortevik.SurvivorManager.Injury injury in dr.Injuries)
            {
                if (injury.InjuryMagnitude == Tortevik.SurvivorManager.Injury.InjuryMagnitudes.Fatal || injury.InjuryMagnitude == Tortevik.SurvivorManager.Injury.InjuryMagnitudes.Critical || 
                    injury.InjuryMagnitude == Tortevik.SurvivorManager.Injury.InjuryMagnitudes.Serious)
                {
                    if (!wounds.Contains(injury.Name))
                    {
                        wounds.Add(injury.Name);
                    }
                }
            }
        }

        if (wounds.Count > 1)
        {
            return GetStringSeq(wounds);
        } else if (wounds.Count == 1)
        {
            return wounds[0];
        }

        return null;
    }
    
    /// <summary>
    /// Works like GetMajorBlowsOnSurvivor, but for the limbs of zombie z that the survivor hit with
    /// Large damage.
    /// </summary>
    public static string GetMajorBlowsOnZombie(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor s, Tortevik.ZombieManager.Zombie z)
    {
        List<string> dmgLimbs = new List<string>();

        Tortevik.BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
        foreach (Tortevik.ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults)
        {
            if (dr.Zombie == z)
            {
                foreach (Tortevik.BattleManager.DamageResult.LimbDamageResult aL in dr.AffectedLimbs)
                {
                    if (aL.DamageMagnitude == Tortevik.BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large ||
                        aL.DamageMagnitude == Tortevik.BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large)
                    {
                        if (!dmgLimbs.Contains(aL.DamagedLimb.Name))
                        {
                            dmgLimbs.Add(aL.DamagedLimb.Name);
                        }
                    }
                }
            }
        }

        if (dmgLimbs.Count > 1)
        {
            return GetStringSeq(dmgLimbs);
        } else if (dmgLimbs.Count == 1)
        {
            return dmgLimbs[0];
        }

        return null;
    }

    /// <summary>
    /// Orders the zombies the survivor attacked by the total raw damage dealt to each. It repeats
    /// passes of adjacent swaps until a pass finds no pair out of order. With the default
    /// reverse=true the most damaged zombie comes first; false puts the least damaged first. Each
    /// comparison rescans the attack list to recompute both totals.
    /// </summary>
    public static List<Tortevik.ZombieManager.Zombie> ZombieThatReceivedMostDamageBySurvivor(Tortevik.BattleManager.BattleResult br, 
        Tortevik.SurvivorManager.Survivor s, Location loc, bool reverse = true)
    {
        List<Tortevik.ZombieManager.Zombie> az = AttackedZombiesBySurvivor(br, s);

        bool c = true;

        while (c)
        {
            c = false;

            for (int i = 1; i < az.Count; i++)
            {
                int d = GetTotalDamageAgainstZombie(br, az[i], s, loc);
                int d1 = GetTotalDamageAgainstZombie(br, az[i - 1], s, loc);

                if (!reverse)
                {
                    if (d < d1)
                    {
                        c = true;
                    }

                } else
                {
                    if (d > d1)
                    {
                        c = true;
                    }
                }

                if (c)
                {
                    Swap(az, i, i - 1);
                }
            }
        }

        // Writes each zombie's total damage, in sorted order, to the debug log.
        foreach (Tortevik.ZombieManager.Zombie z in az)
        {
            Tortevik.DebugManager.Log.Write("Z: " + GetTotalDamageAgainstZombie(br, z, s, loc));
        }

        return az;
    }

    /// <summary>
    /// Lists each zombie the survivor attacked once, in order of the first attack on it.
    /// </summary>
    public static List<Tortevik.ZombieManager.Zombie> AttackedZombiesBySurvivor(Tortevik.BattleManager.BattleResult br, Tortevik.SurvivorManager.Survivor s)
    {
        List<Tortevik.ZombieManager.Zombie> coll = new List<Tortevik.ZombieManager.Zombie>();
        Tortevik.BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];

        foreach (Tortevik.ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults)
        {
            if (!coll.Contains(dr.Zombie))
            {
                coll.Add(dr.Zombie);
            }
        }

        return coll;
    }

    /// <summary>
    /// Appends separators to the list's own elements, so the caller's list is changed.
    /// ["arm","leg","head"] becomes ["arm, ","leg and ","head"], and the result is "arm, leg and
    /// head". An empty list gives "".
    /// </summary>
    public static string GetStringSeq(List<string> str_list)
    {
        for (int i = 0; i < str_list.Count; i++)
        {
            if (i == str_list.Count - 2)
            {
                str_list[i] = str_list[i] + " and ";
            } else if (i < str_list.Count - 2)
            {
                str_list[i] = str_list[i] + ", ";
            }
        }

        string str = "";

        foreach (string addable in str_list)
        {
            str += addable;
        }

        return str;
    }

    /// <summary>
    /// Sums RawDamage over the survivor's attacks whose target is z; the result is 0 when there are
    /// none.
    /// </summary>
    public static int GetTotalDamageAgainstZombie(Tortevik.BattleManager.BattleResult br, Tortevik.ZombieManager.Zombie z, 
        Tortevik.SurvivorManager.Survivor s, Location loc)
    {
        int d = 0;

        if (br.SurvivorBattleResults[s].AttacksAgainstZombiesResults.Count > 0)
        {
            foreach (Tortevik.ZombieManager.Zombie.DamageResult dr in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
            {
                if (dr.Zombie == z)
                {
                    d += dr.RawDamage;
                }
            }
        }

        return d;
    }

    /// <summary>
    /// Exchanges two list elements in place; used by the damage sort.
    /// </summary>
    public static void Swap<T>(List<T> to_sort, int pos1, int pos2)
    {
        T temp = to_sort[pos1];
        to_sort[pos1] = to_sort[pos2];
        to_sort[pos2] = temp;
    }

    private static string MainBattleString(Tortevik.BattleManager.BattleResult br, Location loc)
    {
        string resolution = null;

        Tortevik.BattleManager.BattleNarrativeParser bp = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);
        Tortevik.SurvivorManager.Survivor s = bp.FindSurvivorWhoDealtMostDamage();

        if (br.SurvivorsWon)
        {
            resolution += "\n\nWe took them all down. ";

            // The top damage dealer is named only when they have at least two kills.
            if (s != null && bp.GetSurvivorTotalKills(s) >= 2)
            {
                resolution += s.Name + " dealt out the most damage, taking down " + HelperFunctions.NounToPluralWithCount(bp.GetSurvivorTotalKills(s), "zombie", "zombies").ToLower() + " with " + s.HisHer().ToLower() + " " + 
                    bp.GetSurvivorMostPopularWeapon(s).ToString().ToLower() + ". ";
            }

            if (br.SurvivorsKilled.Count > 0)
            {
                // When the only death is the top damage dealer, a pronoun is used because the name
                // already appeared in the previous sentence.
                if (br.SurvivorsKilled.Count == 1 && br.SurvivorsKilled[0] == s)
                {
                    resolution += "\n\nBut it came at a cost - we lost " + br.SurvivorsKilled[0].HimHer().ToLower();
                }
                else
                {
                    resolution += "\n\nBut it came at a cost - we lost " + br.SurvivorsKilled.ToString();
                }

                if (br.SurvivorsInfected.Count > 0)
                {
                    // Infected survivors who died are dropped, so only living infected survivors
                    // are mentioned.
                    Tortevik.SurvivorManager.SurvivorCollection infectedAlive = new Tortevik.SurvivorManager.SurvivorCollection();

                    foreach (Tortevik.SurvivorManager.Survivor s1 in br.SurvivorsInfected)
                    {
                        if (!s1.Dead)
                        {
                            infectedAlive.Add(s1);
                        }
                    }

                    if (infectedAlive.Count > 0)
                    {
                        resolution += ", and " + infectedAlive.ToString() + " " + infectedAlive.HasHave().ToLower() + " been infected. ";
                    } else
                    {
                        resolution += ". ";
                    }
                }
                else
                {
                    resolution += ". ";
                }
            }
            else
            {
                resolution += "\n\nFortunately we didn't lose anyone in the fight";

                if (br.SurvivorsInfected.Count > 0)
                {
                    string has = "has";
                    if (br.SurvivorsInfected.Count > 1)
                    {
                        has = "have";
                    }
                    resolution += " but " + br.SurvivorsInfected.ToString() + " " + has + " been infected. ";
                }
                else
                {
                    resolution += ". ";
                }
            }

            // Corpse notes are possible only when the fight killed zombies, no zombies remain at
            // the location and survivors are still there.
            if (bp.GetTotalZombiesKilled() > 0 && loc.GetZombieCount() == 0 && loc.Survivors.Count > 0)
            {
                // Each kill gives one roll of Random.Next(0, 5), a value from 0 to 4, so each roll
                // has a 1 in 5 chance of a note. The loop stops at the first success, so at most
                // one note is received; with 3 kills the chance is 1 − (4/5)^3 ≈ 49%.
                for (int i = 0; i < bp.GetTotalZombiesKilled(); i++)
                {
                    int r = GameManager.Random.Next(0, 5);

                    if (r == 0)
                    {
                        RescueItemHelpers.ReceiveNoteFromCorpses(d_location);
                        break;
                    }
                }
            }
        }
        else
        {
            resolution += "\n\nEveryone was wiped out. ";
        }

        return resolution;
    }
}
