using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Extensions;
using Tortevik;
using static Tortevik.DebugManager;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;

public class ZafehouseScript_Task_Rest
{
	//  These are the basic parameters common to all tasks, but it's possible to specify additional parameters in the extraParameters Dictionary below.
	public static void Task_Rest_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
	{
		tickInterval = 5;
		isIdleTask = false;

		extraParameters.Add("Gerund", "Resting");
		extraParameters.Add("ConditionsText", "Survivors will rest when they feel like it. To order them to rest, survivors must be at a hotel. ");
		extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Small);
	}

	//  These are optional conditions required for the task to be possible.  If it's not specified, the task is assumed to be available at any time.
	public static bool Task_Rest_Conditions(ref Task _t)
	{
		if (_t.Location.DiscoveryState == LocationManager.DiscoveryStates.Investigated && _t.Location.LocationType == LocationManager.LocationTypes.Hotel)
		{
			return true;
		}
		return false;
	}

	//  The text to display in the actions panel (optional).
	public static string Task_Rest_Status(ref Task _t)
	{
		return "Rest.";
	}

	//  Runs each turn: reports fully rested survivors and releases them from the task.
	public static void Task_Rest_OnTurnTick(ref Task _t)
	{
		SurvivorCollection fullyRested = new SurvivorCollection();
		foreach (Survivor s in _t.AssignedSurvivors.ToList())
		{
			if (s.Stamina == s.MaxStamina)
			{
				fullyRested.Add(s);
			}
		}
		string print = null;
		if (fullyRested.Count > 0)
		{
			if (_t.Location.LocationType == LocationManager.LocationTypes.Hotel)
			{
				print = fullyRested.ToString() + " rested soundly in one of the hotel suites. ";
			}
			else
			{
				print = fullyRested.ToString() + " " + fullyRested.IsAre().ToLower() + " fully rested. ";
			}
		}
		if (print != null)
		{
			DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(print, _t.Location));
		}
		foreach (Survivor s in fullyRested)
		{
			_t.AssignedSurvivors.Remove(s);
		}
	}

	//	Same as OnTurnTick but for simulation time
	public static bool Task_Rest_OnSimulationTick(ref Task _t)
	{
		int turnsPerDay = 4;
		int silenceMax = 20;
		
		//  The more noise there is, the less likely they are to get any rest.
		int noise = Math.Min(silenceMax, _t.Location.Noise);
		foreach (Survivor s in _t.AssignedSurvivors)
		{
			if (s.Stamina < s.MaxStamina)
			{
				float staminaRecoveryRate = s.MaxStamina / turnsPerDay / (60 / _t.TickInterval);

				if (_t.Location.LocationType == LocationManager.LocationTypes.Hotel)
				{
					//  Twice as effective at resting
					staminaRecoveryRate *= 2.0f;
				}
				if (GameManager.Random.Next(0, 100) > noise)
				{
					if (s.Stamina < s.MaxStamina - staminaRecoveryRate)
					{
						s.Stamina += staminaRecoveryRate;
					}
					else
					{
						s.Stamina = s.MaxStamina;
					}
				}
				Log.Write("Noise: " + _t.Location.Noise + " | step: " + staminaRecoveryRate + " | " + s.Name + " = " + s.Stamina + "/" + s.MaxStamina);
			}
		}
		return false;
	}

	//	This is called when a new task instance is started.
	public static void Task_Rest_OnFirstRun(ref Task _t)
	{
	}


}
