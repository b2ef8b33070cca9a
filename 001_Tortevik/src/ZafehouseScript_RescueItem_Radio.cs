/*
 * Supplies the radio rescue item's setup by overwriting the ref parameters with fixed values, and
 * sets its docking to Inside when an instance is added to the current game.
 */
using System.Windows.Forms;
using Tortevik;
using static Tortevik.InterfaceManager;
using static Tortevik.RescueItemManager;

public class ZafehouseScript_RescueItem_Radio
{
    public static void RescueItem_Radio_Initialise(ref string name, 
        ref RescueItemTypes rescueItemType, 
        ref string text,
        ref Padding padding,
        ref string textureReference,
        ref GameFonts font,
        ref string rescueGroup)
    {
        name = "Radio";
        rescueItemType = RescueItemTypes.Note;
        text = "---------"; //will display info specific to station
        padding = new Padding(153, 95, 0, 0); //doesn't matter for sound
        textureReference = "radio";
        font = GameFonts.Digital;
        rescueGroup = "rescue";
    }

    /// <summary>
    /// ri is passed by reference, and only its Dock field is changed.
    /// </summary>
    public static void RescueItem_Radio_OnAddToCurrentGame(ref RescueItem ri)
    {
        ri.Dock = RescueItem.RescueItemDockings.Inside;
    }
    
}
