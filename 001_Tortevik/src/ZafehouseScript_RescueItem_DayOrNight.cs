/*
 * Defines a second handwritten rescue note in the "rescue" group. When the note is added to the
 * current game, its text says whether the flight comes by day or by night, chosen from the
 * RescueDayOrNight global.
 */
using System.Windows.Forms;
using Tortevik;

public class ZafehouseScript_RescueItem_DayOrNight
{
    public static void RescueItem_DayOrNight_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text, ref Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "DayOrNight";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "DayOrNight";
        padding = new Padding(28, 28, 28, 28);
        textureReference = "tinynote2";
        font = InterfaceManager.GameFonts.Handwritten;
        rescueGroup = "rescue";
    }

    public static void RescueItem_DayOrNight_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // Only the exact strings "Night" and "Day" are matched; any other value, including null,
        // leaves ri.Text unchanged.
        if ((string)GameState.Globals["RescueDayOrNight", null] == "Night")
        {
            ri.Text = "...the chopper will arrive under the cover of darkness...";
        }
        else if ((string)GameState.Globals["RescueDayOrNight", null] == "Day")
        {
            ri.Text = "...pilot says he'll only fly out during the day...";
        }
    }
}
