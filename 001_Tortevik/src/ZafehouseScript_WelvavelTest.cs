/*
 * A periodic event: Initialise sets the first trigger and modes, and OnTrigger sets the next
 * trigger.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Tortevik;

public class ZafehouseScript_WelvavelTest
{
    public static void PeriodicEvent_UniquePeriodicEventName_Initialise(ref DateTime first_trigger_date, ref List<GameManager.GameModes> game_modes)
    {
        // Adding zero minutes leaves the first trigger at the date passed in.
        first_trigger_date = first_trigger_date.AddMinutes(0);

        game_modes.Add(GameManager.GameModes.Rescue);
    }

    public static void PeriodicEvent_UniquePeriodicEventName_OnTrigger(ref DateTime next_trigger_date)
    {
        // Each firing schedules the next one 120 minutes later.
        next_trigger_date = next_trigger_date.AddMinutes(120.0);        
    }
}
