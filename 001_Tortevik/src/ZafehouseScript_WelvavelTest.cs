using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Tortevik;
using Tortevik.ClothingManager;
using Tortevik.GameState;
using Tortevik.GameState.DataTypes;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.MapManager;
using Tortevik.PlayerCharacter;

public class ZafehouseScript_WelvavelTest
{
    public static void PeriodicEvent_UniquePeriodicEventName_Initialise(ref DateTime first_trigger_date, ref List<GameManager.GameModes> game_modes)
    {
        first_trigger_date = first_trigger_date.AddMinutes(0);

        game_modes.Add(GameManager.GameModes.gmPlay);
    }

    public static void PeriodicEvent_UniquePeriodicEventName_OnTrigger(ref DateTime next_trigger_date)
    {
        next_trigger_date = next_trigger_date.AddMinutes(120.0);        
    }
}
