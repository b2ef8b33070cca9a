/*
 * Supplies settings for a photo-type rescue item in the same "repair" group as the map. Initialise
 * assigns all seven ref parameters, and OnAddToCurrentGame leaves the RescueItem as it is.
 */
using Tortevik;
using static Tortevik.RescueItemManager;
using static Tortevik.InterfaceManager;

using System.Windows.Forms;
using System.Drawing;

public class ZafehouseScript_RescueItem_RepairVehiclePhoto
    {
    public static void RescueItem_RepairVehiclePhoto_Initialise
        (
        ref string name,
        ref RescueItemTypes rescueItemType,
        ref string text,
        ref Padding padding,
        ref string textureReference,
        ref GameFonts font,
        ref string rescueGroup
        )
        {
        name = "RepairVehiclePhoto";
        text = "";
        // The padding of 28 applies equally to all four sides.
        padding = new Padding(28, 28, 28, 28);
        font = GameFonts.HandwrittenLarge;
        rescueGroup = "repair";
        rescueItemType = RescueItemTypes.Photo;
        textureReference = "blank_photo.png";
        }

    public static void RescueItem_RepairVehiclePhoto_OnAddToCurrentGame
        (
        ref RescueItem ri
        )
        {
        

        }
    }
