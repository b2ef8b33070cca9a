/*
 * Defines a note-style rescue item named "Time": the initialiser fills its settings through ref
 * parameters, and when it is added to a game its text is rebuilt around the current "RescueTime"
 * global.
 */
using Tortevik;
using static Tortevik.RescueItemManager;
using static Tortevik.InterfaceManager;
using System.Windows.Forms;

public class ZafehouseScript_RescueItem_Time
{
    public static void RescueItem_Time_Initialise(ref string name, ref RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "Time";
        rescueItemType = RescueItemTypes.Note;
        text = "Time";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "tinynote2";
        font = GameFonts.HandwrittenSmall;
        rescueGroup = "rescue";
    }

    /// <summary>
    /// The value in GameState.Globals["RescueTime"] at the moment of adding is joined into the text
    /// and replaces the "Time" text set by the initialiser.
    /// </summary>
    public static void RescueItem_Time_OnAddToCurrentGame(ref RescueItem ri)
    {
        // Attempt to assemble a sentence and put it into the text.
        ri.Text = "...the only window available will be " + GameState.Globals["RescueTime"] + "...";
    }
}
