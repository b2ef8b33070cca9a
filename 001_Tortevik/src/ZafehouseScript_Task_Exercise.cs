using Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.TaskManager;

class ZafehouseScript_Task_Exercise
{
    public static void Task_Exercise_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        // This event occurs when the task is loaded into the game.

        tickInterval = 60;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.None, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.High);
        statisticsRequirements = new Survivor.SurvivorStatistics(
            3, 1, 0, 2, null
            );
        isIdleTask = true;
        extraParameters.Add("Gerund", "Exercising");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
    }

    // Return true if conditions are met.

    public static bool Task_Exercise_Conditions(ref Task _t)
    {
        // This event occurs when the game is checking to see if a task's conditions are - 
        // - met. Use this event to return true / false on demand.

        if(_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated && 
            _t.Location.Survivors.Count > 1 &&
            _t.Location.GetZombieCount() == 0)
        {
            foreach(Survivor s in _t.Location.Survivors)
            {
                if(CanExercise(s, _t))
                {
                    return true;
                }
            }
        }
        return false;
    }

    // This is the status of the task.

    public static string Task_Exercise_Status(ref Task _t)
    {
        return "Exercise.";
    }

    // Ticks by the hour if the location is occupied.

    public static void Task_Exercise_OnTurnTick(ref Task _t)

    {
        // This event occurs every turn if the location is occupied. Use this event to 
        // do stuff every tick.

        // Remove people who can no longer exercise.

        foreach (Survivor s in _t.AssignedSurvivors.ToList())
        {
            if (!CanExercise(s, _t))
            {
                _t.AssignedSurvivors.Remove(s);
            }
        }
        if(_t.AssignedSurvivors.Count == 0)
        {
            return; // No exercisers
        }

        EntryBuilder eb = new EntryBuilder(_t.Location);
        float bonus = 0.1f;
        float additionalBonus = 0.5f;
        float gymBonus = 0.5f;
        float athleteBonus = 1;

        ItemCollection tools = new ItemCollection(_t.Location.GetAllItems().Where(
            tool => tool.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious &&
            tool.ItemTypes.Contains(Item.GameItemTypes.Tool) &&
            tool.GetProperty<Item.ToolProperties>().ExerciseBonus > 0
            ).OrderBy(tool => GameManager.Random.Next()).ThenByDescending(tool => tool.GetProperty<Item.ToolProperties>().ExerciseBonus).Take(_t.AssignedSurvivors.Count));

        float itemExerciseBonus = tools.Sum(t => (float)t.GetProperty<Item.ToolProperties>().ExerciseBonus / 100);
        string excerciseRoom = GetExcerciseRoom(_t);
        

        Survivor athlete = _t.Location.Survivors.GetRandom("Athlete");
        if(_t.AssignedSurvivors.Count == 1 && _t.AssignedSurvivors.Contains(athlete))
        {
            athlete = null;
        }

        /* Share exercise events */

        string diaryMessage;

        if (_t.AssignedSurvivors.Count > 1 && GameManager.Random.Next(0, 1) == 0 && _t.AssignedSurvivors.GetAverageRelationshipScore() < 3)
        {
            // Work together to harm themselves

            diaryMessage = _t.AssignedSurvivors.ToString() + " tried to exercise together but they lacked cohesion. ";

            Survivor injuredSurvivor = _t.AssignedSurvivors[GameManager.Random.Next(0, _t.AssignedSurvivors.Count - 1)];
            var injuryDescription = HelperFunctions.CauseInjury(injuredSurvivor, null, "Task | Injury suffered from exercising");

            diaryMessage += injuredSurvivor.Name + " now has " + injuryDescription.ToLower() + ". ";

            /* Negatively effect relationships */
            _t.AssignedSurvivors.ApplyNegativeExperience(0.5f, _t);

            eb.AddString(diaryMessage);
        }
        else if(_t.AssignedSurvivors.Count > 1 && _t.AssignedSurvivors.GetAverageRelationshipScore() > 7)
        {
            // Work together to improve themselves

            bonus += additionalBonus;
            diaryMessage = _t.AssignedSurvivors.ToString() + " did some group exercises together";

            if (excerciseRoom != null && tools.Count > 0)
            {
                diaryMessage += ". They made good use of the " + excerciseRoom.ToLower() + " and " + tools.ToGroupedString().ToLower();

                if (athlete != null)
                {
                    diaryMessage += ",";
                }

                bonus += gymBonus;
                bonus += itemExerciseBonus;
            }
            else if (tools.Count > 0 && excerciseRoom == null)
            {
                diaryMessage += ". They made good use of " + tools.ToGroupedString().ToLower();
                bonus += itemExerciseBonus;
            }

            if (athlete != null)
            {
                diaryMessage += " and benefited from having an athlete at the location";
                bonus += athleteBonus;
            }

            diaryMessage += ". ";

            foreach(Survivor s in _t.AssignedSurvivors)
            {
                int amount = (int)Math.Ceiling(s.Statistics.Vigour.BaseValue * bonus);

                /* Temp boost to vigour */
                s.Statistics.Vigour.AddModifier("Exercising", 720, amount);
            }

            eb.AddString(diaryMessage);
        }
        else if(_t.AssignedSurvivors.Count > 0)
        {
            string message = null;

            float itemBonus = bonus;

            if (excerciseRoom != null)
            {
                message = _t.AssignedSurvivors + " " + _t.AssignedSurvivors.IsAre().ToLower() + " feeling moderately fit after exercising in the " + excerciseRoom.ToLower() + ". ";
                itemBonus += gymBonus;
            }
            else
            {
                message = _t.AssignedSurvivors + " " + _t.AssignedSurvivors.IsAre().ToLower() + " feeling slightly fit after doing some exercise. ";
            }

            if (tools.Count > 0)
            {
                message += tools.ToGroupedString().ToFormattedSentence() + " helped";
                itemBonus += itemExerciseBonus;

                if(athlete != null)
                {
                    message += " and ";
                }
                else
                {
                    message += ". ";
                }
            }

            if(athlete != null)
            {
                message += athlete.Name + " provided some useful tips. ";
                itemBonus += athleteBonus;
            }

            foreach (Survivor s in _t.AssignedSurvivors)
            {
                int amount = (int)Math.Ceiling(s.Statistics.Vigour.BaseValue * itemBonus);
                s.Statistics.Vigour.AddModifier("Exercising", 720, amount);
            }

            eb.AddString(message);
        }

        eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);

        _t.AssignedSurvivors.Clear(); // We're done
        SetDelay(_t, 4); // ...for now anyway
    }

    // Ticks by each day.

    public static bool Task_Exercise_OnSimulationTick(ref Task _t)
    {
        // This event occurs every in-game day (up to 24 hours of game ticks), unless 
        // there are no ticks in-between, in which case it is skipped. Do not do anything
        // that requires heavy processing power.

        return false;
    }

    // Task is run once only when first created.

    public static void Task_Exercise_OnFirstRun(ref Task _t)
    {
        // This event occurs exactly once - the first time that the task is run. Use this
        // event to initialise values and ensure consistency of data.
    }

    private static string GetExcerciseRoom(Task _t)
    {
        string[] roomTypes = { "Gymnasium", "Pool"};
        List<Location.Room> groupingRooms = new List<Location.Room>();
        
        foreach (Location.Room r in _t.Location.Rooms)
        {
            if (roomTypes.Contains(r.Name))
            {
                groupingRooms.Add(r);
            }
        }

        if (groupingRooms.Count > 0)
        {
            return groupingRooms[GameManager.Random.Next(0, groupingRooms.Count - 1)].Name;
        }
        return null;
    }

    private static bool CanExercise(Survivor s, Task _t)
    {
        /* Don't repeat exercise */
        foreach(string key in s.Statistics.Vigour.Modifiers.Keys)
        {
            if (key.Equals("Exercising")) return false;
        }

        /* Only some survivors feel like it, requires cooldown if this is false */
        if (!ExerciseCooldownPassed(_t))
            return false;
        if (GameManager.Random.Next(0, 2) > 0) return false;

        return true;
    }

    private static void SetDelay(Task _t, int delay = 4)
    {
        // Delay in hours before next event
        if (!_t.Location.CustomValues.ContainsKey("!exercise_delay"))
        {
            _t.Location.CustomValues.Add("!exercise_delay", 0);
        }
        _t.Location.CustomValues["!exercise_delay"] = delay;

        // Last ran time
        if (!_t.Location.CustomValues.ContainsKey("!last_exercise_session"))
        {
            _t.Location.CustomValues.Add("!last_exercise_session", new System.DateTime());
        }
        _t.Location.CustomValues["!last_exercise_session"] = GameState.Time.Now;
    }

    private static bool ExerciseCooldownPassed(Task _t)
    {
        if (!_t.Location.CustomValues.ContainsKey("!exercise_delay"))
        {
            return true;
        }

        if (!_t.Location.CustomValues.ContainsKey("!last_exercise_session"))
        {
            return true;
        }

        int delay = (int) _t.Location.CustomValues["!exercise_delay"];
        if ((GameState.Time.Now - (System.DateTime) _t.Location.CustomValues["!last_exercise_session"]).TotalHours > delay)
        {
            return true;
        }

        return false;
    }
}
