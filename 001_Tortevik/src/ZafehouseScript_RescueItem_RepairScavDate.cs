/*
 * Defines a handwritten rescue note in the "repair" group. Initialise fills the item's fields
 * through ref parameters. When the note is added to a game, its placeholder text is replaced with
 * a line giving the meeting date held in the game globals.
 */
using System;
using System.Windows.Forms;

using Tortevik;
using static Tortevik.RescueItemManager;
using static Tortevik.InterfaceManager;

public class ZafehouseScript_RescueItem_RepairScavDate {

	public static void RescueItem_RepairScavDate_Initialise(
		ref string name,
		ref RescueItemManager.RescueItemTypes rescueItemType,
		ref string text,
		ref Padding padding,
		ref string textureReference,
		ref Tortevik.InterfaceManager.GameFonts font,
		ref string rescueGroup
	) {
		name = "ScavDate";
		// Entry
		rescueItemType = RescueItemManager.RescueItemTypes.Note;
		// Contents
		text = "ScavDate";
		padding = new Padding(28, 28, 28, 28);
		// Texture
		textureReference = "tinynote";
		font = GameFonts.HandwrittenBold;
		rescueGroup = "repair";
	}

	public static void RescueItem_RepairScavDate_OnAddToCurrentGame(
		ref RescueItem ri
	) {
		// The cast needs GameState.Globals to hold a DateTime under "VehicleScavengerTime" by the
		// time the note is added.
		ri.Text = "... we'll meet you on " + ((DateTime)GameState.Globals["VehicleScavengerTime", null]).RescueDateToString() + " at the usual place...";
	}

}
