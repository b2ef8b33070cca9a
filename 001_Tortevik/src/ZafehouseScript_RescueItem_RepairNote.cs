/*
 * Sets up a handwritten note rescue item. The initialiser fills every ref parameter with the
 * note's name, type, text, padding, texture, font and group, and the add-to-game hook leaves the
 * item unchanged.
 */
using Tortevik;
using System.Windows.Forms;

public class ZafehouseScript_RescueItem_RepairNote
{
	public static void RescueItem_RepairNote_Initialise(
        ref string name,
        ref RescueItemManager.RescueItemTypes rescueItemType,
        ref string text,
        ref Padding padding,
        ref string textureReference,
        ref InterfaceManager.GameFonts font,
        ref string rescueGroup)
	{
		name = "RepairNote";
		rescueItemType = RescueItemManager.RescueItemTypes.Note;
		text = "We need to find a vehicle. Once we find it, we can patch it up and get out of here.\n\nIt's a dangerous journey so we'll need to find a map before we leave.\n\nHopefully the scavengers who came before us left us something useful. ";
		// Equal padding of 28 on all four sides keeps the note text inset the same distance from
		// each edge of the texture.
		padding = new Padding(28, 28, 28, 28);
		textureReference = "note1";
		font = InterfaceManager.GameFonts.Handwritten;
        rescueGroup = "repair";
	}
	
	public static void RescueItem_RepairNote_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
	{
	}
}
