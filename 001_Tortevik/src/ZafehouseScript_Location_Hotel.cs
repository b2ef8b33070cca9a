/*
 * Describes the hotel location by passing settings to a LocationManager.Builder received by
 * reference. Name, zone, zombie pair, icon and entrance options come first, then eight rooms
 * through SetRoom. Every SetRoom call uses the same argument order: name, size, accessibility, a
 * number (50 for the penthouse, 80 for the pool and 100 otherwise), four integers, one more
 * integer, privacy, purpose and a final integer.
 */
using System;

using Tortevik;
using static Tortevik.LocationManager;

using System.Windows.Forms;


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

        // Size and accessibility are each given as common, uncommon and rare choices. Medium is
        // the common size and Large the other two, while accessibility runs from Hard for common
        // to Easy for rare.
        _lb.SetEntrances
        (
            minEntrances: 4,
            maxEntrances: 6,
            sizeCommon: Location.Entry.EntrySizes.Medium,
            sizeUncommon: Location.Entry.EntrySizes.Large,
            sizeRare: Location.Entry.EntrySizes.Large,
            accessCommon: Location.Entry.EntryAccessibilities.Hard,
            accessUncommon: Location.Entry.EntryAccessibilities.Moderate,
            accessRare: Location.Entry.EntryAccessibilities.Easy            
        );

        // The final argument comes from GameManager.Random.Next for the penthouse, suite, bathroom
        // and storeroom, and is a fixed 1 for the kitchen, laundry, reception and pool. For the
        // first four, the value is decided each time this method runs.
        _lb.SetRoom
        (
            "Penthouse",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.VeryHard,
            50,
            2, 2, 2, 4, 
            0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Sleep,
            GameManager.Random.Next(1, 2)
        );

        _lb.SetRoom
        (
            "Suite",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.VeryHard,
            100,
            2, 2, 1, 1, 
            0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Sleep,
            GameManager.Random.Next(8, 12)
        );

        _lb.SetRoom
        (
            "Kitchen",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Moderate,
            100,
            2, 2, 2, 2, 
            1,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Eat,
            1
        );

        _lb.SetRoom
        (
            "Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Easy,
            100,
            1, 1, 1, 1, 
            0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Hygiene,
            GameManager.Random.Next(1, 2)
        );

        _lb.SetRoom
        (
            "Laundry",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Moderate,
            100,
            1, 1, 0, 0, 
            1,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.None,
            1
        );

        _lb.SetRoom
        (
            "Storeroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.VeryHard,
            100,
            1, 1, 0, 0, 
            0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.None,
            GameManager.Random.Next(1, 2)
        );

        // Reception is the only room with 2 in the integer just before the privacy level, where
        // the others have 0 or 1, and the only room with the Work purpose.
        _lb.SetRoom
        (
            "Reception",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Easy,
            100,
            2, 4, 2, 4, 
            2,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Work,
            1
        );

        // The pool is the only room with 80 as its fourth argument.
        _lb.SetRoom
        (
            "Pool",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.VeryHard,
            80,
            1, 1, 0, 0, 
            1,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Social,
            1
        );

        //-------------------------------
        }
    }
