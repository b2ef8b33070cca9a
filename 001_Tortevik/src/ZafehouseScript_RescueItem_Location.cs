/*
 * Defines the "Location" rescue note. Initialise fills the caller's ref parameters with its name,
 * note type, placeholder text, 28-pixel padding, texture, typewriter font and "rescue" group, and
 * OnAddToCurrentGame replaces the text with a line naming the rescue location.
 */
using Tortevik;
using System.Windows.Forms;
public class ZafehouseScript_RescueItem_Location
{
	public static  void RescueItem_Location_Initialise(ref string name, ref Tortevik.RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref Padding padding, ref string textureReference, ref Tortevik.InterfaceManager.GameFonts font, ref string rescueGroup)
	{
		//populate the name, rescue item type, text, padding, textureReference, rescueGroup.
		name = "Location";
		rescueItemType = Tortevik.RescueItemManager.RescueItemTypes.Note;
		text = "Location";
		padding = new Padding(28, 28, 28, 28);
		textureReference = "tinynote3";
		font = Tortevik.InterfaceManager.GameFonts.Typewriter;
		rescueGroup = "rescue";
	}

	public static  void RescueItem_Location_OnAddToCurrentGame(ref Tortevik.RescueItemManager.RescueItem ri)
	{
		// The global must already hold a Location when the note is added, or the cast or the Name
		// read fails.
		LocationManager.Location loc = (LocationManager.Location) GameState.Globals["RescueLocation"];
		ri.Text = "..." + "the chopper will be sent to the " + loc.Name + "...";
	}
}
