using Tortevik;
 
 public class ZafehouseScript_RescueItem_Street
 {
 	 #region initialisation
     public static void RescueItem_Street_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref System.Windows.Forms.Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
     {
         name = "Street";
         rescueItemType = RescueItemManager.RescueItemTypes.Note;
         text = "Street";
         padding = new System.Windows.Forms.Padding(28, 28, 28, 28);
         textureReference = "tinynote";
         font = InterfaceManager.GameFonts.TypewriterBold;
         rescueGroup = "rescue";
     }
	 #endregion 

	 #region external variables
 	 //add variable declarations for use outside of this file here
	 //these are specific to _this_ script, and shouldn't be used outside of these
	 //unless you want to risk breaking stuff
	 #endregion
 	 #region global callers
     public static void RescueItem_Street_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
     {
		 ri.Text = "...evac team says " + (string)GameState.Globals["RescueStreet"] + " is the safest place for a rescue operation...";
     }
	 #endregion
 
 }
