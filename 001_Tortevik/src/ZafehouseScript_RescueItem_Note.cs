/*
 * Defines the "Note" rescue item: Initialise fills the caller's ref parameters with a fixed
 * evacuation message, the note type, 28-pixel padding, texture, typewriter font and the "rescue"
 * group.
 */
using Tortevik;
using System.Windows.Forms;
public class ZafehouseScript_RescueItem_Note
{
	public static  void RescueItem_Note_Initialise(ref string name, ref Tortevik.RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref Tortevik.InterfaceManager.GameFonts font, ref string rescueGroup)
	{
		//populate the name, rescue item type, text, padding, textureReference, rescueGroup.
		name = "Note";
		rescueItemType = Tortevik.RescueItemManager.RescueItemTypes.Note;
		text = "A chopper is on the way to the designated evac point. Be there at the designated time and contact us on the standard frequency.\n\nThis is our last stop - if you miss us then there's no-one left to come get you.\n\nHope you've still got your radio.";
		padding = new Padding(28, 28, 28, 28);
		textureReference = "note1";
		font = Tortevik.InterfaceManager.GameFonts.Typewriter;
		rescueGroup = "rescue";
	}

	/// <summary>
	/// Does nothing, so the text set in Initialise is kept as it is.
	/// </summary>
	public static  void RescueItem_Note_OnAddToCurrentGame(ref Tortevik.RescueItemManager.RescueItem ri)
	{
		
	}
}
