/*
 * Runs an idle, night-time drinking task in which survivors at an investigated, zombie-free
 * location share a visible bottle of spirits, then bond or fight, get drunk and lose the bottle.
 * Initialise supplies defaults, Conditions decides whether the task is available, and
 * OnSimulationTick advances it, using the private helpers below. Drinking progress, the cooldown
 * delay and the last drink time are kept in the location's CustomValues, so every session there
 * shares them, while the wait counter is kept per survivor per task. OnSimulationTick always
 * returns false and ends a session by clearing the assigned survivors.
 */
using System;
using System.Collections.Generic;
using System.Linq;

internal class ZafehouseScript_Task_Drink
{
    /// <summary>
    ///     Optional. Set default parameter values here for the task.
    /// </summary>
    /// <param name="tickInterval">The interval in turns that the script should recur at.</param>
    /// <param name="personalityRequirements">The personality required to perform this task.</param>
    /// <param name="statisticsRequirements">The minimum statistics required to perform this task.</param>
    /// <param name="isIdleTask">Whether this is classified as an idle task.</param>
    public static void Task_Drink_Initialise(
        ref int tickInterval, 
        ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, 
        ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, 
        ref bool isIdleTask,
        ref Dictionary<string, object> extraParameters)
    {
        // Per the parameter description, the task recurs every 5 turns.
        tickInterval = 5;

        personalityRequirements = new Tortevik.SurvivorManager.SurvivorPersonality(
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, //Realistic,
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium, //Investigative,
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Low, //Artistic,
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.None, //Social,
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.High, //Enterprising
            Tortevik.SurvivorManager.SurvivorPersonality.RIASECPriority.Medium); //Conventional

        statisticsRequirements = new Tortevik.SurvivorManager.Survivor.SurvivorStatistics(0, 1, 3, 2, 0.5f);
        isIdleTask = true;
        // Dictionary.Add throws if the key already exists, so the dictionary passed in must not
        // already hold a Gerund entry.
        extraParameters.Add("Gerund", "Drinking");
    }

    public static bool Task_Drink_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        // Availability needs an investigated location, at least two survivors present and an
        // elapsed cooldown from DrinkCooldownPassed. Only then are items scanned.
        if (_t.Location.DiscoveryState == Tortevik.LocationManager.DiscoveryStates.Investigated
            && _t.Location.Survivors.Count > 1
            && DrinkCooldownPassed(_t))
        {
            foreach (Tortevik.ItemManager.Item i in _t.Location.GetAllItems())
            {
                // Name and visibility are tested first, so the night and zombie checks are only
                // reached for a visible bottle. The first such bottle at a dark, zombie-free
                // location makes the task available.
                if(
                    i.Name == "Bottle of spirits"
                    && i.CurrentVisibility == Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    && !Tortevik.GameState.Time.IsDay
                    && _t.Location.GetZombieCount() == 0)
                {
                    return true;
                }
            }
        }
        return false;
    }

    /// <summary>
    ///     Optional. Override the task status text here.
    /// </summary>
    /// <param name="_t"></param>
    /// <returns></returns>
    public static string Task_Drink_Status(ref Tortevik.TaskManager.Task _t)
    {
        return "Drink.";
    }

    /// <summary>
    ///     Optional. Override the survivor's task action on each turn here.
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_Drink_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
    }

    /// <summary>
    ///     Required. Runs on every tick of the Task.
    /// </summary>
    /// <param name="_t"></param>
    /// <returns>Bool value inidcating whether the task is completed or false if it can recur.</returns>
    public static bool Task_Drink_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        // With no assigned survivors there is nothing to advance this tick.
        if(_t.AssignedSurvivors.Count == 0)
        {
            return false;
        }

        if(_t.AssignedSurvivors.Count == 1)
        {
            // A lone drinker's wait counter rises by one each tick. It first exceeds 10 on the
            // eleventh tick spent alone, which ends the session with resentment, a diary entry and
            // a cooldown.
            if(WaitCounter(_t, _t.AssignedSurvivors[0]) > 10)
            {
                string drinkingAloneDiaryText = _t.AssignedSurvivors[0].Name + " tried unsuccessfully to convince others to relax and have a drink. " + _t.AssignedSurvivors[0].HeShe() + " is disappointed with everyone. ";
                HatesEveryoneAtLocation(_t, _t.AssignedSurvivors[0]);

                Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(drinkingAloneDiaryText, _t.Location));
                
                SetDrinkDelay(_t);
                // Clearing the assignees is what ends the session, since every branch returns
                // false.
                _t.AssignedSurvivors.Clear();
            }
            return false;
        }

        // With two or more drinkers, at least one of them must hold a bottle, taking the
        // location's visible one if needed. If none can be had, the session ends with a cooldown.
        if(AssignVodka(_t, _t.AssignedSurvivors) != true)
        {
            string noVodkaDiaryText = _t.AssignedSurvivors.ToString() + " wanted to have a drink but " + _t.AssignedSurvivors.HeSheThey().ToLower() + " lost the bottle. ";
            Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(noVodkaDiaryText, _t.Location));
            
            SetDrinkDelay(_t);
            _t.AssignedSurvivors.Clear();
            return false;
        }

        //Reset wait if they found it
        foreach(Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            // Company has arrived, so each drinker's lone-wait count restarts for any later
            // session.
            s.SetCustomTaskValue(_t, "!wait_counter", 0);
        }

        Tortevik.AudioManager.Play("amb_9_drinking");

        // The progress counter is stored on the location and goes up once per group tick. The
        // session finishes on the tick that brings it to 10.
        if(DrinkCounter(_t) >= 10)
        {
            // The order matters. The report and stat changes read AssignedSurvivors, and
            // DestroyVodka looks only in their inventories, so all of these must run before the
            // list is cleared. Resetting progress lets the next session start from zero.
            Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(DrinkReport(_t), _t.Location));
            Intoxicate(_t);
            SetDrinkDelay(_t);
            DestroyVodka(_t);
            _t.Location.CustomValues["!drink_progress"] = 0;
            _t.AssignedSurvivors.Clear();

        }
        return false;
    }

    /// <summary>
    ///     Optional.
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_Drink_OnFirstRun(ref Tortevik.TaskManager.Task _t) { }

    //-------------------------------------------------------------
    // Static functions are below
    //-------------------------------------------------------------
    private static string DrinkReport(Tortevik.TaskManager.Task _t)
    {
        // The report covers every unordered pair of drinkers and then adds tension, fight and
        // aftermath paragraphs.
        string report = _t.AssignedSurvivors + " got drunk together. ";
        
        List<Tortevik.SurvivorManager.SurvivorCollection> pairs = GetAllPairs(_t);
        List<string> conflicts = new List<string>();
        List<string> fights = new List<string>();
        foreach(Tortevik.SurvivorManager.SurvivorCollection s_c in pairs)
        {
            Tortevik.SurvivorManager.Survivor s1 = s_c[0];
            Tortevik.SurvivorManager.Survivor s2 = s_c[1];

            // Pairs without prejudice always gain 0.1 of positive experience. A prejudiced pair is
            // only affected when Next(0, 3) returns 2, and then it loses 0.1 of friendliness.
            if(!Tortevik.SurvivorManager.PrejudicesExists(s1, s2))
            {
                // + friendliness
                s_c.ApplyPositiveExperience(0.1f, _t);
            }
            else if(Tortevik.GameManager.Random.Next(0, 3) == 2)
            {
                // - friendliness
                s_c.ApplyNegativeExperience(0.1f, _t);

                // Visceral reaction
                if(
                    Tortevik.GameManager.Random.Next(0, 10) > (int)s_c.GetAverageRelationshipScore()
                    && ZafehouseScript_RelationshipEvents.SurvivorsCanHurtEachOther())
                {
                    // A fight happens when the 0–9 roll beats the average relationship score
                    // truncated to an int. For example, an average of 6.7 becomes 6, so only rolls
                    // of 7, 8 or 9 start a fight, and only if survivors may hurt each other.
                    // Otherwise the pair is only listed as tension.
                    fights.Add(SurvivorFight(s_c));
                }
                else
                {
                    conflicts.Add(s_c[0].Name + " and " + s_c[1].Name);
                }
            }
        }

        if(conflicts.Count > 0)
        {
            report += "\n\nThere was some tension between " + HelperFunctions.GetStringSeq(conflicts, 0) + ". ";
        }
        if(fights.Count > 0)
        {
            report += "\n\nThings got out of hand. " + HelperFunctions.GetStringSeq(fights, 0) + ". ";
        }

        // Only survivors still alive after the fights are counted, so the aftermath wording covers
        // just them.
        Tortevik.SurvivorManager.SurvivorCollection active = new Tortevik.SurvivorManager.SurvivorCollection();
        foreach (Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            if(!s.Dead)
            {
                active.Add(s);
            }
        }

        string their_them = "them";
        // If a single survivor is alive, the sentence names them instead of saying "them".
        if(active.Count == 1)
        {
            their_them = active[0].Name;
        }
        report += "\n\nThe alcohol may have given " + their_them + " a bit of courage, but it's diminished " + HisHerTheir(active).ToLower() + " abilities. ";

        return report;
    }

    /// <summary>
    /// Returns "Their" for several survivors and that survivor's own HisHer for one. An empty
    /// collection gives null.
    /// </summary>
    private static string HisHerTheir(Tortevik.SurvivorManager.SurvivorCollection s_s)
    {
        if(s_s.Count > 1)
        {
            return "Their";
        }
        else if(s_s.Count == 1)
        {
            return s_s[0].HisHer();
        }
        return null;
    }

    /// <summary>
    /// Builds each unordered pair once. For survivors A, B and C the result is {A,B}, {A,C}, {B,C},
    /// so n survivors give n(n−1)/2 pairs.
    /// </summary>
    private static List<Tortevik.SurvivorManager.SurvivorCollection> GetAllPairs(Tortevik.TaskManager.Task _t)
    {
        List<Tortevik.SurvivorManager.SurvivorCollection> pairs = new List<Tortevik.SurvivorManager.SurvivorCollection>();
        foreach(Tortevik.SurvivorManager.Survivor p1 in _t.AssignedSurvivors)
        {
            foreach(Tortevik.SurvivorManager.Survivor p2 in _t.AssignedSurvivors)
            {
                // Casting to object forces a reference comparison, so a survivor is never paired
                // with itself whatever equality Survivor defines.
                if((object)p1 != (object)p2)
                {
                    bool different = false;
                    foreach(Tortevik.SurvivorManager.SurvivorCollection s_c in pairs)
                    {
                        if (s_c.Contains(p1) && s_c.Contains(p2))
                        {
                            different = true;
                        }
                    }
                    // The flag is set when a collection already holds both survivors, so the
                    // reversed order (B,A after A,B) is skipped.
                    if(!different)
                    {
                        Tortevik.SurvivorManager.SurvivorCollection s_c = new Tortevik.SurvivorManager.SurvivorCollection(){p1, p2};
                        pairs.Add(s_c);
                    }
                }
            }
        }
        return pairs;
    }

    /// <summary>
    /// The first member of the pair attacks the second. The injury text returned by CauseInjury is
    /// lowercased and appended to the sentence, and a melee sound plays.
    /// </summary>
    private static string SurvivorFight(Tortevik.SurvivorManager.SurvivorCollection pair)
    {
        Tortevik.AudioManager.Play("amb_7_fight_melee");
        Tortevik.SurvivorManager.Survivor s1 = pair[0];
        Tortevik.SurvivorManager.Survivor s2 = pair[1];
        return s1.Name + " attacked " + s2.Name + ", giving " + s2.HimHer().ToLower() + " " + HelperFunctions.CauseInjury(s2, null, "Task | Fight between survivors after drinking").ToLower();
    }

    /// <summary>
    /// Survivors are checked in order. Any who already carries a bottle means success. Otherwise
    /// the first visible bottle at the location is moved into that survivor's task items. Only when
    /// no bottle can be found for any survivor does the method return false.
    /// </summary>
    private static bool AssignVodka(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.SurvivorCollection survivors)
    {
        // The loop runs over a ToList snapshot of the collection.
        foreach(Tortevik.SurvivorManager.Survivor s in survivors.ToList())
        {
            if(HasVodka(s))
            {
                return true;
            }

            Tortevik.ItemManager.Item i = GetBottleOfVodka(_t);
            if(i != null)
            {
                s.Items.AddTaskItem(i, _t);
                // The bottle is taken off the location so it is not also counted as lying there.
                _t.Location.RemoveItem(i);
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Matches by item name only, whatever the item's visibility.
    /// </summary>
    private static bool HasVodka(Tortevik.SurvivorManager.Survivor s)
    {
        foreach(Tortevik.ItemManager.Item i in s.Items)
        {
            if(i.Name == "Bottle of spirits")
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Creates the location's counter at 0 if absent, then increments it and returns the new value.
    /// The first call therefore returns 1 and the tenth returns 10.
    /// </summary>
    private static int DrinkCounter(Tortevik.TaskManager.Task _t)
    {
        if(!_t.Location.CustomValues.ContainsKey("!drink_progress"))
        {
            _t.Location.CustomValues.Add("!drink_progress", 0);
        }
        _t.Location.CustomValues["!drink_progress"] = ((int)_t.Location.CustomValues["!drink_progress"] + 1);

        return (int)_t.Location.CustomValues["!drink_progress"];
    }

    /// <summary>
    /// Works the same way but per survivor and task through custom task values. The first call
    /// returns 1.
    /// </summary>
    private static int WaitCounter(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.Survivor s)
    {
        if(!s.CustomTaskValueExists(_t, "!wait_counter"))
        {
            s.SetCustomTaskValue(_t, "!wait_counter", 0);
        }

        s.SetCustomTaskValue(_t, "!wait_counter", (s.GetCustomTaskValue<int>(_t, "!wait_counter") + 1));
        return s.GetCustomTaskValue<int>(_t, "!wait_counter");
    }

    /// <summary>
    /// Returns the first bottle of spirits at the location whose visibility is Obvious, or null if
    /// there is none.
    /// </summary>
    private static Tortevik.ItemManager.Item GetBottleOfVodka(Tortevik.TaskManager.Task _t)
    {
        foreach(Tortevik.ItemManager.Item i in _t.Location.GetAllItems())
        {
            if(i.Name == "Bottle of spirits"
                && i.CurrentVisibility == Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
            {
                return i;
            }
        }
        return null;
    }

    /// <summary>
    /// Removes and destroys every bottle held by every assigned survivor, not just the one handed
    /// out by AssignVodka.
    /// </summary>
    private static void DestroyVodka(Tortevik.TaskManager.Task _t)
    {
        foreach(Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            // Iterating a ToList copy lets RemoveTaskItem change the inventory without disturbing
            // the loop.
            foreach(Tortevik.ItemManager.Item i in s.Items.ToList())
            {
                if(i.Name == "Bottle of spirits")
                {
                    s.Items.RemoveTaskItem(i);
                    i.Destroy();
                }
            }

        }
    }

    /// <summary>
    /// Each other survivor at the location, whether assigned or not, has a 50% chance of gaining
    /// 0.1 of negative experience with the lone drinker.
    /// </summary>
    private static void HatesEveryoneAtLocation(Tortevik.TaskManager.Task _t, Tortevik.SurvivorManager.Survivor angry_s)
    {
        foreach(Tortevik.SurvivorManager.Survivor s in _t.Location.Survivors)
        {
            if((object)s != (object)angry_s && Tortevik.GameManager.Random.Next(0, 2) == 1)
            {
                Tortevik.SurvivorManager.SurvivorCollection pair = new Tortevik.SurvivorManager.SurvivorCollection(){angry_s, s};
                pair.ApplyNegativeExperience(0.1f, _t);
            }
        }
    }

    /// <summary>
    /// Adds a "Drunk" modifier with duration 180 to four stats, each scaled by its own random
    /// fraction of the base value. Wits, Acumen and Vigour drop, while Grit rises. For example, a
    /// base of 10 with a roll of 35 gives ceiling(-3.5) = -3 for a lowered stat and ceiling(3.5) =
    /// 4 for Grit.
    /// </summary>
    private static void Intoxicate(Tortevik.TaskManager.Task _t)
    {
        foreach(Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            s.Statistics.Wits.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Wits.BaseValue * (Tortevik.GameManager.Random.Next(1, 100) / 100f) * -1));
            s.Statistics.Grit.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Grit.BaseValue * (Tortevik.GameManager.Random.Next(1, 100) / 100f)));
            s.Statistics.Acumen.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Acumen.BaseValue * (Tortevik.GameManager.Random.Next(1, 100) / 100f) * -1));
            s.Statistics.Vigour.AddModifier("Drunk", 180, (int)Math.Ceiling(s.Statistics.Vigour.BaseValue * (Tortevik.GameManager.Random.Next(1, 100) / 100f) * -1));
        }
    }

    /// <summary>
    /// Stores the cooldown length (3 by default), creating the key first if needed, and stamps the
    /// current game time as the last drink. DrinkCooldownPassed reads both values.
    /// </summary>
    private static void SetDrinkDelay(Tortevik.TaskManager.Task _t, int delay = 3)
    {
        if(!_t.Location.CustomValues.ContainsKey("!drink_delay"))
        {
            _t.Location.CustomValues.Add("!drink_delay", 0);
        }
        _t.Location.CustomValues["!drink_delay"] = delay;

        if(!_t.Location.CustomValues.ContainsKey("!last_drink"))
        {
            _t.Location.CustomValues.Add("!last_drink", new DateTime());
        }
        _t.Location.CustomValues["!last_drink"] = Tortevik.GameState.Time.Now;
    }

    /// <summary>
    /// Without both keys, no drink has ever been recorded here, so the cooldown counts as passed.
    /// </summary>
    private static bool DrinkCooldownPassed(Tortevik.TaskManager.Task _t)
    {
        if(!_t.Location.CustomValues.ContainsKey("!drink_delay"))
        {
            return true;
        }
        if(!_t.Location.CustomValues.ContainsKey("!last_drink"))
        {
            return true;
        }

        int hours = (int)_t.Location.CustomValues["!drink_delay"];
        // The elapsed time must strictly exceed the delay. With a delay of 3 and a last drink at
        // 20:00, 23:00 still blocks drinking but 23:01 allows it.
        if((Tortevik.GameState.Time.Now - (DateTime)_t.Location.CustomValues["!last_drink"]).TotalHours > hours)
        {
            return true;
        }
        return false;
    }

    /// <summary>
    /// Writes the stored delay, the last drink time and the current time to the debug log.
    /// </summary>
    private static void OutputDelayStatus(Tortevik.TaskManager.Task _t)
    {
        if(_t.Location.CustomValues.ContainsKey("!drink_delay"))
        {
            Tortevik.DebugManager.Log.Write("DRINK DELAY: " + (int)_t.Location.CustomValues["!drink_delay"]);
        }
        else
        {
            Tortevik.DebugManager.Log.Write("DRINK DELAY: NONE");
        }

        if(_t.Location.CustomValues.ContainsKey("!last_drink"))
        {
            Tortevik.DebugManager.Log.Write("LAST GAME: " + (DateTime)_t.Location.CustomValues["!last_drink"]);
            TimeSpan ts = Tortevik.GameState.Time.Now - (DateTime)_t.Location.CustomValues["!last_drink"];

            Tortevik.DebugManager.Log.Write("CURRENT TIME: " + Tortevik.GameState.Time.Now);
            // ts.Hours is the hours component of the span, unlike the TotalHours used in
            // DrinkCooldownPassed.
            Tortevik.DebugManager.Log.Write("HOURS PASSED: " + ts.Hours);
        }
    }
}
