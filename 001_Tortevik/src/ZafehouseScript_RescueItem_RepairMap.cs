/*
 * Supplies settings for the map rescue item: Initialise assigns all seven ref parameters, and
 * OnAddToCurrentGame docks the given RescueItem to the right.
 */
using Tortevik;
using static Tortevik.RescueItemManager;
using static Tortevik.InterfaceManager;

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
        rescueItemType = RescueItemTypes.Note;
        text = "";
        // Padding takes left, top, right and bottom, so content is offset 153 across and 95 down,
        // with no right or bottom padding.
        padding = new Padding(153, 95, 0, 0);
        textureReference = "roadmap";
        font = GameFonts.HandwrittenSmall;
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
