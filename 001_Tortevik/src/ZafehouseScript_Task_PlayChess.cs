/*
 * Runs a chess idle task for survivors at a location through the game's task callbacks. The
 * conditions accept the task only at an investigated, zombie-free location with at least two
 * survivors, an elapsed cooldown and a hidden chess set there. Each simulation tick then does one
 * of three things: it handles a lone survivor waiting for a partner, secures a chess set for the
 * players, or advances a game counter until the game ends. Game progress and the cooldown are
 * stored in the location's CustomValues, so every task at that location shares them. Each wait is
 * counted per survivor in task values. Every ending clears the assigned survivors and calls
 * SetChessDelay, whose timestamp the conditions check on later runs.
 */
using Microsoft.VisualBasic;
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;

class ZafehouseScript_Task_PlayChess
{

    // A task where survivors play a game of chess

    // SETUP TASK PARAMETERS
    public static void Task_PlayChess_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 5;

        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.High,    // BIG-1 : Language
                                                              SurvivorPersonality.RIASECPriority.None,      // BIG-2 : Skink
                                                              SurvivorPersonality.RIASECPriority.High,    // BIG-3 : Social
                                                              SurvivorPersonality.RIASECPriority.Medium, // BIG-4 : Social


                                                              // DMV
                                                              SurvivorPersonality.RIASECPriority.High,    // DMV-1 : Power
                                                              SurvivorPersonality.RIASECPriority.Low);     // DMV-2 : Novelty);


        statisticsRequirements = new Survivor.SurvivorStatistics(0, 1, 3, 2);
        isIdleTask = true; // As opposed to an "Active task", which are tasks that can only be performed by one survivor at once
        extraParameters.Add("Gerund", "Playing chess"); // Displays for long "Task" tasks, e.g. "Scavenging streets for loot".



    }

    /// <summary>
    /// Requires all four location checks before it looks at the items. A location holding chess
    /// sets whose visibility is anything but Hidden still fails.
    /// </summary>
    public static bool Task_PlayChess_Conditions(ref Task _t)
    {
        // This function is run once to determine whether this type of task works for the current game state

        // Is there a chess set at the location?

        if (_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated
            && _t.Location.Survivors.Count > 1
            && _t.Location.GetZombieCount() == 0
            && ChessCooldownPassed(_t))
        {
            foreach (Item i in _t.Location.GetAllItems())
            {
                if (i.Name == "Chess set"
                    && i.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Hidden)
                    return true; // This task is valid!
            }
        }
        return false;
    }

    public static string Task_PlayChess_Status(ref Task _t)
    {
        // This function generates the status for a task which appears in the 'Survivors' tab next to their name
        // e.g. 'Joe Bloggs hsa been playing chess for the last 10 minutes'
        // If you want a status to appear, count the time since the task started and return a string. Null returns nothing.
        return "Play chess.";
    }

    public static void Task_PlayChess_OnTurnTick(ref Task _t)
    { // This function is run every turn for every survivor
    }

    /// <summary>
    /// Returns false on every path. The task ends by clearing AssignedSurvivors, not through the
    /// return value.
    /// </summary>
    public static bool Task_PlayChess_OnSimulationTick(ref Task _t)
    {

        if (_t.AssignedSurvivors.Count == 0)
        {
            // With nobody assigned, any partial game stored on the location is dropped, so a later
            // game counts up from zero.
            _t.Location.CustomValues.Remove("!game_progress");
            return false;
        }
        else if (_t.AssignedSurvivors.Count == 1)
        {
            _t.Location.CustomValues.Remove("!game_progress");
            // The counter rises once per tick while this survivor is alone, so the giving up below
            // happens on the eleventh such tick in a row. A tick with two or more players resets
            // the counter to 0.
            if (WaitCounter(_t, _t.AssignedSurvivors[0]) > 10)
            {
                SurvivorCollection bored_others = new SurvivorCollection();

                foreach (Survivor s in _t.Location.Survivors)
                    if (s != _t.AssignedSurvivors[0])
                        bored_others.Add(s);

                string report = null;
                if (bored_others.Count >= 1)
                    report = _t.AssignedSurvivors[0].Name + " tried to play a game of chess but no-one else was interested. " + _t.AssignedSurvivors[0].HeShe() + " is annoyed at " + bored_others.ToString() + ". ";
                else
                    report = _t.AssignedSurvivors[0].Name + " tried to play a game of chess but no-one else was around. ";

                // Runs after the report text is built. Whether anyone is really annoyed is decided
                // per survivor by chance, whatever the report says.
                HatesEveryoneAtLocation(_t, _t.AssignedSurvivors[0]);

                // Log report
                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(report, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
                
                // Task done.
                _t.AssignedSurvivors.Clear();
                SetChessDelay(_t);
                
            }
            return false;
        }
        else if (!AssignChessSet(_t, _t.AssignedSurvivors))
        {
            _t.Location.CustomValues.Remove("!game_progress");
            string report = _t.AssignedSurvivors.ToString() + " wanted to play chess but lost their chess set. ";
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(report, _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
            
            // Task done.
            _t.AssignedSurvivors.Clear();
            SetChessDelay(_t);
            return false;
        }
        else
        {
            foreach (Survivor s in _t.AssignedSurvivors)
            {
                // Resets each player's lone-wait counter, so a survivor who is left alone later
                // has to wait the full count again.
                s.SetCustomTaskValue(_t, "!wait_counter", 0);
            }
        }

        // The shared counter rises by one on each tick that gets this far with a chess set in
        // hand. The game finishes on the fourth such tick, and the counter is removed so the next
        // game starts fresh.
        if (GameCounter(_t) >= 4)
        {
            _t.Location.CustomValues.Remove("!game_progress");
            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(WinReport(_t), _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
            
            // Task done.
            _t.AssignedSurvivors.Clear();
            SetChessDelay(_t);
            
        }

        return false;
    }

    public static void Task_PlayChess_OnFirstRun(ref Task _t)
    { // This function is run ONLY on the first run through for each survivor
        // This function can remove the survivor from the task depending on the current situation
    }



    /// <summary>
    /// Only the first two assigned survivors take part. The caller guarantees there are at least
    /// two.
    /// </summary>
    private static string WinReport(Task _t)
    {
        string report = "";
        Survivor winner = _t.AssignedSurvivors[0];
        Survivor loser = _t.AssignedSurvivors[1];

        // The survivor with the higher Wits is the expected winner. On a tie the first assigned
        // survivor keeps that role.
        if (_t.AssignedSurvivors[0].Statistics.Wits.ToInteger < _t.AssignedSurvivors[1].Statistics.Wits.ToInteger)
        {
            winner = _t.AssignedSurvivors[1];
            loser = _t.AssignedSurvivors[0];
        }

        // An random even

        Survivor actual_winner = winner;
        Survivor actual_loser = loser;

        int wits_cap = winner.Statistics.Wits.ToInteger + loser.Statistics.Wits.ToInteger;
        // The roll falls in 0 to wits_cap minus 1, and an upset needs a roll strictly above the
        // favourite's Wits. For example, with Wits of 6 and 4 the cap is 10, so only rolls 7, 8
        // and 9 give an upset, which is 3 chances in 10.
        int upset_chance = GameManager.Random.Next(0, wits_cap);

        if (upset_chance > winner.Statistics.Wits.ToInteger)
        {
            actual_winner = loser;
            actual_loser = winner;
        }

        // This is true exactly when the upset roll fired, because loser still holds the expected
        // loser.
        if (actual_winner == loser)
        {
            // The size of the boost is 40% of the upset winner's base Wits, rounded up. A base of
            // 6 gives ceil(2.4) = 3.
            actual_winner.Statistics.Wits.AddModifier("Chess boost", 240, (int)Math.Ceiling(actual_winner.Statistics.Wits.BaseValue * 0.4));
            // Negative experience is applied to the whole assigned collection, not only to the two
            // players.
            _t.AssignedSurvivors.ApplyNegativeExperience(0.1f, _t);
            report += actual_winner.Name + " beat " + actual_loser.Name + " in a game of chess. "
                   + actual_loser.Name + " expected to win and is now annoyed. "
                   + actual_winner.Name + " is feeling sharper.";
        }
        else
        {
            // In the expected result both players get 10% of their own base Wits, rounded up. Any
            // positive base therefore gives at least 1, and a base of 6 gives ceil(0.6) = 1.
            actual_loser.Statistics.Wits.AddModifier("Chess boost", 240, (int)Math.Ceiling(actual_loser.Statistics.Wits.BaseValue * 0.1));
            actual_winner.Statistics.Wits.AddModifier("Chess boost", 240, (int)Math.Ceiling(actual_winner.Statistics.Wits.BaseValue * 0.1));

            report += actual_winner.Name + " and " + actual_loser.Name + " played a game of chess. As expected, "
                   + actual_winner.Name + " won. Both are feeling sharper after the game. ";
        }


        return report;
    }

    /// <summary>
    /// Returns as soon as any survivor in the group already carries a set. Otherwise the first
    /// hidden set found at the location goes to the earliest survivor without one. If the location
    /// has none, the loop simply checks the next survivor's own items.
    /// </summary>
    private static bool AssignChessSet(Task _t, SurvivorCollection survivors)
    {


        foreach (Survivor s in survivors.ToList())
        {

            if (HasChessSet(s))
                return true;

            else
            {
                Item i = GetNewChessSet(_t);
                if (i != null)
                {
                    // The item is added to the survivor first and then taken off the location, so
                    // GetNewChessSet cannot return it again.
                    s.Items.AddTaskItem(i, _t);
                    _t.Location.RemoveItem(i);
                    return true;
                }
            }
        }
        return false;
    }



    private static bool HasChessSet(Survivor s)
    {
        foreach (Item i in s.Items)
        {
            if (i.Name == "Chess set")
                return true;
        }
        return false;
    }


    private static int GameCounter(Task _t)
    {
        // The key is created at 0 on first use, so the first call returns 1.
        if (!_t.Location.CustomValues.ContainsKey("!game_progress"))
        {
            _t.Location.CustomValues.Add("!game_progress", 0);
        }



        _t.Location.CustomValues["!game_progress"] = (int)_t.Location.CustomValues["!game_progress"] + 1;


        return (int)(_t.Location.CustomValues["!game_progress"]);


    }

    private static int WaitCounter(Task _t, Survivor s)
    {


        // The value is stored per survivor and per task. The first call on a fresh survivor
        // returns 1.
        if (!s.CustomTaskValueExists(_t, "!wait_counter"))
        {
            s.SetCustomTaskValue(_t, "!wait_counter", 0);
        }



        s.SetCustomTaskValue(_t, "!wait_counter", s.GetCustomTaskValue<int>(_t, "!wait_counter", 0) + 1);


        return (int)(s.GetCustomTaskValue<int>(_t, "!wait_counter"));


    }

    /// <summary>
    /// Matches on both the exact name and Hidden visibility, the same test
    /// Task_PlayChess_Conditions uses.
    /// </summary>
    private static Item GetNewChessSet(Task _t)
    {
        foreach (Item i in _t.Location.GetAllItems())
        {
            if (i.Name == "Chess set" && i.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Hidden)
            { return i; }
        }
        return null;
    }


    private static void HatesEveryoneAtLocation(Task _t, Survivor angry_s)
    {
        foreach (Survivor s in _t.Location.Survivors)
        {
            if (s != angry_s)
            {
                // Next(0, 2) returns 0 or 1, so each other survivor has an even chance of being
                // paired with the angry one for negative experience.
                if (GameManager.Random.Next(0, 2) == 1)
                {
                    SurvivorCollection combo = new SurvivorCollection() { angry_s, s };
                    combo.ApplyNegativeExperience(0.1f, _t);


                    DebugManager.Log.Write(angry_s.Name + " is now annoyed with " + s.Name + " because they wouldn't play chess. ");
                }
            }
        }
    }

    private static void SetReportText(Task _t, string report)
    {
        // The key must exist before the indexer assignment, so it is added with null first and
        // then overwritten.
        if (!_t.Location.CustomValues.ContainsKey("!report"))
        {
            _t.Location.CustomValues.Add("!report", null);
        }

        _t.Location.CustomValues["!report"] = report;
    }


    /// <summary>
    /// Stores both the delay in hours and the current game time. ChessCooldownPassed reads these
    /// later to block a new game until the delay has passed.
    /// </summary>
    private static void SetChessDelay(Task _t, int delay = 3)
    {
        if (!_t.Location.CustomValues.ContainsKey("!chess_delay"))
        {
            _t.Location.CustomValues.Add("!chess_delay", 0);
        }

        _t.Location.CustomValues["!chess_delay"] = delay;

        if (!_t.Location.CustomValues.ContainsKey("!last_chess_game"))
        {
            // The placeholder DateTime is overwritten straight after, so the key always ends up
            // holding the current game time.
            _t.Location.CustomValues.Add("!last_chess_game", new DateTime());
        }

        _t.Location.CustomValues["!last_chess_game"] = GameState.Time.Now;


    }
    private static void OutputDelayStatus(Task _t, int tick = 1)
    {
        if (_t.Location.CustomValues.ContainsKey("!chess_delay"))
        {
            DebugManager.Log.Write("CHESS DELAY: " + (int)_t.Location.CustomValues["!chess_delay"]);
        }
        else
        {
            DebugManager.Log.Write("CHESS DELAY: NONE");
        }

        if (_t.Location.CustomValues.ContainsKey("!last_chess_game"))
        {
            DebugManager.Log.Write("LAST GAME: " + ((DateTime)_t.Location.CustomValues["!last_chess_game"]).ToString());
            // x.Hours is only the hours component of the span, so an elapsed time of 26 hours is
            // logged as 2.
            TimeSpan x = GameState.Time.Now - (DateTime)_t.Location.CustomValues["!last_chess_game"];
            DebugManager.Log.Write("CURRENT TIME: " + GameState.Time.Now.ToString());
            DebugManager.Log.Write("HOURS PASSED: " + x.Hours);
        }
    }

    /// <summary>
    /// Reports the cooldown as passed when either key is missing, which includes a location where
    /// no chess game has ended yet.
    /// </summary>
    private static bool ChessCooldownPassed(Task _t)
    {
        // Do you need to pass this before you play again?
        if (!_t.Location.CustomValues.ContainsKey("!chess_delay"))
        {
            return true;
        }

        // Have you not played at all?
        if (!_t.Location.CustomValues.ContainsKey("!last_chess_game"))
        {
            return true;
        }

        // How long has it *actually* been?
        int delay = (int)_t.Location.CustomValues["!chess_delay"];
        // Uses TotalHours and a strict comparison. With the default delay of 3, a game that ended
        // at 14:00 blocks play at exactly 17:00 and allows it at 17:01.
        if ((GameState.Time.Now - (DateTime)_t.Location.CustomValues["!last_chess_game"]).TotalHours > delay)
        {
            return true;
        }

        return false;
    }
}
