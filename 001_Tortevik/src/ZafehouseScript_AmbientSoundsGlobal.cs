/*
 * Plays ambient sounds by time of day. The first trigger is one minute after start, then every 120
 * minutes, with birds at hours 5–6 and crickets at 18–19. A two-hour step keeps the hour's parity,
 * so exactly one hour of each pair is hit daily.
 */
using System;
using Tortevik;

public class ZafehouseScript_AmbientSoundsGlobal
{
    public static void PeriodicEvent_AmbientSoundsGlobal_Initialise(ref DateTime first_trigger_date)
    {
        first_trigger_date = first_trigger_date.AddMinutes(1);
    }

    public static void PeriodicEvent_AmbientSoundsGlobal_OnTrigger(ref DateTime next_trigger_date)
    {
        int hour = GameState.Time.Now.Hour;

        if (hour == 5 || hour == 6)
        {
            AudioManager.Play("amb_2_birds", AudioManager.VolumeLevels.Low);
        }
        else if (hour == 18 || hour == 19)
        {
            AudioManager.Play("amb_1_crickets", AudioManager.VolumeLevels.High);
        }

        next_trigger_date = next_trigger_date.AddMinutes(120);
    }
}
