/*
 * Defines an idle rest task that restores stamina to its assigned survivors and releases them once
 * they are full. On each simulation tick, every survivor below maximum gains a fixed stamina step,
 * unless a random roll loses that tick to location noise. On each turn tick, the survivors at full
 * stamina are collected, named in one diary line and removed from the task. The task is only
 * offered at investigated locations that are not hotels.
 */
using System;
using System.Linq;

public class ZafehouseScript_Task_IdleRest
{
    public static void Task_IdleRest_Initialise(ref int tickInterval, ref Tortevik.SurvivorManager.SurvivorPersonality personalityRequirements, ref Tortevik.SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref System.Collections.Generic.Dictionary<string, object> extraParameters)
    {
        // When this value becomes the task's TickInterval, the stamina step below divides 60 by
        // it, giving 12 ticks an hour for the 5 set here.
        tickInterval = 5;
        isIdleTask = true;
        extraParameters.Add("Gerund", "Resting");
        extraParameters.Add("IsRestTask", true);
        extraParameters.Add("ExertionLevel", Tortevik.SurvivorManager.Survivor.ExertionLevels.None);
    }

    public static bool Task_IdleRest_Conditions(ref Tortevik.TaskManager.Task _t)
    {
        if (_t.Location.DiscoveryState == Tortevik.LocationManager.DiscoveryStates.Investigated && _t.Location.LocationType != Tortevik.LocationManager.LocationTypes.Hotel)
        {
            return true;
        }
        return false;
    }

    public static string Task_IdleRest_Status(ref Tortevik.TaskManager.Task _t)
    {
        return "Rest.";
    }

    public static void Task_IdleRest_OnTurnTick(ref Tortevik.TaskManager.Task _t)
    {
        Tortevik.SurvivorManager.SurvivorCollection survivorsRested = new Tortevik.SurvivorManager.SurvivorCollection();

        // The loop reads a ToList snapshot, and removal waits until after the diary entry, so the
        // assigned list is not changed while it is being read.
        foreach (Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors.ToList())
        {
            if (s.Stamina == s.MaxStamina)
            {
                survivorsRested.Add(s);
            }
        }

        string diaryEntry = null;
        if (survivorsRested.Count > 0)
        {
            if (_t.Location.LocationType == Tortevik.LocationManager.LocationTypes.Hotel)
            {
                diaryEntry = survivorsRested.ToString() + " rested soundly in one of the hotel suites. ";
            }
            else
            {
                diaryEntry = survivorsRested.ToString() + " " + survivorsRested.IsAre().ToLower() + " fully rested. ";
            }
        }

        if (diaryEntry != null)
        {
            Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(diaryEntry, _t.Location));
        }

        foreach (Tortevik.SurvivorManager.Survivor s in survivorsRested)
        {
            _t.AssignedSurvivors.Remove(s);
        }
    }

    public static bool Task_IdleRest_OnSimulationTick(ref Tortevik.TaskManager.Task _t)
    {
        int defaultRestTime = 4;    // allow them to rest for this many hours with no zombies around, roughly.
        int maxNoiseAffectedPercentage = 20;
        // Noise above 20 counts as 20, so however loud the location is, the roll from Next(0, 100)
        // only has to exceed 20 for the gain to happen.
        int cappedNoisePercentage = Math.Min(maxNoiseAffectedPercentage, _t.Location.Noise);    // Limit this subtraction to 20% max, as a risk for resting.

        foreach (Tortevik.SurvivorManager.Survivor s in _t.AssignedSurvivors)
        {
            if (s.Stamina < s.MaxStamina)
            {
                // The step spreads a full bar over about four hours of ticks. With MaxStamina 96
                // and a TickInterval of 5, it is 96 / 4 / (60 / 5) = 2 per tick, or 4 in a hotel.
                float staminaRatio = s.MaxStamina / defaultRestTime / (60 / _t.TickInterval);
                if (_t.Location.LocationType == Tortevik.LocationManager.LocationTypes.Hotel)
                {
                    staminaRatio *= 2.0f; // the hotel suite rests people much better!
                }

                if (Tortevik.GameManager.Random.Next(0, 100) > cappedNoisePercentage)
                {
                    // Grant stamina.
                    if (s.Stamina < s.MaxStamina - staminaRatio)
                    {
                        // The step is added only when more than one step remains below maximum;
                        // otherwise stamina is set straight to MaxStamina, so it never goes past
                        // the cap.
                        s.Stamina += staminaRatio;
                    }
                    else
                    {
                        s.Stamina = s.MaxStamina;
                    }
                }

                Tortevik.DebugManager.Log.Write("Noise: " + _t.Location.Noise.ToString() + " | step: " + staminaRatio.ToString() + " | " + s.Name + " = " + s.Stamina.ToString() + "/" + s.MaxStamina.ToString());
            }
        }

        return false;
    }

    public static void Task_IdleRest_OnFirstRun(ref Tortevik.TaskManager.Task _t)
    {

    }
}
