/*
 * Defines a repair-group note that tells where one vehicle part lies. Its text is built from two
 * game globals when the note is added to the current game.
 */
using System.Windows.Forms;
using Tortevik;

public class ZafehouseScript_RescueItem_RepairPartLocation3
{
    public static void RescueItem_RepairPartLocation3_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text, ref Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "PartLocation3";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "PartLocation3";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "newnote1";
        font = InterfaceManager.GameFonts.Handwritten;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairPartLocation3_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // Index 2 takes the third entry of the parts list, so the list must hold at least three
        // names or this line throws. The name is then looked up in the parts-to-location
        // dictionary, which must contain it as a key.
        string partName = ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsAllInGame", null])[2];
        System.Collections.Generic.Dictionary<string, LocationManager.Location> partLocations = (System.Collections.Generic.Dictionary<string, LocationManager.Location>)GameState.Globals["VehiclePartsLocations", null];
        LocationManager.Location location = partLocations[partName];
        // For a part named "Battery", the text reads "... don't forget the battery at the "
        // followed by the location's name and address.
        ri.Text = "... don't forget the " + partName.ToLower() + " at the " + location.GetNameAndAddress(true) + ". ";
    }
}
