/*
 * Defines a small handwritten note in the "repair" group. Once the item joins the current game,
 * its text names the hour at which the vehicle scavengers arrive.
 */
using System;
using Tortevik;

public class ZafehouseScript_RescueItem_RepairScavTime
{
    public static void RescueItem_RepairScavTime_Initialise(ref string name, ref RescueItemManager.RescueItemTypes rescueItemType, ref string text, ref System.Windows.Forms.Padding padding, ref string textureReference, ref InterfaceManager.GameFonts font, ref string rescueGroup)
    {
        name = "ScavTime";
        rescueItemType = RescueItemManager.RescueItemTypes.Note;
        text = "ScavTime";
        padding = new System.Windows.Forms.Padding(28, 28, 28, 28);
        textureReference = "tinynote";
        font = InterfaceManager.GameFonts.HandwrittenSmall;
        rescueGroup = "repair";
    }

    public static void RescueItem_RepairScavTime_OnAddToCurrentGame(ref RescueItemManager.RescueItem ri)
    {
        // The stored global must be a DateTime. The "htt" pattern gives the hour without a leading
        // zero plus the AM/PM designator, so 15:00 under a culture using PM becomes 3PM and then
        // 3pm.
        string scavTime = ((DateTime)GameState.Globals["VehicleScavengerTime"]).ToString("htt", InterfaceManager.DefaultCultureInfo).ToLower();
        ri.Text = "... we'll be there at " + scavTime + ". We won't wait around. ";
    }
}
