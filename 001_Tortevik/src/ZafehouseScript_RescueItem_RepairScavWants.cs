/*
 * Defines a note-type rescue item in the "repair" group. The initialise method fills its fixed
 * settings through ref parameters and gives it placeholder text. When the item is added to the
 * current game, that text is replaced with a trade message naming what VehicleVictoryHelpers
 * reports.
 */
using System.Windows.Forms;
using RescueItemTypes = Tortevik.RescueItemManager.RescueItemTypes;
using RescueItem = Tortevik.RescueItemManager.RescueItem;
using GameFonts = Tortevik.InterfaceManager.GameFonts;

public class ZafehouseScript_RescueItem_RepairScavWants
{
    public static void RescueItem_RepairScavWants_Initialise(ref string name, ref RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref GameFonts font, ref string rescueGroup)
    {
        name = "ScavWants";
        rescueItemType = RescueItemTypes.Note;
        text = "ScavWants";
        padding = new Padding( 28
            , 28
            , 28
            , 28
            );
        textureReference = "tinynote";
        font = GameFonts.DigitalSmall;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairScavWants_OnAddToCurrentGame(ref RescueItem ri)
    {
        string wantsItems = VehicleVictoryHelpers.GetWhatScavengersWantAsString();
        // The text is built here rather than at initialisation, so the listed items reflect the
        // game state when the note enters the game.
        ri.Text = "We have some vehicle parts to trade. Bring " + wantsItems + " to ...";
    }
}
