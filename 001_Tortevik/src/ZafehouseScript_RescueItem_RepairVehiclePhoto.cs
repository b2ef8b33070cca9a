using Tortevik;
using Tortevik.ItemManager;
using Tortevik.FormManager;
using Tortevik.EventManager;
using Tortevik.LocationManager;
using Tortevik.ShopManager;
using Tortevik.ScriptManager;
using Tortevik.DebugManager;
using Tortevik.MapManager;
using Tortevik.RescueItemManager;
using Tortevik.InterfaceManager;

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
        padding = new Padding(28, 28, 28, 28);
        font = GameFonts.InteractionMedium;
        rescueGroup = "repair";
        rescueItemType = RescueItemTypes.Image;
        textureReference = "blank_photo.png";
        }

    public static void RescueItem_RepairVehiclePhoto_OnAddToCurrentGame
        (
        ref RescueItem ri
        )
        {
        

        }
    }
