/*
 * Defines a small handwritten rescue note. Initialise fills the caller's ref fields with its name,
 * type, placeholder text, padding, texture, font and the "rescue" group. OnAddToCurrentGame later
 * sets the note text from the RescueDay game global.
 */
using System.Windows.Forms;
using Tortevik;

public class ZafehouseScript_RescueItem_Date
{
    public static void RescueItem_Date_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text, ref Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "Date";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "Date";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "tinynote";
        font = InterfaceManager.GameFonts.Handwritten;
        rescueGroup = "rescue";
    }

    public static void RescueItem_Date_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // The global is cast to string, so a value of another type throws here, while a null value
        // concatenates as empty text.
        ri.Text = "... evac date is " + (string)GameState.Globals["RescueDay", null] + ", but we don't know the time and place...";
    }
}
