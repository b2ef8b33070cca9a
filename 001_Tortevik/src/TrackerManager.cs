/*
 * Keeps one statistics tracker per task, event or dilemma name in three static dictionaries, and
 * builds flat name-to-text summaries from them. The Get methods create a tracker the first time a
 * name is asked for and return that same object afterwards, so every caller using a name shares
 * its state. The Stats methods walk TaskManager.TaskDatabase or fixed event names, collect
 * dictionaries from the trackers and merge them into one output. DilemmaTracker records each
 * occurrence of a dilemma as an array of "name=value" strings under a growing integer key, and
 * Initialise has to open an occurrence before any Store call can add to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.DataManager;
using static Tortevik.ItemManager;
using Extensions;
using static Tortevik.GameManager.Collections;
using static Tortevik.BattleManager;
using static Tortevik.SurvivorManager;

//Tracks statistics for a number of different Task, Event, and Dilemma calls
//New tracker classes can be added here
//Each tracker contains other tracker objects + relevant methods for getting the required stats
public static class Trackers
{
    /// <summary>
    /// Keyed by task name and filled only through GetTaskTracker.
    /// </summary>
    public static Dictionary<string, TaskTracker> TaskTrackerDatabase = new Dictionary<string, TaskTracker>();

    public static Dictionary<string, EventTracker> EventTrackerDatabase = new Dictionary<string, EventTracker>();

    public static Dictionary<string, DilemmaTracker> DilemmaTrackerDatabase = new Dictionary<string, DilemmaTracker>();

    public static TaskTracker GetTaskTracker(TaskManager.Task t)
    {
        if (!TaskTrackerDatabase.ContainsKey(t.Name))
        {
            // Only the first task seen for a name is used to build the tracker; later calls with
            // the same name return the existing tracker whatever task is passed.
            TaskTrackerDatabase.Add(t.Name, new TaskTracker(t.Clone()));
        }

        return TaskTrackerDatabase[t.Name];
    }

    public static EventTracker GetEventTracker(string eventName)
    {
        if (!EventTrackerDatabase.ContainsKey(eventName))
        {
            // Unknown names are never rejected, so a misspelt event name silently gets its own
            // empty tracker.
            EventTrackerDatabase.Add(eventName, new EventTracker(eventName));
        }

        return EventTrackerDatabase[eventName];
    }

    public static DilemmaTracker GetDilemmaTracker(string dilemma_name)
    {
        if (!DilemmaTrackerDatabase.ContainsKey(dilemma_name))
        {
            DilemmaTrackerDatabase.Add(dilemma_name, new DilemmaTracker(dilemma_name));
        }

        return DilemmaTrackerDatabase[dilemma_name];
    }

    //Examples of gathering stats (used in dilemma writer)
    public static Dictionary<string, string> ItemStats()
    {
        //Get the most useful item from each task
        List<string> banned_tasks = new List<string>() { "Snipe", "Drink", "Maintain", "PlayChess", "Solitaire", "Excercise", "Rest", "IdleRest" };
        // Tasks in banned_tasks are skipped here and in HousekeepingStats; Snipe is reported
        // separately by CombatStats.
        List<Dictionary<string, string>> ListOfTrackerDictionaries = new List<Dictionary<string, string>>();

        foreach (var t in TaskManager.TaskDatabase)
        {
            if (!banned_tasks.Contains(t.Key))
            {
                // Calling GetTaskTracker here creates a tracker for any task that has none yet.
                ListOfTrackerDictionaries.Add(GetTaskTracker(TaskManager.TaskDatabase[t.Key]).GetMostUsefulItem());
            }
        }

        Dictionary<string, string> OutputDictionary = new Dictionary<string, string>();

        foreach (var d in ListOfTrackerDictionaries)
        {
            foreach (var v in d)
            {
                // Add throws an ArgumentException if two tasks return the same key, so the keys
                // from GetMostUsefulItem must differ from task to task.
                OutputDictionary.Add(v.Key, v.Value);
            }
        }

        return OutputDictionary;
    }

    public static Dictionary<string, string> HousekeepingStats()
    {
        //Mangage tasks
        List<string> banned_tasks = new List<string>() { "Snipe", "Drink", "Maintain", "PlayChess", "Solitaire", "Excercise", "Rest", "IdleRest" };
        List<Dictionary<string, string>> ListOfTrackerDictionaries = new List<Dictionary<string, string>>();

        //Manage survivors involved/killed in all important tasks
        ScoreCollection<string> ImportantSurvivorColl = new ScoreCollection<string>();
        foreach (var t in TaskManager.TaskDatabase)
        {
            if (!banned_tasks.Contains(t.Key))
            {
                // Both dictionaries from every tracked task go into one list and are merged below,
                // where repeated keys are added together.
                ListOfTrackerDictionaries.Add(GetTaskTracker(TaskManager.TaskDatabase[t.Key]).GetTaskSpecificVariables());
                ListOfTrackerDictionaries.Add(GetTaskTracker(TaskManager.TaskDatabase[t.Key]).GetBestAndWorst());

                //Keep track of which survivors are involved in each scenario
                foreach (var n in GetTaskTracker(TaskManager.TaskDatabase[t.Key]).GetAllSurvivorKeys())
                {
                    // A survivor's score is the sum of its SurvivorRatio over all non-banned
                    // tasks, for example 0.5 in one task plus 0.25 in another gives 0.75.
                    if (!ImportantSurvivorColl.Contains(n))
                    {
                        ImportantSurvivorColl.Add(n, 0);
                    }

                    float c = ImportantSurvivorColl[n];
                    ImportantSurvivorColl[n] = c + GetTaskTracker(TaskManager.TaskDatabase[t.Key]).SurvivorRatio(n);
                }
            }

            // Eating stats are added when the loop reaches the "Cook" entry, so they appear only
            // if TaskDatabase has that key and are added at most once.
            if (t.Key == "Cook")
            {
                ListOfTrackerDictionaries.Add(GetEventTracker("Event_Tracker_Eat").GetEventVariables());
                ListOfTrackerDictionaries.Add(GetEventTracker("Event_Tracker_Eat").GetBestSurvivorEventVariables());
            }
        }

        //Add all stats to the output dictionary
        Dictionary<string, string> OutputDictionary = new Dictionary<string, string>();
        foreach (var d in ListOfTrackerDictionaries)
        {
            foreach (var v in d)
            {
                // Repeated keys are summed as integers, for example "3" and "4" become "7";
                // Convert.ToInt32 throws a FormatException for text such as "1.5" or a name, so
                // any key shared between trackers must carry whole-number text.
                if (OutputDictionary.ContainsKey(v.Key))
                {
                    int c = Convert.ToInt32(OutputDictionary[v.Key]);
                    c += Convert.ToInt32(v.Value);
                    OutputDictionary[v.Key] = c.ToString();
                }
                else
                {
                    OutputDictionary.Add(v.Key, v.Value);
                }
            }
        }

        //Add all survivor involvements (in most impactful events) to the dictionary
        DebugManager.Log.Write("SURVIVORS INVOLVED", false);
        // Scores are logged before sorting, in the collection's current order.
        foreach (var n in ImportantSurvivorColl)
        {
            DebugManager.Log.Write(n + " " + ImportantSurvivorColl[n], false);
        }
        // After the descending sort, index 0 holds the highest total and the last index the
        // lowest; with a single survivor both entries name the same one.
        ImportantSurvivorColl.Sort(SortModes.Descending);
        if (ImportantSurvivorColl.Count > 0)
        {
            OutputDictionary.Add("Most useful survivor", ImportantSurvivorColl[0]);
            OutputDictionary.Add("Least useful survivor", ImportantSurvivorColl[ImportantSurvivorColl.Count - 1]);
        }

        return OutputDictionary;
    }

    //Add things you want to track here
    public static Dictionary<string, string> RelationshipStats()
    {
        // Only one event tracker feeds this summary, so the merge below cannot meet a duplicate
        // key.
        List<Dictionary<string, string>> ListOfTrackerDictionaries = new List<Dictionary<string, string>>()
        {
            GetEventTracker("Event_RelationshipEvents").GetEventVariables()
        };

        Dictionary<string, string> OutputDictionary = new Dictionary<string, string>();
        foreach (var d in ListOfTrackerDictionaries)
        {
            foreach (var v in d)
            {
                OutputDictionary.Add(v.Key, v.Value);
            }
        }

        return OutputDictionary;
    }

    public static Dictionary<string, string> CombatStats()
    {
        // TaskDatabase["Snipe"] throws a KeyNotFoundException if no task has that name.
        List<Dictionary<string, string>> ListOfTrackerDictionaries = new List<Dictionary<string, string>>()
        {
            GetTaskTracker(TaskManager.TaskDatabase["Snipe"]).GetTaskSpecificVariables(),
            GetTaskTracker(TaskManager.TaskDatabase["Snipe"]).GetBestAndWorst(),
            GetEventTracker("Event_TrapEvent").GetEventVariables(),
            GetEventTracker("Event_MovementEvents").GetEventVariables(),
            GetEventTracker("Event_MovementEvents").GetBestSurvivorEventVariables()
        };

        Dictionary<string, string> OutputDictionary = new Dictionary<string, string>();
        foreach (var d in ListOfTrackerDictionaries)
        {
            foreach (var v in d)
            {
                // Add throws if any two of the five dictionaries above share a key.
                OutputDictionary.Add(v.Key, v.Value);
            }
        }

        return OutputDictionary;
    }
}

//This tracks statistics for a writer
public class DilemmaTracker : IDilemmaTracker
{
    //We will capture the name of the dilemma, then all statistics of interest from each battle/writer call
    private Dictionary<int, string[]> dilemma_data = new Dictionary<int, string[]>();
    /// <summary>
    /// Used as the title of the debug output.
    /// </summary>
    public string dilemma_name;

    /// <summary>
    /// Leaves dilemma_name null.
    /// </summary>
    public DilemmaTracker() { }

    public DilemmaTracker(string d_name)
    {
        this.dilemma_name = d_name;
    }

    public void Initialise(Tortevik.LocationManager.Location loc, SurvivorCollection s_s)
    {
        SurvivorCollection SurvColl = new SurvivorCollection(s_s); //To avoid passing string and survivorcollection to the function

        if (SurvColl == null)
        { //For boss battles
            SurvColl = loc.Survivors;
        }

        // The new occurrence key is one above the highest existing key: 0 when empty, 4 after data
        // with keys {0, 3} has been imported.
        int var_pos = 0; //We'll set up an array of strings as Key, Value pairs when we store each battle/event
        if (dilemma_data.Count > 0)
        {
            var_pos = dilemma_data.Keys.ToList<int>().Max() + 1;
        }
        // The empty array marks the open occurrence; AddVariable always writes to the highest key,
        // so every later Store call goes to this occurrence.
        dilemma_data.Add(var_pos, new string[] { });

        //Battle variables
        AddVariable("Game mode", GameState.GameMode + "");
        AddVariable("Initial number of survivors", SurvColl.Count.ToString());
        AddVariable("Initial average relationships", SurvColl.GetAverageRelationshipScore() + "");
        AddVariable("Location", loc.Name);
        AddVariable("Security level", loc.GetSecurityLevel() + "");
        AddVariable("Number of traps", loc.GetCurrentTraps() + "");
        // Whole days since GameManager.StartDate; 2 days and 20 hours gives 2.
        AddVariable("Day", (GameState.Time.Now - GameManager.StartDate).Days + "");
        AddVariable("Hour", GameState.Time.Now.Hour + "");
    }

    //As above, but for boss battles where we don't want to pass the survivor collection via a string
    public void Initialise(Tortevik.LocationManager.Location loc)
    {
        // Uses the location's own survivors in place of a passed collection.
        Initialise(loc, loc.Survivors);
    }

    //Choice statistics
    public void StoreChoice(string choice)
    {
        AddVariable("Choice", choice);
    }

    //Any additional variables we want (number of survivors killed etc)
    public void StoreResultVariables(Dictionary<string, string> custom_vars)
    {
        foreach (var kv in custom_vars)
        {
            AddVariable(kv.Key, kv.Value);
        }
    }

    //Item statistics
    public void StorePreBattleItemLoadout(ItemCollection items)
    {
        // The "Available: " prefix keeps loadout entries apart from the "Battle: " entries written
        // after the fight.
        var summary_dict = items.GetWeaponLoadoutSummary();
        foreach (var i in summary_dict)
        {
            AddVariable("Available: " + i.Key, i.Value.ToString());
        }
    }

    public void StoreBattleResultVariables(BattleResult br, BattleNarrativeParser bnr)
    {
        AddVariable("Survivors killed", br.SurvivorsKilled.Count.ToString());
        AddVariable("Enemies killed", br.EnemySurvivorsKilled.Count.ToString());
        AddVariable("Zombies killed", bnr.GetTotalZombiesKilled() + "");
        AddVariable("Survivors infected", br.SurvivorsInfected.Count.ToString());

        //For each item, go through items used by survivors that were used by those clever enough to out-survive their opponents
        IEnumerable<Item> ListOfSurvivorUsedItems = br.SurvivorBattleResults.SelectMany(sbr => sbr.Value.AttacksAgainstSurvivorResults, (sbr, sbr_against_survivor) =>
        new { sbr, sbr_against_survivor }).Where(c => c.sbr_against_survivor.WeaponUsed.ItemTypes.Contains(Item.GameItemTypes.Weapon)).Select(c => c.sbr_against_survivor.WeaponUsed).Distinct(); //For survivor battles

        IEnumerable<Item> ListOfZombieUsedItems = br.SurvivorBattleResults.SelectMany(sbr => sbr.Value.AttacksAgainstZombiesResults, (sbr, sbr_against_z) =>
        new { sbr, sbr_against_z }).Where(c => c.sbr_against_z.WeaponUsed.ItemTypes.Contains(Item.GameItemTypes.Weapon)).Select(c => c.sbr_against_z.WeaponUsed).Distinct(); //For zombies battles

        // Joining both lists and applying Distinct again means a weapon used against both
        // survivors and zombies is counted once in the summary.
        ItemCollection UsedItems = new ItemCollection(ListOfSurvivorUsedItems.Concat(ListOfZombieUsedItems).Distinct());
        var summary_dict = UsedItems.GetWeaponLoadoutSummary();
        foreach (var kv in summary_dict)
        {
            AddVariable("Battle: " + kv.Key, kv.Value.ToString());
        }

    }

    public void StoreResultVariables(string variable, string value)
    {
        AddVariable(variable, value);
    }

    private void AddVariable(string variable, string value)
    {
        // Max on an empty key set throws an InvalidOperationException, so a Store call before any
        // Initialise or InputData fails.
        int total_pos = dilemma_data.Keys.ToList<int>().Max();
        // The array is copied to a list, extended and stored back as a new array on every call.
        List<string> var_strings = dilemma_data[total_pos].ToList(); //We're messing around with arrays because it's easier to output with a foreach on var_strings

        // OutputVariables takes the name as the text before the first '=' and the value as the
        // text between the first and second '='.
        var_strings.Add(variable + "=" + value);

        dilemma_data[total_pos] = var_strings.ToArray();
    }

    //For the output window
    public void OutputVariables()
    {
        DebugHelper dh = new DebugHelper(dilemma_name + " summary", 30);
        foreach (var kv in dilemma_data)
        {
            for (int i = 0; i < kv.Value.Length; i++)
            {
                string var = kv.Value[i].Split('=')[0];
                string val = kv.Value[i].Split('=')[1];
                // Labels look like "Occurence 2: Choice", so entries from different occurrences
                // with the same name stay apart.
                dh.Add("Occurence " + kv.Key + ": " + var, val);
            }
        }

        dh.OutputToDebugger();
    }

    //Exporting data
    public Dictionary<int, string[]> OutputData()
    {
        // Returns the live dictionary, so changes the caller makes to it show up in this tracker.
        return dilemma_data;
    }

    //Importing data 
    public void InputData(Dictionary<int, string[]> data)
    {
        // Copies the dictionary but keeps the same arrays; AddVariable swaps in new arrays instead
        // of changing old ones, so it does not change the caller's arrays.
        this.dilemma_data = new Dictionary<int, string[]>(data);
    }
}
