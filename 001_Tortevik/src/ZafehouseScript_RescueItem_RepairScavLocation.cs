using Tortevik;
using Tortevik.Rooms.Data;
using Tortevik.ItemManager;
using Tortevik.RescueItemManager;
using Tortevik.NoteManager;
using Tortevik.InterfaceManager;
using Tortevik.TaskManager;
using Tortevik.SurvivorManager;
using System.Windows.Forms;
using Tortevik.LocationManager;

public class ZafehouseScript_RescueItem_RepairScavLocation
{
    public static void RescueItem_RepairScavLocation_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "ScavLocation";
        rescueItemType = RescueItemManager.RescueItemTypes.PAGE;
        text = "ScavLocation";
        padding = new System.Windows.Forms.Padding(28, 28, 28, 28);
        textureReference = "tinynote";
        font = GameFonts.HANDNOTE16;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairScavLocation_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        ri.Text = "... bring the gear to the " + ((LocationManager.Location)GameState.Globals["VehicleScavengerLocation"]).GetNameAndAddress(true) + " when we arrive. ";
    }
}
