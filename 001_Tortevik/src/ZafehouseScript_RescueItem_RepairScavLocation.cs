/*
 * Defines a note-type rescue item named ScavLocation in the "repair" group, filling each ref with
 * its settings, and when the note enters the current game it replaces the text with a line naming
 * the vehicle scavenger location.
 */
using Tortevik;
using static Tortevik.InterfaceManager;
using System.Windows.Forms;

public class ZafehouseScript_RescueItem_RepairScavLocation
{
    public static void RescueItem_RepairScavLocation_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "ScavLocation";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "ScavLocation";
        padding = new System.Windows.Forms.Padding(28, 28, 28, 28);
        textureReference = "tinynote";
        font = GameFonts.HandwrittenLarge;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairScavLocation_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // The initial "ScavLocation" text is overwritten here by the location stored in the
        // VehicleScavengerLocation global.
        ri.Text = "... bring the gear to the " + ((LocationManager.Location)GameState.Globals["VehicleScavengerLocation"]).GetNameAndAddress(true) + " when we arrive. ";
    }
}
