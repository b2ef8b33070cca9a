/*
 * Sets up a handwritten repair note, and once the note is added to a game, fills in its text with
 * where the second vehicle part can be found. Two globals must already be set before that happens:
 * a list of part names with at least two entries, and a map from each part name to its location.
 */
using System.Collections.Generic;

public class ZafehouseScript_RescueItem_RepairPartLocation2
{
    public static void RescueItem_RepairPartLocation2_Initialise(ref string name, ref Tortevik.RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref System.Windows.Forms.Padding padding, ref string textureReference, ref Tortevik.InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "PartLocation2";
        rescueItemType = Tortevik.RescueItemManager.RescueItemTypes.Note;
        text = "PartLocation2";
        padding = new System.Windows.Forms.Padding(40, 28, 28, 28);
        textureReference = "newnote2";
        font = Tortevik.InterfaceManager.GameFonts.HandwrittenBold;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairPartLocation2_OnAddToCurrentGame(ref Tortevik.RescueItemManager.RescueItem ri)
    {
        List<string> vehiclePartsChosen = (List<string>)Tortevik.GameState.Globals["VehiclePartsAllInGame"];
        // Index 1 is the second part in the list. The dictionary lookup below throws if that name
        // has no entry in the location map.
        string part2 = vehiclePartsChosen[1];
        Dictionary<string, Tortevik.LocationManager.Location> vehiclePartsLocations = (Dictionary<string, Tortevik.LocationManager.Location>)Tortevik.GameState.Globals["VehiclePartsLocations"];
        Tortevik.LocationManager.Location l2_5 = vehiclePartsLocations[part2];

        ri.Text = "... we couldn't carry everything. There's " + HelperFunctions.AorAnWithString(part2).ToLower() + " at the " + l2_5.GetNameAndAddress(true) + ". ";
    }
}
