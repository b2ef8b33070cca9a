/*
 * Defines a rescue note whose text reveals where a vehicle part was left. Initialise fills the
 * note's fields through ref parameters. The add-to-game hook later replaces the placeholder text
 * using game globals.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.InterfaceManager;
using static Tortevik.LocationManager;
using static Tortevik.RescueItemManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Rescue Item: Part1
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_RescueItem_RepairPartLocation1
{

    public static void RescueItem_RepairPartLocation1_Initialise(ref string name, ref RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "PartLocation1";
        rescueItemType = RescueItemTypes.Note;
        text = "PartLocation1";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "tinynote2";
        font = GameFonts.HandwrittenSmallBold;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairPartLocation1_OnAddToCurrentGame(ref RescueItem ri)
    {
        // GameState.Globals must hold a List<string> under "VehiclePartsAllInGame" with at least
        // one entry, and a dictionary under "VehiclePartsLocations" that has that entry as a key.
        // Otherwise the cast, the index or the lookup throws. Index 0 ties this note to the first
        // part in the list.
        string part = ((List<string>)GameState.Globals["VehiclePartsAllInGame"])[0];
        Dictionary<string, Location> locs = (Dictionary<string, Location>)GameState.Globals["VehiclePartsLocations"];
        Location l = locs[part];
        ri.Text = "... we left " + HelperFunctions.AorAnWithString(part).ToLower() + " at the " + l.GetNameAndAddress(true) + ". ";
    }
}
