/*
 * Runs a one-off dilemma in which survivors searching a library find a boarded-up room full of
 * zombies. They choose to leave it, break in and fight, or send a librarian in alone. Initialise
 * seeds the GameState.Globals keys and fetches the tracker. Conditions rolls whether the event
 * fires and stores the chosen library in the shared static d_location. The description and OnClick
 * handlers read that field, so Initialise and Conditions must run before them. Fighting uses the
 * stored mob size, sneaking rolls a stat-scaled chance, and a win or a successful sneak ends in
 * ReadTome's reward text.
 */
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;
using static Tortevik.ZombieManager;

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;

public class ZafehouseScript_Dilemma_HiddenKnowledge
{
    /// <summary>
    /// Four cases combine a lone survivor or a group with whether a librarian is present.
    /// GetScenario returns none when the location has no survivors.
    /// </summary>
    enum scenario { lone_no_librarian, lone_librarian, group_no_librarian, group_librarian, none };
    /// <summary>
    /// Library chosen by Conditions. The handlers below all read it, and LongDescription falls back
    /// to the selected location when it is still null.
    /// </summary>
    static Tortevik.LocationManager.Location d_location = null;
    /// <summary>
    /// Fetched by Initialise. Later handlers record the location, the choice and battle results on
    /// it, so it stays null until Initialise has run.
    /// </summary>
    static DilemmaTracker tracker;

    /// <summary>
    /// Conditions rejects any game mode not listed here.
    /// </summary>
    static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>() { GameManager.GameModes.Repair, GameManager.GameModes.Survive, GameManager.GameModes.Rescue };
    /// <summary>
    /// Reports the completion flag that Initialise resets and Conditions sets, writing it to the
    /// debugger.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        EntryBuilder b = new EntryBuilder();
        b.AddString("--- HiddenKnowledge Status ---");
        b.AddString("Completed: " + ((bool)GameState.Globals["HiddenKnowledge_Completed"]).ToString());
        b.WriteToDebugger();
    }
    #region Dilemma functions
    public static List<string> Dilemma_HiddenKnowledge_Initialise(ref Tortevik.EventsManager.Dilemma _d)
    {   
        // Every later handler writes to this tracker, so it must be fetched here first.
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

        // Each returned id names an answer and matches the prefix of a handler pair below; for
        // example, HiddenKnowledgeAnswer2 pairs with
        // Dilemma_HiddenKnowledgeAnswer2_ShortDescription and _OnClick.
        List<string> example = new List<string>();
        example.Add("HiddenKnowledgeAnswer");
        example.Add("HiddenKnowledgeAnswer2");
        example.Add("HiddenKnowledgeAnswer3");

        // Resets every shared global. The null entries make GetLibrarian and GetSearcher fall
        // through to searching the survivors.
        GameState.Globals["HiddenKnowledge_Completed"] = false;
        // Random.Next excludes its upper bound, so the mob holds 40 to 49 zombies. The size is
        // fixed here so the preview in CalculateSuccessChance and the real fight in ResolveCombat
        // use the same number.
        GameState.Globals["HiddenKnowledge_MobSize"] = GameManager.Random.Next(40, 50);
        GameState.Globals["HiddenKnowledge_SneakyLibrarian"] = null;
        GameState.Globals["HiddenKnowledge_Searcher"] = null;
        GameState.Globals["HiddenKnowledge_LastBattleResult"] = null;

        _d.PhotoTexture = Tortevik.InterfaceManager.TextureAssets["hiddenknowledge_1_shelves.jpg"];
        return example;
    }
    public static bool Dilemma_HiddenKnowledge_Conditions(ref Tortevik.EventsManager.Dilemma _d)
    {
        if (!gameModes.Contains(GameState.GameMode))
        { return false; }

        // Once the dilemma has fired, this check blocks it for the rest of the game.
        if ((bool)GameState.Globals["HiddenKnowledge_Completed"])
        { return false; }

        // Cleared so that a library chosen on an earlier check is not reused when no library
        // qualifies now.
        d_location = null;
        float search_bonus = 0;
        // Only libraries with an active SearchRooms or ExploreLocation task that has someone
        // assigned count. Every assigned survivor's effectiveness is summed across all such
        // libraries into one bonus, and the last qualifying library becomes the dilemma location.
        foreach (Location l in GameState.Locations.AllLocations.GetLocationsByType(Tortevik.LocationManager.LocationTypes.Library))
        {

            foreach (Task t in l.ActiveTasks)
            {
                if (t.Name == "SearchRooms" || t.Name == "ExploreLocation")
                {                
                    if (t.AssignedSurvivors.Count > 0)
                    {
                        foreach (Survivor s in t.AssignedSurvivors)
                        {
                            search_bonus += TaskManager.CalculateSurvivorEffectivenessForTask(t, s);
                        }
                        // The static field and the dilemma record are set to the same library.
                        d_location = _d.Location = l;                       
                    }
                }
            }
        }
        if (d_location == null)
        { return false; }

        // Base chance of 2 percent per check. The steps below scale it, and it is clamped to
        // chance_max before the roll.
        float predicted_odds = 0.02f;
        float chance_max = 0.95f;

         InternalExtensions.StringToConsole(predicted_odds.ToString());


        // A librarian at the location multiplies the chance by five, so 0.02 becomes 0.1.
        if (GetLibrarian(d_location.Survivors) != null)
        { predicted_odds *= 5f; }
        InternalExtensions.StringToConsole("Librarian (new chance: " + predicted_odds + ")");
        
        // The summed effectiveness multiplies the chance, so a bonus below one lowers it.
        if (search_bonus > 0)
        { predicted_odds *= search_bonus; }
        InternalExtensions.StringToConsole("Search bonus: " + search_bonus + " (new chance: " + predicted_odds + ")");
            
        // For groups, the average relationship score divided by ten scales the chance, with a
        // floor of 0.1 so poor relations cannot drive it to zero. Worked example: librarian
        // present gives 0.1, a bonus of 1.5 gives 0.15, and an average score of 6 gives 0.09.
        if (d_location.Survivors.Count > 1)
        { predicted_odds *= (float)((float)Math.Max(0.1f, ((d_location.Survivors.GetAverageRelationshipScore() / 10f)))); }
        InternalExtensions.StringToConsole("Relationship penalty: " + d_location.Survivors.GetAverageRelationshipScore() + " (new chance: " + predicted_odds + ")");

        InternalExtensions.StringToConsole("Final chance: " + predicted_odds);
        // Clamp to 95 percent before handing the chance to DilemmaPass.
        predicted_odds = Math.Min(predicted_odds, chance_max);
        if (!HelperFunctions.DilemmaPass(predicted_odds, 60))
        { return false; }
        
        // Marked completed as soon as the roll passes, so the next check returns false at the top.
        GameState.Globals["HiddenKnowledge_Completed"] = true;
        return true;
        
    }    
    public static string Dilemma_HiddenKnowledge_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {        
        return "HiddenKnowledge";
    }
    public static string Dilemma_HiddenKnowledge_LongDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        // When Conditions has not set a location, the player's selected location is used and also
        // copied onto the dilemma.
        if (d_location == null)
        {
            d_location = GameState.Locations.SelectedLocation;
            _d.Location = d_location;
        }

        string output = null;
        // The scenario, librarian and searcher decide whose name opens the text. With no active
        // searcher the first survivor is used, so the location needs at least one survivor.
        scenario s = GetScenario(d_location);
        Survivor librarian = GetLibrarian(d_location.Survivors);
        Survivor searcher = GetSearcher(d_location, d_location.Survivors);
        if (searcher == null)
        { searcher = d_location.Survivors[0]; }

        switch (s)
        {
            // Solo survivor with no librarian: the same name opens both sentences.
            case scenario.lone_no_librarian:
                output += d_location.Survivors[0].Name + " discovered a heavily boarded up door. A sign on the door reads 'Private Collection'. " +
                    d_location.Survivors[0].Name + " can hear dozens of zombies, maybe more, shuffling around on the other side. " + "\n\n" +
                    "There might be something useful in there.";
                break;

            case scenario.lone_librarian:
                output += librarian.Name + " discovered a heavily boarded up door. " + librarian.HeShe() + " recalls that the room " +
                    " contains a private collection of books owned by one of the library's oldest patrons. It probably contains something valuable. \n\n" +
                    librarian.Name + " can hear dozens of zombies inside, but " + librarian.HeShe().ToLower() + " knows a secret way inside. ";
                break;

            case scenario.group_no_librarian:
                if (searcher == null)
                { searcher = d_location.Survivors[0]; }
                
                output += searcher.Name + " discovered a heavily boarded up door. A sign on the door reads 'Private Collection'. " +
                    "We can hear dozens of zombies, maybe more, shuffling around on the other side. " + "\n\n" +
                    "There might be something useful in there.";
                break;

            // When the searcher is the librarian, a pronoun replaces the repeated name.
            case scenario.group_librarian:
                if (searcher != librarian)
                {
                    output += searcher.Name + " discovered a heavily boarded up door. " + librarian.Name + " says that the room " +
                    " contains a private collection of books owned by one of the library's oldest patrons. ";
                }
                else
                {
                    output += librarian.Name + " discovered a heavily boarded up door. " + librarian.HeShe() + " says that the room " +
                        " contains a private collection of books owned by one of the library's oldest patrons. ";
                }
                output += "It probably contains something valuable. \n\n" + "We can hear dozens of zombies inside, but " + librarian.Name + " knows a secret way inside. ";
                break;
        }

        // Appends the forecast from simulated fights at _d.Location, which equals d_location after
        // Conditions or the fallback above.
        output += CalculateSuccessChance(_d.Location);

        // The tracker records the location and whether a librarian is present each time the
        // description is built.
        tracker.Initialise(d_location);
        tracker.StoreResultVariables("Librarian present", librarian != null ? "True" : "False");


        return output;
    }
    /// <summary>
    /// Forecasts the fight by running simulated battles with fresh zombie mobs, then turns only the
    /// last battle's rating into a closing sentence.
    /// </summary>
    private static string CalculateSuccessChance(Location l)
    {
        // Simulation mode is switched on around the loop and back off afterwards. ResolveCombat
        // only sets it for previews, so a real fight depends on it being false here.
        BattleManager.ImpromptuBattleSimulationMode = true;
        Tortevik.LocationManager.Location target_loc = l;
        int mob_size=(int)GameState.Globals["HiddenKnowledge_MobSize"];
        // a runs from 0 to 10 inclusive, so eleven simulations run, each against a new mob of
        // mob_size zombies, for example 45.
        for (int a = 0; a <= 10; a++)
        {
            ZombieCollection simulated_mob = new ZombieCollection();
            for (int i = 0; i < mob_size; i++)
            {
                Zombie z = new Zombie(true);
                simulated_mob.Add(z);
            }
            BattleManager.DoImpromptuBattleSimulation(l.Survivors, simulated_mob, target_loc);
        }
        BattleManager.ImpromptuBattleSimulationMode = false;

        // Only the last simulated battle is rated. Any odds value not listed below leaves the
        // string empty.
        DilemmaPredictor.Odds odds = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();
        string odds_modifier_string = "";
        if (odds == DilemmaPredictor.Odds.Fantastic)
        { odds_modifier_string = "\n\nWe're confident we can take on the horde and win."; }
        else if (odds == DilemmaPredictor.Odds.Excellent)
           { odds_modifier_string = "\n\nSomeone will likely die if we choose to fight, but we should come out on top."; }
        else if (odds == DilemmaPredictor.Odds.Average)
           { odds_modifier_string = "\n\nWe have decent weapons, but the zombies have numbers. It'll be an even fight."; }
        else if (odds == DilemmaPredictor.Odds.Poor)
           { odds_modifier_string = "\n\nThose zombies will wipe us out if we just barge in."; }
        return odds_modifier_string;  
    }
    public static string Dilemma_HiddenKnowledge_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    { return null; }


    public static string Dilemma_HiddenKnowledgeAnswer_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Leave it be.";
        
    }
    /// <summary>
    /// First answer, with no combat: the diary gets the resolution intro plus a closing line.
    /// </summary>
    public static string Dilemma_HiddenKnowledgeAnswer_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        EntryBuilder b = new EntryBuilder(d_location);
        b.AddString(GetResolutionIntroString(d_location));
        // A lone survivor's HeShe starts the sentence; groups use We.
        string heshe = d_location.Survivors.Count == 1 ? d_location.Survivors[0].HeShe() : "We";
        b.AddString(heshe + " left it alone. That door will hold them. ");
        b.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);

        // Records the choice under the dilemma's short description on the shared tracker.
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    public static string Dilemma_HiddenKnowledgeAnswer2_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Break down the door. ";

    }
    /// <summary>
    /// Second answer: the diary entry is the intro followed by the full ResolveCombat narrative
    /// from a real battle at d_location.
    /// </summary>
    public static string Dilemma_HiddenKnowledgeAnswer2_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        EntryBuilder b = new EntryBuilder(d_location);
        b.AddString(GetResolutionIntroString(d_location));
        string heshe = d_location.Survivors.HeSheWe();
        b.AddString(heshe + " broke down the door. ");
        b.AddString(ResolveCombat(d_location.Survivors, d_location));
        b.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
        // Recorded after the battle text has been built, so the tracker holds the battle results
        // before the choice.
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    /// <summary>
    /// Returns a label naming the librarian, or null when GetLibrarian finds none at d_location.
    /// </summary>
    public static string Dilemma_HiddenKnowledgeAnswer3_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        Survivor librarian = GetLibrarian(d_location.Survivors);
        if(librarian != null)
        {
            string output = "Let " + librarian.Name + " sneak in. ";
            return output;
        }
        return null;

    }
    /// <summary>
    /// librarian.Name is dereferenced without a check, so this handler relies on GetLibrarian
    /// returning a survivor, as the label above requires.
    /// </summary>
    public static string Dilemma_HiddenKnowledgeAnswer3_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        EntryBuilder b = new EntryBuilder(d_location);
        Survivor librarian = GetLibrarian(d_location.Survivors);
        b.AddString(GetResolutionIntroString(d_location));
        // A lone librarian sneaks in without prompting; with company, the text says the group let
        // them go.
        string output = d_location.Survivors.Count == 1 ? librarian.Name + " snuck inside. " :"We let " + librarian.Name + " sneak inside. ";
        b.AddString(output);
        b.AddString(ResolveLibrarianSneak(librarian, d_location.Survivors));

        b.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
        // Stored under the fixed label Sneak rather than the dilemma's short description.
        tracker.StoreChoice("Sneak");
        return null;
    }
    /// <summary>
    /// Rolls whether the librarian survives and writes the outcome. The chance starts at 95 and is
    /// divided by each of Acumen, Wits and Grit that is above 2. Success needs Random.Next(0,100)
    /// to land above the chance, so higher stats make success likelier. On death the other
    /// survivors' reactions are applied.
    /// </summary>
    public static string ResolveLibrarianSneak(Survivor librarian, SurvivorCollection all_s)
    {
        DebugHelper g = new DebugHelper("Resolving librarian sneak"); 
        // Copy of the survivors without the librarian, so the argument check and the reactions
        // involve only the others.
        SurvivorCollection other_survivors = new SurvivorCollection();
        other_survivors.AddRange(all_s);
        if (other_survivors.Contains(librarian))
        { other_survivors.Remove(librarian); }

        float librarian_success_chance = 95;
        bool survivors_argued = false;

        // A pair scoring below 3 may argue. The roll from 0 to 4 must exceed the pair's truncated
        // average score. For example, an average of 1.5 truncates to 1, so rolls of 2, 3 or 4
        // start an argument, three chances in five.
        SurvivorCollection arguing_survivors = FindEnemies(other_survivors);
        if (arguing_survivors != null && GameManager.Random.Next(0, 5) > (int)arguing_survivors.GetAverageRelationshipScore())
        {
            // Adds 100 minus the average score as a percentage of ten; an average of 1.5 adds 85.
            // The cap then brings the result back to 95, since the chance started there.
            librarian_success_chance += 100-(arguing_survivors.GetAverageRelationshipScore()/10*100);          
            librarian_success_chance = Math.Min(95, librarian_success_chance);
            survivors_argued = true;
        }

        // Each full stat above 2 divides the chance. For example, stats of 3, 4 and 2 give 95 / 3
        // / 4 ≈ 7.9, and the 2 is skipped.
        int[] difficulty_modifiers = new int[] { librarian.Statistics.Acumen.Full, librarian.Statistics.Wits.Full, librarian.Statistics.Grit.Full };
        for (int i=0; i < difficulty_modifiers.Length; i++)
        {
            if (difficulty_modifiers[i] > 2)
            { librarian_success_chance /= difficulty_modifiers[i]; }
        }        

        string output = null;

        bool librarian_lost = false;
        // Success when the roll is above the chance. With 7.9, rolls from 8 to 99 succeed, 92
        // percent. With no stat above 2 the chance stays 95 and only rolls from 96 to 99 succeed.
        if (GameManager.Random.Next(0, 100) > librarian_success_chance)
        {
            // The success text branches on whether an argument happened and then on how many
            // others waited, giving four possible openings.
            if (survivors_argued)
            {
                output += arguing_survivors.ToString() + " picked the wrong time to have an argument. ";
                output += "Despite the racket, " + librarian.Name + " emerged a few minutes later without a scratch. ";
            }
            else if (!survivors_argued && other_survivors.Count > 1)
            {
                output += "Everyone kept quiet while " + librarian.Name + " slipped inside through a tiny passage. ";
                output += librarian.HeShe() + " emerged a few minutes later. ";
            }
            else if (!survivors_argued && other_survivors.Count == 1)
            {
                output += other_survivors[0].Name + " waited patiently and quietly while " + librarian.Name + " slipped inside through a tiny passage. ";
                output += librarian.HeShe() + " emerged a few minutes later. ";
            }
            else if (!survivors_argued && other_survivors.Count == 0)
            {
                output += librarian.Name + " slipped inside through a tiny passage. ";
                output += librarian.HeShe() + " emerged a few minutes later. ";
            }

                // The successful librarian reads the tome at d_location, not at the collection
                // passed in.
                output += "\n\n" + ReadTome(d_location, librarian);
            output += "\n\n";
            // Uses the full location count, which includes the librarian, so a librarian with one
            // companion reads as We.
            output += d_location.Survivors.Count > 1 ? "We" : librarian.Name;
            output += " sealed the room. ";
        }


        else
        {
            // Failure kills the librarian before the group's reaction is computed.
            librarian.Kill("Dilemma | Librarian died sneaking into room");
            librarian_lost = true;

            if (survivors_argued)
            {
                output += arguing_survivors.ToString() + " picked the wrong time to have an argument. ";
                output += "Just after " + librarian.Name + " slipped inside the room, the noise riled up the zombies. ";
                output += librarian.HeShe() + " didn't stand a chance. ";
            }
            else
            {
                output += librarian.Name + " slipped inside the room and never emerged. Mercifully, " + librarian.HisHer().ToLower() + " screams didn't last long. ";
                if (other_survivors.Count > 0)
                {
                    output += "\n\n";
                    output += other_survivors.Count > 1 ? "We" : other_survivors[0].Name;
                    output += " sealed the room. ";
                }
            }
               

            // Only the other survivors react. The helper returns null when there are one or no
            // companions, so no text is added then.
            string exp_string = ApplySacrificalLambExperience(other_survivors, librarian);
            if(exp_string != null)
            { output += "\n\n" + exp_string; }
        }
        // The debug output records the inputs and the final chance after the stat divisions.
        g.Add("Librarian", librarian);
        g.Add("Other survivors", other_survivors);
        g.Add("Arguing survivors", arguing_survivors);
        g.Add("Survivors argued", survivors_argued);
        g.Add("Final difficulty", librarian_success_chance);
        g.OutputToDebugger();

        // bool.ToString stores these flags as True or False.
        tracker.StoreResultVariables("Survivors argued", survivors_argued.ToString());
        tracker.StoreResultVariables("Librarian lost", librarian_lost.ToString());
        return output;
    }
    /// <summary>
    /// Returns the first pair from GetAllPairsInCollection whose relationship score is under
    /// rel_cutoff. It returns null when there are fewer than two survivors or no pair qualifies,
    /// and it returns one pair even when several qualify.
    /// </summary>
    public static SurvivorCollection FindEnemies(SurvivorCollection s_s, float rel_cutoff=3)
    {
        if (s_s.Count < 2)
            { return null; }
        foreach (SurvivorCollection pair in HelperFunctions.GetAllPairsInCollection(s_s))
        {
            if (Tortevik.SurvivorManager.Relationships[pair[0],pair[1]].Score < rel_cutoff)
            { return pair; }
        }
        return null;
    }

    #region combat
    /// <summary>
    /// Fights the stored mob at loc and returns the narrative. Traps thin the mob first, and the
    /// battle result drives the victory, loss, loot and injury text. With simulation_only set, the
    /// battle runs in simulation mode, its result is saved in HiddenKnowledge_LastBattleResult, and
    /// audio and ReadTome are skipped. Tracker writes happen in both modes.
    /// </summary>
    public static string ResolveCombat(SurvivorCollection s_coll, Tortevik.LocationManager.Location loc, bool simulation_only = false)
    {
    	// Snapshot of the obvious items at the location, stored before the fight.
    	tracker.StorePreBattleItemLoadout(loc.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious));

        string output = null;
        DebugHelper g = new DebugHelper("HiddenKnowledge Dilemma"); 
        g.Add("Location", loc);
        g.Add("Survivors at location", loc.Survivors);
        g.Add("Mob size", (int)GameState.Globals["HiddenKnowledge_MobSize"]);

                int zombie_mob_size = (int)GameState.Globals["HiddenKnowledge_MobSize"];
                int s_h_zombie_mob_size = zombie_mob_size;

                int traps_available = loc.GetCurrentTraps();
                // Traps can kill at most one eighth of the mob, rounded up; 45 zombies allow
                // ceil(5.625) = 6.
                int max_kills_from_traps = (int)Math.Ceiling(zombie_mob_size / 8f);
                // possible kills from traps  
                int traps_kills = 0;
                // With 18 traps the expected hits are two, which the clamp below then limits to
                // max_kills_from_traps.
                for (int i = 0; i < traps_available; i++)
                {
                    if (GameManager.Random.Next(0, 9) == 0) // 1/9 chance to get each trap
                    { traps_kills++; }
                }
                traps_kills = Math.Min(max_kills_from_traps, traps_kills);

                if (traps_kills > 0)
                {
                    if (!simulation_only)
                    { AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.High); }
                    // Trap kills shrink only the battle mob; the stored global keeps the full size
                    // for the narrative.
                    s_h_zombie_mob_size -= traps_kills;
                }
                // Keeps the battle at a minimum of one zombie.
                if (s_h_zombie_mob_size == 0)
                { s_h_zombie_mob_size = 1; }

                g.Add("Final mob size", s_h_zombie_mob_size);
                ZombieManager.ZombieCollection sim_mob = new ZombieManager.ZombieCollection();
                for (int i = 0; i < s_h_zombie_mob_size; i++)
                {
                    float value = 1;
                    // Every zombie gets 1 for all four constructor arguments, unlike the zombies
                    // built with the bool constructor in CalculateSuccessChance.
                    sim_mob.Add(new ZombieManager.Zombie(value, value, value, value));
                }

                Location target_loc = loc;          

            // Simulation mode is set only for previews; a real fight instead sets the
            // cause-of-death text for the battle.
            if(simulation_only)
            { BattleManager.ImpromptuBattleSimulationMode = true; }
            else
            { BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting zombies inside the barricade library room"; }
                BattleManager.BattleResult r = BattleManager.DoImpromptuBattleSimulation(s_coll, sim_mob, target_loc);
            // The preview result is kept in the globals, and the mode is switched back off before
            // cleanup.
            if(simulation_only)
            { 
                GameState.Globals["HiddenKnowledge_LastBattleResult"] = r;
                BattleManager.ImpromptuBattleSimulationMode = false; 
            }
            BattleManager.CleanUpAfterImpromptuBattle(s_coll);

            // Despite its name, this collection holds the dead as well as the living, so its count
            // is everyone who fought.
            SurvivorCollection alive_collection = new SurvivorCollection();
            alive_collection.AddRange(r.SurvivorsAlive);
            alive_collection.AddRange(r.SurvivorsKilled);

            BattleManager.BattleNarrativeParser parser = new BattleManager.BattleNarrativeParser(r, loc);
            // The survivor who dealt the most damage supplies the rampage line and is referenced
            // in the loss line.
            Survivor mvp = parser.FindSurvivorWhoDealtMostDamage();
            
                // The printed count is the full stored mob size, before trap kills.
                output += Utility.ToWord((int)GameState.Globals["HiddenKnowledge_MobSize"])+" "+
                    HelperFunctions.NounToPlural((int)GameState.Globals["HiddenKnowledge_MobSize"], "zombie", "zombies") + 
                    " poured out of the room. ";
                if (traps_kills > 0)
                {
                    output += "Our traps took down ";
                    // A single trap kill reads "one ... before it"; more kills read the number in
                    // words and "they".
                    output += traps_kills == 1 ? "one" : Utility.ToWord(traps_kills).ToLower();
                    output += " of them before ";
                    output += traps_kills == 1 ? "it" : "they";
                    output += " could do any damage. ";
                }
                string injuries_string = CombatHelpers.GetLatestInjuriesString(r, parser, r.SurvivorsAlive, "hidden knowledge battle");

                string excitement_str = null;
                string battle_str = null;

                if (r.SurvivorsWon)
                {
                    // The pronoun depends on the count that includes the dead.
                    battle_str += alive_collection.Count == 1 ? alive_collection[0].HeShe() : "We";
                    battle_str += traps_kills > 0 ? " wiped the rest out. " : " wiped them all out. ";

                    // The rampage line needs an MVP with at least five kills, and its wording
                    // differs for a lone fighter.
                    if (mvp != null && parser.GetSurvivorTotalKills(mvp) >= 5)
                    {
                        if (alive_collection.Count == 1)
                        { battle_str += mvp.Name + " slaughtered " + HelperFunctions.NounToPluralWithCount(parser.GetSurvivorTotalKills(mvp), "zombie", "zombies").ToLower() + " with " + mvp.HisHer().ToLower() + " " + parser.GetSurvivorMostPopularWeapon(mvp).ToString().ToLower() + ". "; }
                        else
                        { battle_str += mvp.Name + " went on a rampage, slaughtering " + HelperFunctions.NounToPluralWithCount(parser.GetSurvivorTotalKills(mvp), "zombie", "zombies").ToLower() + " with " + mvp.HisHer().ToLower() + " " + parser.GetSurvivorMostPopularWeapon(mvp).ToString().ToLower() + ". "; }
                    }

                    if (r.SurvivorsKilled.Count > 0)
                    {
                        // If the only death is the MVP, a pronoun refers back to them instead of
                        // repeating the list.
                        if (r.SurvivorsKilled.Count == 1 && r.SurvivorsKilled[0] == mvp)
                        { battle_str += "\n\n" + "But it came at a cost - we lost " + r.SurvivorsKilled[0].HimHer().ToLower(); }
                        else
                        { battle_str += "\n\n" + "But it came at a cost - we lost " + r.SurvivorsKilled.ToString(); }
                        battle_str += ". ";
                    }
                    else
                    { battle_str += "\n\nFortunately we didn't lose anyone in the fight. "; }

                    // A real win grants ReadTome's reward. The reader defaults to the librarian,
                    // then the first survivor at loc.
                    if (!simulation_only)
                    { excitement_str = ReadTome(loc); }
                }
                else
                {
                    // On a loss nothing is read, and the room's contents are described as
                    // destroyed.
                    battle_str += alive_collection.Count == 1 ? alive_collection[0].HeShe() : "Everyone";
                    battle_str += " was torn to shreds, nobody got out alive. If there was anything valuable in that room, it was destroyed in the fight. ";
                }

                string looting_str = null;
                string rescue_checker = null;
                // The loot text depends on who remains. Survivors still at loc try
                // ReceiveRescueItem, whose non-null text is appended directly after "found". If
                // nobody is left at loc but survivors live elsewhere, a scavenging hint is
                // written, pluralised by the number of enemy survivors killed.
                if (loc.Survivors.Count > 0)
                { rescue_checker = RescueItemHelpers.ReceiveRescueItem(loc); 
                  string sur = loc.Survivors.Count == 1 ? loc.Survivors[0].Name : "we";
                    if(rescue_checker!=null)
                    {
                        looting_str += "Searching through the bodies, "+sur+" found"+rescue_checker;
                    }
                }
                else if (GameState.Survivors.LivingSurvivors.Count > 0)
                { looting_str += "There might be something useful we can scavenge from the " + 
                    HelperFunctions.NounToPlural(r.EnemySurvivorsKilled.Count, "corpse", "corpses").ToLower() + ". "; }

                
                // The pieces are joined in order: mob intro, battle, reward, loot, injuries.
                EntryBuilder b = new EntryBuilder();
                b.AddString(output);
                b.AddString(battle_str);
                b.AddString(excitement_str);
                b.AddString(looting_str);
                b.AddString(injuries_string);


                // Battle audio plays only for a real fight, like the trap sound above.
                if(!simulation_only)
                { CombatHelpers.PlayBattleAudio(r, parser, alive_collection, loc); }

       	tracker.StoreBattleResultVariables(r, parser);
        return b.GetCompleteEntryAsString();
    }
    
    #endregion
    #region Resolution  

    /// <summary>
    /// Applies relationship changes after a survivor dies alone and returns the text, or null when
    /// at most one companion is present. Companions are split by PrejudicesExists against the lamb.
    /// The rest take negative experience 1 as a group and 3 with each prejudiced survivor, and the
    /// prejudiced group gets positive experience 2.
    /// </summary>
    public static string ApplySacrificalLambExperience(SurvivorCollection s_s, Survivor lamb)
    {
        string output = null;

        SurvivorCollection used_group = new SurvivorCollection();
        SurvivorCollection prej_group = new SurvivorCollection();
      
        foreach (Survivor s in s_s)
        {
                used_group.Add(s);
        }
        if (used_group.Contains(lamb))
        { used_group.Remove(lamb); }

        // With zero or one companion there is no group reaction, so nothing is applied and null is
        // returned.
        if (used_group.Count <= 1)
        { return null; }
        // Each survivor with a prejudice against the lamb moves from the unhappy group to
        // prej_group.
        foreach (Survivor s in s_s.ToList())
        {
            if (Tortevik.SurvivorManager.PrejudicesExists(s, lamb))
            {
                used_group.Remove(s);
                prej_group.Add(s);
            }
        }

        if (used_group.Count > 0)
        {
            used_group.ApplyNegativeExperience(1);
            foreach (Survivor s1 in used_group)
            {
                foreach (Survivor s2 in prej_group)
                {
                    // Each pairing of an unhappy and a prejudiced survivor gets its own negative
                    // experience of 3 through a two-survivor collection.
                    if (s1 != s2)
                    { GetPairInCollection(s1, s2).ApplyNegativeExperience(3); }
                }
            }
            string heshe = "was";
            // Verb agreement: two or more unhappy survivors read "were".
            if (used_group.Count > 1) { heshe = "were"; }
            output += used_group.ToString() + " " + heshe + " unhappy about letting " + lamb.Name + " go in alone";
            // When both groups exist the clauses join with "but", for example "A and B were
            // unhappy about letting C go in alone but D didn't much like her anyway."
            if (prej_group.Count > 0) { output += " but "; }
            else { output += ". "; }
        }
        if (prej_group.Count > 0)
        {
            prej_group.ApplyPositiveExperience(2);
            output += prej_group.ToString() + " didn't much like " + lamb.HimHer().ToLower() + " anyway. ";
        }

        return output;
    }
    /// <summary>
    /// Wraps two survivors in a new collection so experience can be applied to just that pair.
    /// </summary>
    public static SurvivorCollection GetPairInCollection(Survivor s1, Survivor s2)
    {
        SurvivorCollection new_sc = new SurvivorCollection() { s1, s2 };
        return new_sc;
    }
    /// <summary>
    /// A survivor stored in HiddenKnowledge_SneakyLibrarian takes priority. Otherwise GetRandom is
    /// asked for a Librarian among the given survivors; callers treat null as no librarian.
    /// </summary>
    public static Survivor GetLibrarian(SurvivorCollection s_s)
    {
        if ((Survivor)GameState.Globals["HiddenKnowledge_SneakyLibrarian"] != null)
        { return (Survivor)GameState.Globals["HiddenKnowledge_SneakyLibrarian"]; }
        
        return s_s.GetRandom("Librarian");
    }

    /// <summary>
    /// A stored searcher takes priority. Otherwise it returns the first assigned survivor of the
    /// last active SearchRooms or ExploreLocation task at loc, or null if there is none.
    /// </summary>
    public static Survivor GetSearcher(Location loc, SurvivorCollection s_s)
    {
        if ((Survivor)GameState.Globals["HiddenKnowledge_Searcher"] != null)
        { return (Survivor)GameState.Globals["HiddenKnowledge_Searcher"]; }

        Survivor output = null;
        foreach (Task t in loc.ActiveTasks)
        {
            if (t.AssignedSurvivors.Count > 0)
            {
                if (t.Name == "SearchRooms" || t.Name == "ExploreLocation")
                {
                    output = t.AssignedSurvivors[0];
                }
            }
        }
        return output;
    }

    /// <summary>
    /// Classifies the location by survivor count and librarian presence; an empty location gives
    /// none.
    /// </summary>
    private static scenario GetScenario(Location loc)
    {
        Survivor librarian = GetLibrarian(loc.Survivors);

        if (loc.Survivors.Count == 1 && librarian == null)
        { return scenario.lone_no_librarian; }
        else if (loc.Survivors.Count == 1 && librarian != null)
        { return scenario.lone_librarian; }
        else if (loc.Survivors.Count > 1 && librarian == null)
        { return scenario.group_no_librarian; }
        else if (loc.Survivors.Count > 1 && librarian != null)
        { return scenario.group_librarian; }

        return scenario.none;
    }

    /// <summary>
    /// Past-tense retelling of the discovery that opens every answer's diary entry. The searcher
    /// falls back to the first survivor, as in LongDescription.
    /// </summary>
    public static string GetResolutionIntroString(Tortevik.LocationManager.Location loc)
    {
        scenario s = GetScenario(loc);
        Survivor librarian = GetLibrarian(loc.Survivors);
        Survivor searcher = GetSearcher(loc, loc.Survivors);
        if (searcher == null)
        { searcher = loc.Survivors[0]; }

        string output = null;

        switch (s)
        {
            case scenario.lone_no_librarian:
                output = null;
                output += loc.Survivors[0].Name + " discovered a heavily boarded up door. A sign on the door read 'Private Collection'. " +
                    loc.Survivors[0].Name + " heard dozens of zombies, maybe more, shuffling around on the other side. ";
                break;

            case scenario.lone_librarian:
                output += librarian.Name + " discovered a heavily boarded up door. The room contained a private collection of books owned by one of the library's oldest patrons. " + "\n\n" +
                    librarian.Name + " heard dozens of zombies behind the door, but " + librarian.HeShe().ToLower() + " knew a secret way inside. ";
                break;

            case scenario.group_no_librarian:
                if (searcher == null)
                { searcher = loc.Survivors[0]; }
                output += searcher.Name + " discovered a heavily boarded up door. A sign on the door read 'Private Collection'. " +
                    searcher.Name + " heard dozens of zombies, maybe more, shuffling around on the other side. ";
                break;

            // Both branches end with "the room ", so the shared clause below completes the
            // sentence.
            case scenario.group_librarian:
                if (searcher != librarian)
                {
                    output += searcher.Name + " discovered a heavily boarded up door. " + librarian.Name + " said that the room ";
                        
                }
                else
                {
                    output += librarian.Name + " discovered a heavily boarded up door. " + librarian.HeShe() + " said that the room ";

                }
                output += "contained a private collection of books owned by one of the library's oldest patrons. ";
                break;
        }

        return output;
    }
    /// <summary>
    /// Builds the reward text for whoever gets into the room. The reader defaults to the librarian,
    /// then the first survivor at loc. One branch raises knowledge of a random task for all living
    /// survivors. The other hides an item cache at a location and names its address.
    /// </summary>
    public static string ReadTome(Location loc, Survivor reader = null, Location cache_target_loc = null)
    {
        if (reader == null)
        {
            reader = GetLibrarian(loc.Survivors);
            if (reader == null)
            { reader = loc.Survivors[0]; }
        }
        string output = null;
        if (GameManager.Random.Next(0, 1) == 0)
        {
            // Candidate tasks exclude idle tasks, rest tasks and the listed names. Keys rather
            // than names are collected for the lookup below.
            List<string> ignored_tasks = new List<string>() { "DinnerParty", "CreateDistraction", "Rest", "IdleRest", "Drink" };
            List<string> possible_tasks = new List<string>();
            foreach (KeyValuePair<string, TaskManager.Task> kvp in TaskManager.TaskDatabase)
            { if (!kvp.Value.IsIdleTask && !kvp.Value.IsRestTask && !ignored_tasks.Contains(kvp.Value.Name)) { possible_tasks.Add(kvp.Key); } }

            TaskManager.Task t = TaskManager.TaskDatabase[possible_tasks.Random()];
            // Knowledge of the chosen task is adjusted for every living survivor, not just the
            // reader.
            HelperFunctions.AdjustTaskKnowledge(GameState.Survivors.LivingSurvivors, t, 3f, 2f, 6f);
            string gerund = t.Gerund;
            // An alternative phrasing replaces the gerund when the helper provides one.
            if (HelperFunctions.GetAlternativeToGerund(t) != null)
            { gerund = HelperFunctions.GetAlternativeToGerund(t); }
            output += reader.Name + " found some old books. One was filled with helpful tips on " + gerund.ToLower() + ". This should make that job easier. ";
        }
        else
        {
            // pick a type of cache:
            int type = GameManager.Random.Next(0, 3);
            List<Item.GameItemTypes> possible_types = new List<Item.GameItemTypes>();
            int min = 0;
            int max = 0;
            string type_label = null;
            switch (type)
            {
                case 0: possible_types.Add(Item.GameItemTypes.Ammunition); type_label = "ammo";  min = 5; max = 200;  break;
                case 1: possible_types.Add(Item.GameItemTypes.Medicine); type_label = "medical supplies"; min = 2; max = 10; break;
                case 2: possible_types.Add(Item.GameItemTypes.Food); type_label = "food"; min = 5; max = 10; break;
                case 3: possible_types.Add(Item.GameItemTypes.Weapon); possible_types.Add(Item.GameItemTypes.Weapon); type_label = "weapons"; min = 2; max = 5; break;
            }
            // pick a location, a room in that location, which types to use, a quantity of each of those types

            Location target_loc = cache_target_loc;
            // Without a given target, the cache goes to a random accessible location.
            if (target_loc == null)
            { target_loc = GameState.Locations.AllLocations.GetAccessible().Random(); }

            // All non-ammo items go into one random room of that location.
            Tortevik.LocationManager.Location.Room room = target_loc.GetRandomRoom();
            List<string> names = new List<string>();
            foreach (Item.GameItemTypes x in possible_types)
            {
                // Non-special items of the chosen types are the candidates.
                foreach (Item i in ItemManager.ItemDatabase)
                {
                    if (i.PrimaryItemType == x && !i.IsSpecial)
                    { names.Add(i.Name); }
                }
            }
            names.Shuffle<string>();

            List<string> to_use = new List<string>();
            // At most three of the shuffled names are used.
            if (names.Count > 3)
            { to_use.AddRange(names.GetRange(0, 3)); }
            else
            { to_use = names; }
            foreach (string name in to_use)
            {
                // Each name gets its own quantity, from min up to max minus one, since the upper
                // bound is exclusive.
                int count = GameManager.Random.Next(min, max);
                // Ammo is recorded as a hidden ammo count for the weapon type it fits. Other types
                // are cloned one item at a time into the room and marked hidden.
                if (type_label == "ammo")
                {
                    Item new_one = ItemDatabase.GetItemWithName(name).Clone();
                    target_loc.AddHiddenAmmo(new_one.GetProperty<Item.AmmunitionProperties>().WeaponType, count);
                }
                else
                {
                    for (int j = 0; j < count; j++)
                    {
                        Item new_one = ItemDatabase.GetItemWithName(name).Clone();
                        room.Items.Add(new_one);
                        new_one.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
                    }
                }
            }
            // The text names the target location and its address so the player can find the cache.
            output += reader.Name + " found some old town maps. It looks like there's a cache of " + type_label + " hidden inside the " + target_loc.Name.ToLower() + " at " + target_loc.Address + ". ";



        }


        return output;
    }
    #endregion
    #endregion
}
