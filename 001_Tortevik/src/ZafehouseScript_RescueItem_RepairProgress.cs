using Tortevik.SurvivorManager;
using Tortevik.GameManager;
using Tortevik.DebugManager;
using Tortevik.DiaryManager;
using Tortevik.RescueItemManager;
using System.Windows.Forms;
using Tortevik.InterfaceManager;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.BuildingManager;
using Tortevik.VehicleManager;
using Tortevik.ItemManager.DatabaseEntryParents;
using Tortevik.GameImplement;
using Tortevik.ActionManager;
using Tortevik.NoiseManager;
using Tortevik.ItemManager.DatabaseEntries;
using Tortevik;

/*
 * ZafehouseRescueItemScripts -- helper class.
 */
public class ZafehouseScript_RescueItem_RepairProgress
{
    public static void RescueItem_RepairProgress_Initialise(ref string name, ref RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "RepairProgress";
        rescueItemType = RescueItemTypes.StaticRead;
        text = "RepairProgress";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "note1";
        font = GameFonts.MilitaryTypewriter10;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairProgress_OnAddToCurrentGame(ref RescueItem ri)
    {
        ri.Text = VehicleVictoryHelpers.SetProgressReportText(true);
    }
}
