using System;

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

using System.Windows.Forms;

using Tortevik.GameManager;

public class ZafehouseScript_Location_Hotel
    {
    public static void AddLocationBuilder
        (
        ref LocationManager.Builder _lb
        )
        {
        //-------------------------------

        _lb.SetName("Hotel");
        _lb.SetZone(Location.ZoningTypes.Residential);

        _lb.SetZombies(10, 15);

        _lb.SetIcon("icon_hotel");

        _lb.SetEntrances
        (
            numFront: 4,
            numBack: 6,
            frontSize1: Location.Entry.EntrySizes.Medium,
            backSize1: Location.Entry.EntrySizes.Large,
            otherSizes: Location.Entry.EntrySizes.Large,
            frontAccess1: Location.Entry.EntryAccessibilities.Difficult,
            backAccess1: Location.Entry.EntryAccessibilities.Standard,
            notWindowAccess: Location.Entry.EntryAccessibilities.Easy            
        );

        _lb.SetRoom
        (
            "Penthouse",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.InaccessibleLevel2,
            50,
            2, 2, 2, 4, 
            0,
            Location.Room.PrivacyLevels.Secure,
            Location.Room.Purposes.Sleeping,
            GameManager.Random.Next(1, 2)
        );

        _lb.SetRoom
        (
            "Suite",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.InaccessibleLocked,
            100,
            2, 2, 1, 1, 
            0,
            Location.Room.PrivacyLevels.Secure,
            Location.Room.Purposes.Sleeping,
            GameManager.Random.Next(8, 12)
        );

        _lb.SetRoom
        (
            "Kitchen",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Difficult,
            100,
            2, 2, 2, 2, 
            1,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Kitchen,
            1
        );

        _lb.SetRoom
        (
            "Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Standard,
            100,
            1, 1, 1, 1, 
            0,
            Location.Room.PrivacyLevels.Secure,
            Location.Room.Purposes.Bathroom,
            GameManager.Random.Next(1, 2)
        );

        _lb.SetRoom
        (
            "Laundry",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Difficult,
            100,
            1, 1, 0, 0, 
            1,
            Location.Room.PrivacyLevels.Secure,
            Location.Room.Purposes.Misc,
            1
        );

        _lb.SetRoom
        (
            "Storeroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.InaccessibleLocked,
            100,
            1, 1, 0, 0, 
            0,
            Location.Room.PrivacyLevels.Secure,
            Location.Room.Purposes.Misc,
            GameManager.Random.Next(1, 2)
        );

        _lb.SetRoom
        (
            "Reception",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Easy,
            100,
            2, 4, 2, 4, 
            2,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Office,
            1
        );

        _lb.SetRoom
        (
            "Pool",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.InaccessibleLocked,
            80,
            1, 1, 0, 0, 
            1,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Recreation,
            1
        );

        //-------------------------------
        }
    }
