using Tortevik;
using Tortevik.GameManager;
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

public class ZafehouseScript_RescueItem_RepairMap
    {
    public static void RescueItem_RepairMap_Initialise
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
        name = "Map";
        rescueItemType = RescueItemTypes.Map;
        text = "";
        padding = new Padding(153, 95, 0, 0);
        textureReference = "roadmap";
        font = GameFonts.InteractionSmall;
        rescueGroup = "repair";
        }

    public static void RescueItem_RepairMap_OnAddToCurrentGame
        (
        ref RescueItem ri
        )
        {
        ri.Dock = RescueItem.RescueItemDockings.Right;

        }
    }
