/*
 * Runs a survivor task that clears corpses from a location that has been investigated. Conditions
 * binds the shared static tracker and allows the task only while the location holds corpses; it
 * has to run before the simulation tick, which writes to that tracker. Each simulation tick equips
 * cleaning tools, rolls per survivor per corpse attempt, lowers room corpse counts, may drop loot
 * or recover crossbow quarrels, and writes one diary entry, while turn ticks only report
 * relationship changes. A counter kept in the location's custom values spaces out the "still
 * removing" message.
 */
using System;
using System.Collections.Generic;

internal class ZafehouseScript_Task_CorpseCleanup
{
    /// <summary>
    /// Static, so one tracker is shared by every instance of this task; it holds whichever task
    /// last passed through Conditions, and the simulation tick records removed corpses there.
    /// </summary>
    static TaskTracker tracker;
    
    static string tracker_key_corpses_cleaned = "Corpses removed";
    
    /// <summary>
    /// Each key listed here is incremented by zero in Conditions, so it is touched on the tracker
    /// before any corpse is counted.
    /// </summary>
    static string[] initial_tracker_variables = new string[] { tracker_key_corpses_cleaned };
	
	/// <summary>
	/// Uses Dictionary.Add for the extra parameters, so the dictionary passed in must not already
	/// hold these keys or an ArgumentException is thrown.
	/// </summary>
	public static void Task_CorpseCleanup_Initialise(ref int tickInterval, ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref System.Collections.Generic.Dictionary<string, object> extraParameters)
	{
		tickInterval = 60;
		
		personalityRequirements = new Tortevik.SurvivorManager.SurvivorPersonality(Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High);
		
		statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(1, 0, 0, 2);
		
		isIdleTask = false;
		
		extraParameters.Add("Gerund", "Cleaning up corpses");
		extraParameters.Add("ConditionsText", "Requires corpses.");
		extraParameters.Add("IsCorpseCleanupTask", true);
        extraParameters.Add("Knowledge", new Dictionary<string, float>{ { "Cleaner", 3f } });
	}

    public static bool Task_CorpseCleanup_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        // Rebinds the shared tracker to this task every time conditions are checked.
        tracker = Trackers.GetTaskTracker(_t);
        foreach (string s in initial_tracker_variables) tracker.IncrementTaskVariable(s, 0);
        
        // Both checks are needed: an uninvestigated location is rejected even when it has corpses,
        // and an investigated one with zero corpses is rejected too.
        if (_t.Location.DiscoveryState == Tortevik.LocationManager.DiscoveryStates.Investigated && HelperFunctions.TotalCorpsesAtLocation(_t.Location) > 0)
        {
            return true;
        }
        return false;
    }
		
	public static string Task_CorpseCleanup_Status(ref Tortevik.TaskManager.Task _t) 
	{
        return "Clean up corpses.";
    }
	
	public static void Task_CorpseCleanup_OnTurnTick(ref Tortevik.TaskManager.Task _t) 
	{ 
        EntryBuilder eb = new EntryBuilder(_t.Location);
        eb.AddString(TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn(_t));
        eb.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
    }
	
	/// <summary>
	/// Works through rooms in collection order and stops at the first room that still has corpses
	/// after this tick. The diary text is then built from the cleaned and unclean room lists, the
	/// loot gathered and the quarrels recovered, and written once. Always returns false.
	/// </summary>
	public static bool Task_CorpseCleanup_OnSimulationTick(ref Tortevik.TaskManager.Task _t) 
	{ 
        EntryBuilder sb = new EntryBuilder(_t.Location);
        List<string> roomsCleaned = new List<string>();
        List<string> roomsStillUnclean = new List<string>();
        Dictionary<Tortevik.SurvivorManager.Survivor, Tortevik.ItemManager.ItemCollection> loot_finders = new Dictionary<Tortevik.SurvivorManager.Survivor, Tortevik.ItemManager.ItemCollection>();

        // Tools are assigned before any roll, so the CleaningBonus tool bonus added to each
        // calculator sees the equipped items.
        AssignTools(_t, "CleaningBonus");
        int quarrelsRecovered = 0;

        foreach (Tortevik.LocationManager.Location.Room r in _t.Location.Rooms)
        {
            // Kept so the room can be checked afterwards for whether any survivor removed a corpse
            // this tick.
            int corpses_before = r.Corpses;

            if (r.Corpses > 0)
            {
                foreach (Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
                {
                    // The bound is re-read after each removal, so attempts shrink as corpses go: a
                    // survivor who succeeds every roll in a room of 4 makes two attempts (i=0 with
                    // 4 left, i=1 with 3 left, then 2 < 2 ends the loop), and the next survivor
                    // starts again at 0 on the remaining 2.
                    for (int i = 0; i < r.Corpses; i++)
                    {
                        int min_roll = 75;
                        int max_roll = 75;
                        float roll_strictness = 1f;

                        TaskCalculator calc = new TaskCalculator(_t, min_roll, max_roll, roll_strictness);

                        calc.AddSurvivorToolBonus(s, "CleaningBonus", 1f);
                        calc.AddSurvivorEffectivenessBonus(s, 0f);
                        calc.AddRelationshipPenalty(0.5f);
                        bool result = calc.RollAndAdjustRelationshipsOnSurvivor(s, -1f, -1f);
                        
                        if (result)
                        {
                            // A separate rare chance per removed corpse: a note is received only
                            // when this roll is exactly 0.
                            if (Tortevik.GameManager.Random.Next(0, 999) == 0) RescueItemHelpers.ReceiveNoteFromCorpses(_t.Location);
                            
                            // GetCorpseLoot has already placed the items at the location;
                            // loot_finders only groups them per survivor for the report.
                            Tortevik.ItemManager.ItemCollection loot = GetCorpseLoot(_t, s);
                            
                            if(loot.Count > 0)
                            {
                                if (!loot_finders.ContainsKey(s)) loot_finders.Add(s, new Tortevik.ItemManager.ItemCollection());
                                
                                loot_finders[s].AddRange(loot);
                            }
                            
                            r.Corpses -= 1;
                            
                            tracker.IncrementTaskVariable(tracker_key_corpses_cleaned, 1);
                        }
                        // Quarrel recovery is tried on every attempt, whether or not the corpse
                        // roll succeeded, while fired quarrels remain. Each success subtracts two,
                        // clamped at zero, but counts one recovered quarrel: with 3 fired, two
                        // successes give 3→1→0 and quarrelsRecovered 2.
                        if (_t.Location.QuarrelsFired > 0)
                        {
                            TaskCalculator rcalc = new TaskCalculator(_t, 65, 95, 1f);
                        
                            rcalc.AddSurvivorToolBonus(s, "CleaningBonus", 1f);
                            rcalc.AddSurvivorEffectivenessBonus(s, 0f);
                            rcalc.AddRelationshipPenalty(0.5f);
                            
                            bool qresult = rcalc.Roll();
                            
                            if (qresult)
                            {
                                _t.Location.QuarrelsFired = Math.Max(0, _t.Location.QuarrelsFired - 2);
                                quarrelsRecovered++;
                            }
                        }
                        // Once no corpses remain anywhere at the location, any remaining fired
                        // quarrels are written off.
                        if (_t.Location.GetCorpseCount() == 0) _t.Location.QuarrelsFired = 0;
                    }
                }
                
                // Guarantees progress: if no survivor removed a corpse in this room, for example
                // because every roll failed or nobody is assigned, one corpse is removed anyway.
                if (r.Corpses == corpses_before && r.Corpses > 0) r.Corpses -= 1;
                
                // Rooms that start the tick with zero corpses are skipped above and never appear
                // in either list.
                if (r.Corpses == 0)
                {
                    roomsCleaned.Add(r.Name);
                }
                else
                {
                    roomsStillUnclean.Add(r.Name);
                    // Stops at the first room left unclean, so rooms after it wait for later ticks
                    // and roomsStillUnclean never holds more than one name.
                    break;
                }
            }
        }
        
        // Starts as null; += on a null string concatenates as if it were empty, and report stays
        // null when no room was listed, which the closing message below checks.
        string report = null;
        
        if (roomsCleaned.Count > 0)
        {
            string strEnd = HelperFunctions.GetStringSeq(roomsCleaned, 0);
            report += _t.AssignedSurvivors.ToString() + " removed all corpses from the " + strEnd.ToLower() + ". ";
            
            if (roomsStillUnclean.Count > 0) report += _t.AssignedSurvivors.HeSheThey() + " " + _t.AssignedSurvivors.IsAre().ToLower() + " now cleaning up the " + HelperFunctions.GetStringSeq(roomsStillUnclean, 0).ToLower() + ". ";
        }
        else if(roomsStillUnclean.Count > 0)
        {
            // Spaces out the "still removing" line when no room finished. GetProgress creates the
            // counter at 0 if absent; from 0, the next three such ticks raise it to 1, 2 and 3
            // without a message, and the fourth writes the line and resets it to 0.
            if (GetProgress(_t) >= 3)
            {
                string strEnd = HelperFunctions.GetStringSeq(roomsStillUnclean, 0);
                report += _t.AssignedSurvivors.ToString() + " " + _t.AssignedSurvivors.IsAre().ToLower() + " removing corpses from the " + strEnd.ToLower() + ". ";
                ResetProgress(_t);
            }
            else SetProgress(_t);
        }
        
        sb.AddString(report);
        
        if (loot_finders.Count > 0)
        {
            string xstr = null;
            
            Tortevik.ItemManager.ItemCollection gathered_items = new Tortevik.ItemManager.ItemCollection();
            // All survivors' loot is merged into one collection, so a single grouped sentence
            // names every finder and item.
            foreach (var x in loot_finders) gathered_items.AddRange(x.Value);
            Tortevik.SurvivorManager.SurvivorCollection survivors = new Tortevik.SurvivorManager.SurvivorCollection();
            survivors.AddRange(loot_finders.Keys);

            xstr = survivors.ToString() + " scavenged " + gathered_items.ToGroupedString() + " while cleaning up corpses. ";
            
            sb.AddString(xstr);
        }
        
        // Runs after the loot sentence because its wording continues from that sentence when loot
        // was found.
        DoQuarrelRecovery(sb, loot_finders, quarrelsRecovered, _t);
        
        // When the last corpse is gone, the closing sentence names the survivors only if no room
        // report was written, and the assigned survivors are then cleared from the task.
        if (HelperFunctions.TotalCorpsesAtLocation(_t.Location) == 0)
        {
            if (report == null) sb.AddString(_t.AssignedSurvivors.ToString() + " reported that all corpses have been removed from the " + _t.Location.Name.ToLower() + ". ");
            else sb.AddString("All corpses have been removed from the " + _t.Location.Name.ToLower() + ". ");
            _t.AssignedSurvivors.Clear();
        }
        
        // Runs after the survivors may have been cleared above; in that case the trap event finds
        // nobody to credit.
        if (_t.Location.ZombiesKilledInTrapsWhileAbsent > 0) DoTrapKilledZombiesEvent(_t);
        
        sb.WriteToDiary(Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        
        return false; 
    }
    
    /// <summary>
    /// Adds a sentence about recovered quarrels and puts that many crossbow quarrels at the
    /// location; does nothing when none were recovered. If loot was found this tick, the sentence
    /// uses a pronoun for the loot finders so that it follows the scavenged sentence; otherwise it
    /// names all assigned survivors.
    /// </summary>
    static void DoQuarrelRecovery(EntryBuilder entry, Dictionary<Tortevik.SurvivorManager.Survivor, Tortevik.ItemManager.ItemCollection> loot_finders, int quarrelsRecovered, Tortevik.TaskManager.Task _t)
    {
        if (quarrelsRecovered > 0)
        {
            string strQ = " quarrels ";
            if (quarrelsRecovered == 1) strQ = " quarrel ";
            Tortevik.SurvivorManager.SurvivorCollection survivors = new Tortevik.SurvivorManager.SurvivorCollection(loot_finders.Keys);
            
            if (loot_finders.Count > 0)
            {
                string strPostPhrase = "lodged in the bodies. ";
                if (quarrelsRecovered == 1) strPostPhrase = "lodged in a body. ";

                string xstr = survivors.HeSheThey() + " also pulled out " + quarrelsRecovered.ToString() + " undamaged" + strQ + strPostPhrase;
                
                entry.AddString(xstr);
            }
            else
            {
                string strPostPhrase = "stuck in corpses. ";
                if (quarrelsRecovered == 1) strPostPhrase = "stuck in a corpse. ";
                
                string xstr = "While cleaning up, " + _t.AssignedSurvivors.ToString() + " pulled out " + quarrelsRecovered.ToString() + " undamaged" + strQ + strPostPhrase;
                
                entry.AddString(xstr);
            }
            
            // One clone of the default crossbow ammo carries the whole count as its quantity,
            // rather than one item per quarrel.
            Tortevik.ItemManager.Item item = Tortevik.ItemManager.DefaultCrossbowAmmoItem.Clone(true);
            item.Quantity = quarrelsRecovered;
            _t.Location.AddItem(item);
        }
    }
    
    /// <summary>
    /// Credits the assigned survivor with the highest full acumen, taken from a score collection
    /// sorted descending, with a diary line about zombies killed in traps while the location was
    /// empty. The counter is reset to zero even when no survivor is assigned, so those kills are
    /// then dropped without an entry.
    /// </summary>
    static void DoTrapKilledZombiesEvent(Tortevik.TaskManager.Task _t)
    {
        Tortevik.LocationManager.Location loc = _t.Location;
        Tortevik.GameManager.Collections.ScoreCollection<Tortevik.SurvivorManager.Survivor> winner = new Tortevik.GameManager.Collections.ScoreCollection<Tortevik.SurvivorManager.Survivor>();
        winner.SortMode = Tortevik.GameManager.Collections.SortModes.Descending;
        
        foreach (Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            winner.Add(s, s.Statistics.Acumen.Full);
        }
        
        if (winner.Count > 0)
        {
            string bodystring = " noticed a body ";
            // Singular wording is used only for exactly one body; every other count uses the
            // counted-bodies form.
            if (loc.ZombiesKilledInTrapsWhileAbsent != 1) bodystring = " counted " + loc.ZombiesKilledInTrapsWhileAbsent.ToString() + " bodies ";
            
            Tortevik.SurvivorManager.Survivor top = winner.FirstItem;
            
            Tortevik.DiaryManager.AddEntry(loc, new string[] { "While cleaning, ", top.Name, bodystring, "caught in the traps at the ", loc.Name.ToLower(), "." } );
        }
        
        loc.ZombiesKilledInTrapsWhileAbsent = 0;
    }
	
	public static void Task_CorpseCleanup_OnFirstRun(ref Tortevik.TaskManager.Task _t) 
	{ 
        
    }

    /// <summary>
    /// Gives each assigned survivor the tool item with the best value for tool_property; the
    /// loudness argument is passed through to that call.
    /// </summary>
    static void AssignTools(Tortevik.TaskManager.Task _t, string tool_property)
    {
		foreach(Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors) s.AssignItemWithBestProperty(_t, Tortevik.ItemManager.Item.GameItemTypes.Tool, tool_property, Tortevik.MapManager.Loudness.VeryHigh);
    }

    /// <summary>
    /// Rolls for loot from one corpse and returns it, also adding each item to the task's location,
    /// so callers must not add it again. The multiplier is the survivor's effectiveness capped at 5
    /// and rounded up, for example 2.3 → 3; loot is found only when it beats a random draw starting
    /// at 1, so higher effectiveness passes more often.
    /// </summary>
    public static Tortevik.ItemManager.ItemCollection GetCorpseLoot(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.Survivor s)
    {
        Tortevik.ItemManager.ItemCollection icoll = new Tortevik.ItemManager.ItemCollection();
        Tortevik.SurvivorManager.SurvivorCollection scoll = new Tortevik.SurvivorManager.SurvivorCollection();

        int multiplier = (int)Math.Ceiling(Math.Min(5f, Tortevik.TaskManager.CalculateSurvivorEffectivenessForTask(_t, s, 1f)));

        if (multiplier > Tortevik.GameManager.Random.Next(1, 15))
        {
            // Loot is food by default; one outcome of the draw below switches it to medicine with
            // a quarter factor, so medicine stays scarce: with multiplier 3 it gives Ceiling(0.75)
            // = 1 item, where food with a factor of 1 gives 3.
            Tortevik.ItemManager.Item.GameItemTypes type = Tortevik.ItemManager.Item.GameItemTypes.Food;
            float quant = Tortevik.GameManager.Random.Next(1, 2);

            if (Tortevik.GameManager.Random.Next(0, 5) == 0)
            {
                type = Tortevik.ItemManager.Item.GameItemTypes.Medicine;
                quant = 0.25f;
            }

            // Candidate names are every food item, or every medicine item except painkillers and
            // antibiotics, which corpse loot never yields.
            List<string> bag = new List<string>();

            foreach (Tortevik.ItemManager.Item i in Tortevik.ItemManager.ItemDatabase)
            {
                if (i.PrimaryItemType == type)
                {
                    if (i.PrimaryItemType == Tortevik.ItemManager.Item.GameItemTypes.Medicine)
                    {
                        if (i.Name != "Packet of painkillers" && i.Name != "Dose of antibiotics") bag.Add(i.Name);
                    }
                    else if (i.PrimaryItemType == Tortevik.ItemManager.Item.GameItemTypes.Food)
                    {
                        bag.Add(i.Name);
                    }
                }
            }

            // The item count is the multiplier times the quantity factor, rounded up; each item is
            // a fresh clone picked at random from the bag.
            for (int y = 0; y < Math.Ceiling(multiplier * quant); ++y)
            {
                Tortevik.ItemManager.Item item = Tortevik.ItemManager.ItemDatabase.GetItemWithName(bag[Tortevik.GameManager.Random.Next(0, bag.Count - 1)]).Clone(true);
                
                icoll.Add(item);
                
				_t.Location.AddItem(item);

                if (!scoll.Contains(s)) scoll.Add(s);
            }
        }
        
        return icoll;
    }
    
    /// <summary>
    /// The counter lives in the location's custom values, so anything at that location using the
    /// same key shares it. The seed of 2 applies only when the key is missing; in the simulation
    /// tick, GetProgress always runs first and creates the key at 0.
    /// </summary>
    public static void SetProgress(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!cleaning_progress")) _t.Location.CustomValues.Add("!cleaning_progress", 2);
        
        int i = (int)_t.Location.CustomValues["!cleaning_progress"];
        
        _t.Location.CustomValues["!cleaning_progress"] = i + 1;
    }
    
    /// <summary>
    /// Creates the key if it is missing, then sets it to 0 either way.
    /// </summary>
    public static void ResetProgress(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!cleaning_progress")) _t.Location.CustomValues.Add("!cleaning_progress", 0);
        
        _t.Location.CustomValues["!cleaning_progress"] = 0;
    }
    
    /// <summary>
    /// Reading creates the key at 0 when it is absent, so after the first check the location always
    /// has a progress value.
    /// </summary>
    public static int GetProgress(Tortevik.TaskManager.Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!cleaning_progress")) _t.Location.CustomValues.Add("!cleaning_progress", 0);
        
        return (int)_t.Location.CustomValues["!cleaning_progress"];
    }
}
