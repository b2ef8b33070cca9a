/*
 * Runs a one-off "super zombie" dilemma for Rescue games. It decides when the dilemma may appear,
 * picks a quiet occupied location, describes the threat with an estimate from simulated battles,
 * and applies the player's answer. State lives in two static fields and in GameState.Globals
 * entries prefixed MobyDick_. Initialise must run first to create those globals and fetch the
 * tracker, and LongDescription must run before either answer, because it sets the location that
 * the answer handlers and the battle-query helpers read. Accepting runs QuickCombat, a real
 * impromptu battle against one zombie, and its BattleResult is mined by ranking and lookup helpers
 * to build diary text. Refusing only records a refusal.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Tortevik;
using static Tortevik.BattleManager;
using static Tortevik.EventsManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;

public class ZafehouseScript_Dilemma_MobyDick
{
    /// <summary>
    /// Location chosen by LongDescription and reused by both answer handlers and by the helpers
    /// that walk its survivors. It stays null until LongDescription finds a match.
    /// </summary>
    private static Location d_location = null;
    /// <summary>
    /// Tracker for this dilemma, fetched in Initialise. It receives the location, the chosen
    /// answer, the pre-battle item loadout and the battle result variables.
    /// </summary>
    private static DilemmaTracker tracker;

    /// <summary>
    /// Conditions refuses to fire unless the current game mode is in this list, which holds only
    /// Rescue.
    /// </summary>
    private static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>{ GameManager.GameModes.Rescue };

    /// <summary>
    /// Writes every MobyDick_ global to the debugger. It reads keys that Initialise creates, so it
    /// expects Initialise to have run first.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        EntryBuilder debug = new EntryBuilder();

        debug.AddString("--- MobyDick Status ---");
        debug.AddString("Completed: " + GameState.Globals["MobyDick_Completed"].ToString());
        debug.AddString("Refusals: " + GameState.Globals["MobyDick_Refusals"].ToString());
        debug.AddString("Last refusal: " + GameState.Globals["MobyDick_Refusal_Date"].ToString());
        debug.AddString("Moby Dick killed: " + GameState.Globals["MobyDick_Killed"]);
        debug.AddString("Start delay (days): " + GameState.Globals["MobyDick_StartDelay"]);
        debug.AddString("Start hour: " + GameState.Globals["MobyDick_StartHour"]);

        debug.WriteToDebugger();
    }

    #region Evil Dilemma
    /// <summary>
    /// Resets the dilemma's globals and fetches its tracker by short description. It returns the
    /// two answer names, which match the prefixes of the Dilemma_MobyDickAnswer and
    /// Dilemma_MobyDickAnswer2 handlers below.
    /// </summary>
    public static List<String> Dilemma_MobyDick_Initialise(ref Dilemma _d)
    {
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

        List<String> returnList = new List<String>();
        returnList.Add("MobyDickAnswer");
        returnList.Add("MobyDickAnswer2");

        // Completed is set true once the dilemma fires and again by either answer, so the dilemma
        // can appear only once.
        GameState.Globals["MobyDick_Completed"] = false;
        GameState.Globals["MobyDick_Refusals"] = 0;
        GameState.Globals["MobyDick_Refusal_Date"] = new DateTime();
        GameState.Globals["MobyDick_Killed"] = false;
        // Random.Next excludes its upper bound, so the delay is always 1 day and the start hour
        // falls between 5 and 11 inclusive.
        GameState.Globals["MobyDick_StartDelay"] = GameManager.Random.Next(1, 2);
        GameState.Globals["MobyDick_StartHour"] = GameManager.Random.Next(5, 12);
        
        _d.PhotoTexture = InterfaceManager.TextureAssets["mobydick_1_hunter.jpg"];

        return returnList;
    }

    /// <summary>
    /// Fires only in listed game modes, on the exact start hour, once at least StartDelay whole
    /// days have passed since the game began. It also needs some location with more than one
    /// survivor, no zombies and nobody in breaching combat mode. For example, with delay 1 and hour
    /// 7, day 0 never fires and day 1 at 7:00 can.
    /// </summary>
    public static Boolean Dilemma_MobyDick_Conditions(ref Dilemma _d)
    {
        if (!gameModes.Contains(GameState.GameMode))
            return false;

        // TimeSpan.Days counts whole days only, so 1 day 23 hours still counts as 1.
        TimeSpan ts = GameManager.CurrentDate - GameManager.StartDate;

        if (!((Boolean)GameState.Globals["MobyDick_Completed"]) && 
            GameManager.CurrentDate.Hour == (int)GameState.Globals["MobyDick_StartHour"] &&
            ts.Days >= (int)GameState.Globals["MobyDick_StartDelay"])
        {
            foreach (var location in GameState.Locations.AllLocations)
            {
                if (location.Survivors.Count > 1 && location.GetZombieCount() == 0)
                {
                    if (location.Survivors.Where(s => s.BreachingCombatMode).Count() == 0)
                    {
                        // Marking completion here, before any answer is picked, stops the dilemma
                        // from firing again on a later check.
                        GameState.Globals["MobyDick_Completed"] = true;
                        return true;
                    }
                }
            }
        }
        return false;
    }

    public static string Dilemma_MobyDick_ShortDescription(ref Dilemma _d)
    {
        return "MobyDick";
    }

    /// <summary>
    /// Finds the first location that passes the same test as Conditions and stores it in d_location
    /// and on the dilemma. It then builds the text and hands the location to the tracker. Both
    /// answer handlers depend on this having run.
    /// </summary>
    public static string Dilemma_MobyDick_LongDescription(ref Dilemma _d)
    {
        foreach (var location in GameState.Locations.AllLocations)
        {
            if (location.Survivors.Count > 1 && location.GetZombieCount() == 0 && location.Survivors.Where(s => s.BreachingCombatMode).Count() == 0)
            {
                d_location = location;
                _d.Location = location;
                break;
            }
        }

        String text = "A battered, injured man has arrived at the " + d_location.Name.ToLower() + ". He says he's been hunting a zombie for the past month and wants our help. He warns us that this is no ordinary zombie.";
        // Appends a sentence chosen from simulated battles, so the text reflects the current
        // survivors and gear at this location.
        text += CalculateSuccessChance(_d.Location);

        tracker.Initialise(d_location);

        return text;
    }

    /// <summary>
    /// Estimates the fight by running the location's survivors against one simulated zombie with
    /// all four stats at 40. The loop runs 11 times because i goes from 0 to 10 inclusive. The
    /// predictor then grades only the last simulated battle, and any grade outside the four handled
    /// here gives an empty string.
    /// </summary>
    private static string CalculateSuccessChance(Location l)
    {
        string text = "";

        ZombieCollection sim_zombs = new ZombieCollection();

        for (int i = 0; i < 1; i++)
        {
            float stat = 40;
            sim_zombs.Add(new Zombie(stat, stat, stat, stat));
        }
        Zombie impromptu_target = sim_zombs[0];

        // Simulation mode is switched on only around the loop and reset afterwards, so the real
        // battle in QuickCombat is not affected.
        BattleManager.ImpromptuBattleSimulationMode = true;
        
        for (int i = 0; i <= 10; i++)
        {
            BattleManager.DoImpromptuBattleSimulation(l.Survivors, sim_zombs, l);
        }

        BattleManager.ImpromptuBattleSimulationMode = false;

        DilemmaPredictor.Odds odds = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();

        if (odds == DilemmaPredictor.Odds.Fantastic)
            text = "\n\nWe should be able to deal with this so-called super zombie easily.";
        else if (odds == DilemmaPredictor.Odds.Excellent)
            text = "\n\nOur group is prepared, however, there's a chance it'll focus on and kill one of us.";
        else if (odds == DilemmaPredictor.Odds.Average)
            text = "\n\nWe have weapons and able bodies, but this could go either way.";
        else if (odds == DilemmaPredictor.Odds.Poor)
            text = "\n\nGiven our current supplies, this thing will surely kill us all.";
        
        return text;
    }

    /// <summary>
    /// Clicking the dilemma itself does nothing extra and returns no text.
    /// </summary>
    public static string Dilemma_MobyDick_OnClick(ref Dilemma _d)
    {
        return null;
    }

    public static string Dilemma_MobyDickAnswer_ShortDescription(ref Dilemma _d)
    {
        return "Offer to help.";
    }

    /// <summary>
    /// Accepting runs one real battle at d_location, then adds the stranger's motion sensor, rifle
    /// and 30 rounds to the location whatever the outcome. It writes the story and battle text as
    /// one diary entry, marks the dilemma complete and records the choice.
    /// </summary>
    public static string Dilemma_MobyDickAnswer_OnClick(ref Dilemma _d)
    {
        string text = "A man arrived saying he's been hunting some kind of super zombie. We agreed to help him - how dangerous could one zombie be?\n\nRight on cue, a zombie appeared. It was faster and stronger than any we've seen. It tore a hole right through our defences.";

        string result_text = "";

        result_text += QuickCombat(d_location.Survivors, d_location);
        AddAhabSpecialItem();
        AddAhabWeapon();

        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(text + result_text, d_location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
        GameState.Globals["MobyDick_Completed"] = true;
        tracker.StoreChoice(_d.ShortDescription);

        return null;
    }

    public static string Dilemma_MobyDickAnswer2_ShortDescription(ref Dilemma _d)
    {
        return "Send him away.";
    }

    /// <summary>
    /// Refusing writes a short diary entry, marks the dilemma complete and bumps the refusal
    /// counter and date. No battle is fought.
    /// </summary>
    public static string Dilemma_MobyDickAnswer2_OnClick(ref Dilemma _d)
    {
        string text = "A battered, injured man arrived saying he's been hunting some kind of super zombie. He wanted us to help, but we refused. ";

        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(text, d_location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
        GameState.Globals["MobyDick_Completed"] = true;
        MobyDickRefusal();

        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    /// <summary>
    /// Increments the stored refusal count and stamps it with the current game date. It assumes
    /// Initialise stored an int under MobyDick_Refusals.
    /// </summary>
    public static void MobyDickRefusal()
    {
        int refusals = (int)GameState.Globals["MobyDick_Refusals"];
        refusals++;
        GameState.Globals["MobyDick_Refusals"] = refusals;
        GameState.Globals["MobyDick_Refusal_Date"] = GameManager.CurrentDate;
    }

    /// <summary>
    /// Clones the named item from the item database and adds the copy to d_location.
    /// </summary>
    public static void AddAhabSpecialItem()
    {
        Item item = ItemManager.ItemDatabase.GetItemWithName("Motion sensor").Clone(true);

        d_location.AddItem(item);
    }

    public static void AddAhabWeapon()
    {
        Item item = ItemManager.ItemDatabase.GetItemWithName("High-powered rifle").Clone(true);
        d_location.AddItem(item);
        // Each round is a separate clone, so the location gains 30 individual ammunition items.
        for (int i = 0; i < 30; i++)
        {
            Item r_item = ItemManager.ItemDatabase.GetItemWithName(".223R round").Clone(true);
            d_location.AddItem(r_item);
        }
    }
    #endregion

    /// <summary>
    /// Fights the given survivors against one zombie with every stat at 40 and turns the result
    /// into narrative text. With simulation_only, the battle runs in simulation mode, its result is
    /// kept in MobyDick_LastBattleResult, and audio, the achievement, relationship changes and
    /// tracker storage are skipped. Otherwise it records a cause of death for anyone killed. The
    /// text always opens with the stranger's death, followed by optional paragraphs on the fight,
    /// the escape, loot and injuries.
    /// </summary>
    public static string QuickCombat(SurvivorCollection s_coll, Location loc, bool simulation_only = false)
    {
        // Captures the obvious items at the location before the fight so the tracker holds the
        // loadout the battle was fought with.
        tracker.StorePreBattleItemLoadout(loc.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious));

        ZombieManager.ZombieCollection impromptu_sim_zombs = new ZombieManager.ZombieCollection();

        for (int i = 0; i < 1; i++)
        {
            float stat = 40;
            impromptu_sim_zombs.Add(new ZombieManager.Zombie(stat, stat, stat, stat));
        }
        // The single zombie is kept so later lookups can pick out limb damage dealt to this
        // particular target.
        Zombie impromptu_target = impromptu_sim_zombs[0];

        if (simulation_only)
            BattleManager.ImpromptuBattleSimulationMode = true;
        else
            BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting the super zombie with hunter";

        HelperFunctions.SetFuzzyImpromptuDeathCap();

        BattleResult result = BattleManager.DoImpromptuBattleSimulation(s_coll, impromptu_sim_zombs, loc);
        
        BattleNarrativeParser parser = new BattleNarrativeParser(result, loc);

        // Cleanup runs straight after the battle and before the text is built. The narrative reads
        // only from the BattleResult and parser captured above.
        BattleManager.CleanUpAfterImpromptuBattle(s_coll, false);

        if (simulation_only)
        {
            GameState.Globals["MobyDick_LastBattleResult"] = result;
            BattleManager.ImpromptuBattleSimulationMode = false;
        }

        Survivor survivor_that_died = null;
        Survivor survivor_that_won = null;

        // survivor_that_died and survivor_that_won are the first entries of the damage ranking
        // over the alive and killed lists respectively. Each stays null when its list is empty.
        if (result.SurvivorsAlive.Count > 0)
            survivor_that_died = SurvivorThatDidMostDamage(result, result.SurvivorsAlive)[0];

        if (result.SurvivorsKilled.Count > 0)
            survivor_that_won = SurvivorThatDidMostDamage(result, result.SurvivorsKilled)[0];
        
        SurvivorCollection all_combatants = new SurvivorCollection();

        all_combatants.AddRange(result.SurvivorsAlive);
        all_combatants.AddRange(result.SurvivorsKilled);

        String s = "\n\nIt went straight for our new companion, who couldn't limp away fast enough. It pulled him apart like a rag doll. ";
        // These pieces start as null. C# string concatenation treats null as empty, so each
        // becomes text on its first +=, and any piece never appended stays null and is skipped
        // when the text is assembled.
        string att_on_dead = null;
        string escape = null;
        string retrieved = null;

        // Set only when survivors flee, then stored in the tracker as the Scattered result
        // variable.
        bool god_mode_check = false;

        bool survivors_lost = false;
        // The outcome counts as a loss when fewer survivors lived than died. For example, 1 alive
        // and 2 killed is a loss, while 2 alive and 2 killed is not.
        if (result.SurvivorsAlive.Count < result.SurvivorsKilled.Count)
            survivors_lost = true;

        if (survivors_lost)
        {
            // Three loss outcomes: the zombie died anyway, everyone was killed, or some lived but
            // the zombie survived.
            if (result.SurvivorsWon)
                s += "We eventually beat the thing, but we lost " + result.SurvivorsKilled.ToString() + ". ";
            else if (result.SurvivorsAlive.Count == 0)
                s += "Everyone else suffered the same fate. That thing wiped out everyone in the " + loc.Name.ToLower() + ". ";
            else
                s += "We weren't much help either. The thing is still out there and we lost " + result.SurvivorsKilled.ToString() + ". ";

            // In a loss, the victim is chosen from the killed only. They are named only when more
            // than one survivor fought, so a lone fighter is not singled out twice.
            Survivor victim = GetVictim(result, true);
            if (victim != null && (result.SurvivorsKilled.Count + result.SurvivorsAlive.Count) > 1)
            {
                att_on_dead += "It focused its attention on " + victim.Name;

                string major_blows_on_victim = GetMajorBlowsOnSurvivor(result, victim);

                if (major_blows_on_victim != null)
                {
                    att_on_dead += ", who ended up with a " + major_blows_on_victim.ToLower() + ". ";
                }
                else
                    att_on_dead += ". ";
            }

            // Credits the first of the killed in the damage ranking. The wording differs when that
            // survivor is also the named victim. The weapon falls back to "weapon" when no weapon
            // name was recorded.
            if (survivor_that_won != null)
            {
                if (survivor_that_won == victim)
                    att_on_dead += HeShe(survivor_that_won) + " may have died, but " + HeShe(survivor_that_won).ToLower() + " didn't go down without a fight. ";
                else
                    att_on_dead += survivor_that_won.Name + " put in a heroic effort before " + HeShe(survivor_that_won).ToLower() + " perished. ";

                att_on_dead += "Using a " + (GetWeaponName(result, survivor_that_won) ?? "weapon").ToLower() + ", ";

                string major_blows1 = GetMajorBlowsOnZombie(result, survivor_that_won, impromptu_target);
                if (major_blows1 != null)
                {
                    att_on_dead += HeShe(survivor_that_won).ToLower() + " landed some major hits to the zombie's " + major_blows1.ToLower() + ". ";
                }
                else
                    att_on_dead += HeShe(survivor_that_won).ToLower() + " chipped away at the thing, slowing it down a little. ";
            }
        }
        else
        {            
            // When the outcome is not a loss, a zombie win with nobody alive adds no opening line
            // here, because that case always counts as a loss.
            if (result.SurvivorsWon && result.SurvivorsKilled.Count == 0)
            {
                att_on_dead += "But we were prepared - we took it down before it was able to do the same to any of us. ";
            }
            else if (result.SurvivorsWon && result.SurvivorsKilled.Count > 0)
            {
                att_on_dead += "We beat the thing eventually, but we lost " + result.SurvivorsKilled.ToString() + ". ";
            }
            else if (!result.SurvivorsWon && result.SurvivorsAlive.Count > 0)
            {
                att_on_dead += "We almost had it, but the thing was too powerful. ";
            }
                    

            // In this branch the victim may be alive or dead. Their wounds are described only when
            // a Serious, Critical or Fatal injury was recorded.
            Survivor victim = GetVictim(result, false);
            if (victim != null)
            {                
                if ((result.SurvivorsKilled.Count + result.SurvivorsAlive.Count) > 1)    
                    att_on_dead += "While it was focusing its attention on " + victim.Name + " the zombie left itself open to attack. ";

                string major_blows = GetMajorBlowsOnSurvivor(result, victim);

                if (major_blows != null)
                {
                    att_on_dead += "But it didn't take it lying down. It ripped into " + victim.Name + ", giving " + HimHer(victim) + " a " + major_blows.ToLower() + ". ";
                }
            }

            // Credits the first of the living in the damage ranking as the hero. Without a weapon
            // name, the sentence joins with ", who" so the damage clause still reads correctly.
            if (survivor_that_died != null)
            {
                string major_blows = GetMajorBlowsOnZombie(result, survivor_that_died, impromptu_target);
                string weapon_used = GetWeaponName(result, survivor_that_died);
                if (weapon_used != null)
                    weapon_used = weapon_used.ToLower();

                att_on_dead += "The real hero was " + survivor_that_died.Name;
                if (weapon_used != null)
                    att_on_dead += ". Wielding a " + weapon_used + ", " + HeShe(survivor_that_died).ToLower();
                else
                    att_on_dead += ", who";

                if (major_blows != null)
                {
                    att_on_dead += " caused major damage to the zombie's " + major_blows.ToLower() + ". ";
                }
                else
                    att_on_dead += " chipped away at the thing, slowing it down and giving us the edge. ";
            }
        }

        // The infected-but-alive collection is gathered here but is not added to the text below.
        SurvivorCollection infected = GetInfectedAlive(result);

        // The escape paragraph covers three outcomes: a win, where the zombie is marked killed and
        // a rescue item may be found; a loss with survivors left, who are scattered from the
        // location; and a total wipe here while survivors still live elsewhere.
        if (result.SurvivorsWon)
        {
            escape += "The stranger was packing some useful equipment: a rifle and a motion sensor. ";
            GameState.Globals["MobyDick_Killed"] = true;
            string gift = RescueItemHelpers.ReceiveRescueItem(loc);
            if (gift != null)
                retrieved += "We also retrieved " + gift;      
        }
        else if (!result.SurvivorsWon && result.SurvivorsAlive.Count > 0)
        {
            escape += result.SurvivorsAlive.ToString() + " managed to escape. The thing is out there somewhere. ";
            // Survivors who escape are moved away from the battle location by the scatter helper,
            // which is why the text tells the player the items are still there.
            HelperFunctions.ScatterSurvivors(result.SurvivorsAlive, loc);
            god_mode_check = true;

            escape += "The stranger was packing some useful equipment. They must still be at the " + loc.Name.ToLower() + ". ";
        }
        else if (!result.SurvivorsWon && result.SurvivorsAlive.Count == 0 && Tortevik.GameState.Survivors.LivingSurvivors.Count > 0)
        {
            escape += "The massacre may bear some fruit. We should head back to the " + loc.Name.ToLower() + " to scavenge useful items from the stranger's body. ";
        }

        // The achievement needs a real battle, a zombie kill and at least one living combatant.
        if (!simulation_only && result.SurvivorsWon && result.SurvivorsAlive.Count > 0)
            SteamManager.FastCompleteAchievement("ZD_DILEMMA_BEATZOMBIE");

        // Injury text is taken from the location's current survivors, so it reflects who is still
        // there after cleanup and scattering.
        string loss_text = CombatHelpers.GetLatestInjuriesString(result, parser, loc.Survivors);

        if (!simulation_only)
            CombatHelpers.PlayBattleAudio(result, parser, all_combatants, loc);
                
        // Paragraphs are joined in a fixed order: the opening, the fight, the escape, loot, then
        // injuries. Null pieces are skipped.
        string compiledText = s;

        if (att_on_dead != null)
            compiledText += "\n\n" + att_on_dead;
        if (escape != null)
            compiledText += "\n\n" + escape;
        if (retrieved != null)
            compiledText += "\n\n" + retrieved;
        if (loss_text != null)
            compiledText += "\n\n" + loss_text;

        if (!simulation_only)
        {
            // For each killed survivor, relationship changes are applied across all combatants,
            // and any text they produce is appended.
            foreach (Survivor ss in result.SurvivorsKilled)
            {
                string text0 = all_combatants.AdjustRelationshipsOnDeathWithString(ss);
                if (text0 != null)
                    compiledText += "\n\n" + text0;
            }
        }

        if (!simulation_only)
        {
            tracker.StoreBattleResultVariables(result, parser);
            tracker.StoreResultVariables("Scattered", god_mode_check.ToString());
        }

        return compiledText;
    }

    /// <summary>
    /// Reorders the list in place by weapon score. Each pass compares adjacent pairs; once a pair
    /// is out of order the flag is set, and pairs are swapped while it stays set. Passes repeat
    /// until one finishes with the flag clear. The default direction moves lower scores earlier,
    /// and reverse moves higher scores earlier.
    /// </summary>
    public static void WeaponSort(List<Item> to_sort, bool reverse = false)
    {
        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < to_sort.Count; i++)
            {
                int value = GetWeaponScore(to_sort[i]);
                int value_x = GetWeaponScore(to_sort[i - 1]);
                if (!reverse)
                {
                    if (value < value_x)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (value > value_x)
                        swapped = true;
                }
                if (swapped)
                    Swap<Item>(to_sort, i, i - 1);
            }
        }
    }

    /// <summary>
    /// Same in-place pass scheme as WeaponSort, keyed on GetSurvivorScore.
    /// </summary>
    public static void SurvivorSort(List<Survivor> to_sort, bool reverse = false)
    {
        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < to_sort.Count; i++)
            {
                int value = GetSurvivorScore(to_sort[i]);
                int value_x = GetSurvivorScore(to_sort[i - 1]);
                if (!reverse)
                {
                    if (value < value_x)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (value > value_x)
                        swapped = true;
                }
                if (swapped)
                    Swap<Survivor>(to_sort, i, i - 1);
            }
        }
    }

    /// <summary>
    /// Exchanges two entries of the list in place. Both indexes must be in range.
    /// </summary>
    public static void Swap<T> (List<T> to_sort, int pos1, int pos2)
    {
        T temp = to_sort[pos1];
        to_sort[pos1] = to_sort[pos2];
        to_sort[pos2] = temp;
    }

    /// <summary>
    /// Weapon score is the sum of the close and near accuracy and damage values. For example,
    /// accuracy 3 and 2 with damage 5 and 4 scores 14. It expects the item to have weapon
    /// properties.
    /// </summary>
    public static int GetWeaponScore(Item wep)
    {
        int score = 0;
        Item.WeaponProperties proper = wep.GetProperty<Item.WeaponProperties>();

        score = proper.AccuracyClose + proper.AccuracyNear + proper.DamageClose + proper.DamageNear;

        return score;
    }

    /// <summary>
    /// Sums the full values of all four statistics. For example, 10, 8, 6 and 4 give 28.
    /// </summary>
    public static int GetSurvivorScore(Survivor s)
    {
        int score = s.Statistics.Vigour.Full + s.Statistics.Acumen.Full + s.Statistics.Wits.Full + s.Statistics.Grit.Full;

        return score;
    }

    /// <summary>
    /// Collects each distinct zombie that any survivor at d_location attacked, in first-seen order.
    /// It reads d_location rather than the battle's own survivor lists, so LongDescription must
    /// have run.
    /// </summary>
    public static List<Zombie> AttackedZombies(BattleResult br)
    {
        List<Zombie> attacked = new List<Zombie>();
        foreach (Survivor s in d_location.Survivors)
        {
            SurvivorBattleResult s_result = br.SurvivorBattleResults[s];
            foreach (Zombie.DamageResult result in s_result.AttacksAgainstZombiesResults)
            {
                if (!attacked.Contains(result.Zombie))
                    attacked.Add(result.Zombie);
            }            
        }
        return attacked;
    }

    /// <summary>
    /// Reorders the attacked zombies by how many damage results each holds, using the same pass
    /// scheme as the sorts above. attack_counts gains entries on every pass, and the deviation and
    /// text built from them are not returned. The result is a dictionary whose single key is the
    /// reordered list, with the value 1.
    /// </summary>
    public static Dictionary<List<Zombie>, double> ZombieWithMostAttacks(BattleResult br, bool reverse = true, bool stddev = false)
    {
        List<Zombie> attacked = AttackedZombies(br);
        List<double> attack_counts = new List<double>();

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attacked.Count; i++)
            {
                int att1 = attacked[i].PastDamageResults.Count;
                int att2 = attacked[i - 1].PastDamageResults.Count;
                // The first pair of each pass also records the earlier zombie's count, so a single
                // pass adds one entry per zombie.
                if (i == 1)
                    attack_counts.Add(att2);
                attack_counts.Add(att1);                
                if (!reverse)
                {
                    if (att1 < att2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (att1 > att2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Zombie>(attacked, i, i - 1);
            }
        }
        GetStdDev(attack_counts);
        string text = "";
        foreach (double att in attack_counts)
        {
            double att2 = att;
            text += att2.ToString() + ", ";
        }
        
        Dictionary<List<Zombie>, double> result = new Dictionary<List<Zombie>, double>();
        result.Add(attacked, 1);

        return result;
    }

    /// <summary>
    /// Reorders the attacked zombies by how many distinct survivors hit each one, with the same
    /// pass scheme. With the default reverse, higher counts move earlier.
    /// </summary>
    public static List<Zombie> ZombieWithMostAttackers(BattleResult br, bool reverse = true)
    {
        List<Zombie> attacked = AttackedZombies(br);

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attacked.Count; i++)
            {
                int v1 = GetNumberOfSurvivorsThatAttackedZombie(br, attacked[i]);
                int v2 = GetNumberOfSurvivorsThatAttackedZombie(br, attacked[i - 1]);
                if (!reverse)
                {
                    if (v1 < v2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (v1 > v2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Zombie>(attacked, i, i - 1);
            }
        }        
        return attacked;
    }

    /// <summary>
    /// Reorders the attacked zombies by total raw damage taken from survivors at d_location, with
    /// the same pass scheme.
    /// </summary>
    public static List<Zombie> ZombieThatReceivedMostDamage(BattleResult br, bool reverse = true)
    {
        List<Zombie> attacked = AttackedZombies(br);

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attacked.Count; i++)
            {
                int v1 = GetTotalDamageAgainstZombie(br, attacked[i]);
                int v2 = GetTotalDamageAgainstZombie(br, attacked[i - 1]);
                if (!reverse)
                {
                    if (v1 < v2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (v1 > v2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Zombie>(attacked, i, i - 1);
            }
        }
        return attacked;
    }

    /// <summary>
    /// Copies the given survivors into a new list and reorders it by total raw damage dealt, with
    /// the same pass scheme. QuickCombat reads only entry 0 of the result.
    /// </summary>
    public static List<Survivor> SurvivorThatDidMostDamage(BattleResult br, SurvivorCollection s_s, bool reverse = true)
    {        
        List<Survivor> attackers = s_s.ToList();

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attackers.Count; i++)
            {
                int v1 = GetTotalDamageFromSurvivor(br, attackers[i]);
                int v2 = GetTotalDamageFromSurvivor(br, attackers[i - 1]);
                if (!reverse)
                {
                    if (v1 < v2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (v1 > v2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Survivor>(attackers, i, i - 1);
            }
        }
        return attackers;
    }

    /// <summary>
    /// Like the ranking above, but over d_location's survivors, keyed on how many distinct zombies
    /// each attacked.
    /// </summary>
    public static List<Survivor> SurvivorThatAttackedMostZombies(BattleResult br, bool reverse = true)
    {
        List<Survivor> attackers = d_location.Survivors.ToList();

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attackers.Count; i++)
            {
                int v1 = GetTotalZombiesAttackedBySurvivor(br, attackers[i]);
                int v2 = GetTotalZombiesAttackedBySurvivor(br, attackers[i - 1]);
                if (!reverse)
                {
                    if (v1 < v2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (v1 > v2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Survivor>(attackers, i, i - 1);
            }
        }
        return attackers;
    }

    /// <summary>
    /// Copies the given survivors and reorders them by how many attacks from zombies each received.
    /// GetVictim takes the first entry.
    /// </summary>
    public static List<Survivor> SurvivorThatReceivedMostAttacks(BattleResult br, SurvivorCollection s_s, bool reverse = true)
    {
        List<Survivor> attackers = s_s.ToList();

        bool swapped = true;
        while (swapped)
        {
            swapped = false;
            for (int i = 1; i < attackers.Count; i++)
            {
                int v1 = GetAttacksOnSurvivor(br, attackers[i]);
                int v2 = GetAttacksOnSurvivor(br, attackers[i - 1]);
                if (!reverse)
                {
                    if (v1 < v2)
                        swapped = true;
                }
                else if (reverse)
                {
                    if (v1 > v2)
                        swapped = true;
                }
                if (swapped)
                    Swap<Survivor>(attackers, i, i - 1);
            }
        }
        return attackers;
    }

    /// <summary>
    /// Counts survivors at d_location with at least one attack on the zombie. The break stops a
    /// survivor who hit it several times from being counted more than once.
    /// </summary>
    public static int GetNumberOfSurvivorsThatAttackedZombie(BattleResult br, Zombie z)
    {
        int count = 0;
        foreach (Survivor s in d_location.Survivors)
        {
            foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
            {
                if (result.Zombie == z)
                {
                    count += 1;
                    break;
                }
            }
        }
        return count;
    }

    /// <summary>
    /// Adds the raw damage of every attack on this zombie by any survivor at d_location. Several
    /// hits from one survivor all count.
    /// </summary>
    public static int GetTotalDamageAgainstZombie(BattleResult br, Zombie z)
    {
        int count = 0;
        foreach (Survivor s in d_location.Survivors)
        {
            foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
            {
                if (result.Zombie == z)
                {
                    count += result.RawDamage;
                }
            }
        }
        return count;
    }

    /// <summary>
    /// Adds the raw damage of every attack this survivor made, across all zombies.
    /// </summary>
    public static int GetTotalDamageFromSurvivor(BattleResult br, Survivor s)
    {
        int count = 0;
        foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
        {
            count += result.RawDamage;
        }
        return count;
    }

    /// <summary>
    /// Counts the distinct zombies among this survivor's attacks. For example, three hits on one
    /// zombie and one on another gives 2.
    /// </summary>
    public static int GetTotalZombiesAttackedBySurvivor(BattleResult br, Survivor s)
    {
        List<Zombie> tot = new List<Zombie>();
        foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
        {
            if (!tot.Contains(result.Zombie))
                tot.Add(result.Zombie);
        }
        return tot.Count;
    }

    /// <summary>
    /// Counts the survivor's attack-from-zombie results one per entry, whatever damage each did.
    /// </summary>
    public static int GetAttacksOnSurvivor(BattleResult br, Survivor s)
    {
        int count = 0;
        foreach (Survivor.DamageResult result in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
        {
            count += 1;
        }
        return count;
    }

    /// <summary>
    /// Gathers the distinct names of Serious, Critical or Fatal injuries the survivor took from
    /// zombies. It returns one name alone, several joined by GetStringSeq, or null when there are
    /// none.
    /// </summary>
    public static string GetMajorBlowsOnSurvivor(BattleResult br, Survivor s)
    {
        SurvivorBattleResult s_result = br.SurvivorBattleResults[s];

        List<String> injuries = new List<String>();
        foreach (Survivor.DamageResult result in s_result.AttacksFromZombiesResults)
        {
            foreach (Injury i in result.Injuries)
            {
                if (i.InjuryMagnitude == Injury.InjuryMagnitudes.Fatal || i.InjuryMagnitude == Injury.InjuryMagnitudes.Critical || i.InjuryMagnitude == Injury.InjuryMagnitudes.Serious)
                {
                    if (!injuries.Contains(i.Name))
                        injuries.Add(i.Name);
                }
            }
        }
        if (injuries.Count > 1)
            return GetStringSeq(injuries);
        else if (injuries.Count == 1)
            return injuries[0];
        return null;
    }

    /// <summary>
    /// Gathers distinct names of limbs this survivor hit on the given zombie with Large damage,
    /// then joins them or returns null in the same way as the injury lookup.
    /// </summary>
    public static string GetMajorBlowsOnZombie(BattleResult br, Survivor s, Zombie z)
    {
        List<String> limbs = new List<String>();
        foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
        {
            if (result.Zombie == z)
            {
                foreach (BattleManager.DamageResult.LimbDamageResult limb in result.AffectedLimbs)
                {
                    if (limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large || limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large)
                    {
                        if (!limbs.Contains(limb.DamagedLimb.Name))
                            limbs.Add(limb.DamagedLimb.Name);
                    }
                }
            }
        }
        if (limbs.Count > 1)
            return GetStringSeq(limbs);
        else if (limbs.Count == 1)
            return limbs[0];
        return null;
    }

    /// <summary>
    /// Considers attacks on the zombie from every alive or killed combatant and accepts Large or
    /// Moderate limb damage. Names are not deduplicated here, so a limb hit twice appears twice.
    /// </summary>
    public static string GetMajorBlowsOnZombieByAnyone(BattleResult br, Zombie z)
    {
        List<String> limbs = new List<String>();
        SurvivorCollection all_s = new SurvivorCollection();
        all_s.AddRange(br.SurvivorsAlive);
        all_s.AddRange(br.SurvivorsKilled);
        foreach (Survivor s in all_s)
        {
            foreach (Zombie.DamageResult result in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
            {
                if (result.Zombie == z)
                {
                    foreach (BattleManager.DamageResult.LimbDamageResult limb in result.AffectedLimbs)
                    {
                        if (limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large || limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large || limb.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Moderate)
                        {
                            limbs.Add(limb.DamagedLimb.Name);                            
                        }
                    }
                }
            }
        }
        if (limbs.Count > 1)
            return GetStringSeq(limbs);
        else if (limbs.Count == 1)
            return limbs[0];
        return null;
    }

    /// <summary>
    /// Gathers distinct names of the weapons behind this survivor's attacks. Attacks with no weapon
    /// are skipped. It returns null when none had a weapon, otherwise the names joined into one
    /// phrase.
    /// </summary>
    public static string GetWeaponName(BattleResult br, Survivor s)
    {
        List<String> name = new List<String>();
        SurvivorBattleResult s_result = br.SurvivorBattleResults[s];
        foreach (Zombie.DamageResult result in s_result.AttacksAgainstZombiesResults)
        {
            string n = null;
            if (result.WeaponUsed != null)
                n = result.WeaponUsed.Name;
            if (n != null && !name.Contains(n))
                name.Add(n);
        }
        if (name.Count > 0)
        {
            return GetStringSeq(name);
        }
        return null;
    }

    /// <summary>
    /// Computes the population standard deviation in one pass with a running mean (Welford's
    /// method). For [2, 4]: after 2 the mean is 2 and the sum is 0; after 4 the mean is 3 and the
    /// sum is (4-2)*(4-3) = 2; the result is sqrt(2/2) = 1. An empty list gives 0/0, which is NaN.
    /// </summary>
    public static double GetStdDev(List<double> nums)
    {
        double mean = 0.0;
        double sum = 0.0;
        int i = 1;
        foreach (double s in nums)
        {
            double d = (double)s;
            var oldMean = mean;
            mean += (d - oldMean) / i;
            sum += (d - oldMean) * (d - mean);
            i++;
        }
        // After the loop, i is one more than the count, so i - 1 divides by n rather than n - 1.
        return Math.Sqrt(sum / (i - 1));
    }

    /// <summary>
    /// Joins names into an English list, for example ["arm", "leg", "head"] becomes "arm, leg and
    /// head" and two names become "arm and leg". The separators are appended to the caller's list
    /// entries in place, so the list is changed.
    /// </summary>
    public static string GetStringSeq(List<string> str_list)
    {
        for (int i = 0; i < str_list.Count; i++)
        {
            if (i == str_list.Count - 2)
                str_list[i] += " and ";
            else if (i < str_list.Count - 2)
                str_list[i] += ", ";
        }
        string result = "";
        foreach (string s in str_list)
        {
            result += s;
        }
        return result;
    }

    /// <summary>
    /// Returns the first survivor of the received-attacks ranking, or null when the chosen pool is
    /// empty. With dead_only the pool is the battle's killed collection itself; otherwise it is a
    /// new collection of alive then killed.
    /// </summary>
    public static Survivor GetVictim(BattleResult br, bool dead_only = false)
    {
        SurvivorCollection all_s = new SurvivorCollection();
        Survivor result = null;
        if (dead_only)
            all_s = br.SurvivorsKilled;
        else
        {
            if (br.SurvivorsAlive.Count > 0)
                all_s.AddRange(br.SurvivorsAlive);
            if (br.SurvivorsKilled.Count > 0)
                all_s.AddRange(br.SurvivorsKilled);
        }        
        List<Survivor> attackers = SurvivorThatReceivedMostAttacks(br, all_s);
        if (attackers.Count > 0)
            result = attackers[0];
        return result;
    }

    /// <summary>
    /// Any gender other than Female yields the masculine form. The same holds for the three pronoun
    /// helpers below.
    /// </summary>
    public static string HeShe(Survivor s)
    {
        if (s.Gender == SurvivorManager.Gender.Female)
            return "She";
        return "He";
    }

    public static string HimHer(Survivor s)
    {
        if (s.Gender == SurvivorManager.Gender.Female)
            return "Her";
        return "Him";
    }

    public static string HisHer(Survivor s)
    {
        if (s.Gender == SurvivorManager.Gender.Female)
            return "Her";
        return "His";
    }

    public static string HisHers(Survivor s)
    {
        if (s.Gender == SurvivorManager.Gender.Female)
            return "Hers";
        return "His";
    }

    /// <summary>
    /// Returns infected survivors who are not in the killed list, in infection-list order.
    /// </summary>
    public static SurvivorCollection GetInfectedAlive(BattleResult br)
    {
        SurvivorCollection result = new SurvivorCollection();
        foreach (Survivor s in br.SurvivorsInfected)
        {
            if (!br.SurvivorsKilled.Contains(s))
            {
                result.Add(s);
            }
        }
        return result;
    }
}
