/*
 * Defines a note-type rescue item: initialise fills its display settings through ref parameters,
 * and once the item joins the current game its text is rebuilt around the stored rescue frequency.
 */
using Tortevik;

public class ZafehouseScript_RescueItem_Frequency
{
    public static void RescueItem_Frequency_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref System.Windows.Forms.Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "Frequency";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "Frequency";
        padding = new System.Windows.Forms.Padding(28, 28, 28, 28);
        textureReference = "tinynote3";
        font = InterfaceManager.GameFonts.HandwrittenSmall;
        rescueGroup = "rescue";
    }

    public static void RescueItem_Frequency_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // This replaces the placeholder text set in initialise, so the note shows the value stored
        // under RescueFrequency.
        ri.Text = "...tune your radio to " + (string)GameState.Globals["RescueFrequency"] + " and contact us at the evac time...";
    }
}
