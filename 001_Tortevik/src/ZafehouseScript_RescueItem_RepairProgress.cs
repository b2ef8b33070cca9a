/*
 * Supplies the fixed setup for the repair-progress note through its ref parameters, then fills the
 * note's text from the vehicle-victory progress report once the note enters the current game.
 */
using static Tortevik.RescueItemManager;
using System.Windows.Forms;
using static Tortevik.InterfaceManager;
using Tortevik;

/*
 * ZafehouseRescueItemScripts -- helper class.
 */
public class ZafehouseScript_RescueItem_RepairProgress
{
    /// <summary>
    /// Every ref argument is overwritten, so whatever the caller passed in is discarded; the
    /// padding is 28 on all four sides.
    /// </summary>
    public static void RescueItem_RepairProgress_Initialise(ref string name, ref RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "RepairProgress";
        rescueItemType = RescueItemTypes.Note;
        text = "RepairProgress";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "note1";
        font = GameFonts.Typewriter;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairProgress_OnAddToCurrentGame(ref RescueItem ri)
    {
        ri.Text = VehicleVictoryHelpers.SetProgressReportText(true);
    }
}
