/*
 * Describes the Factory location to a shared builder: an industrial zone with 2 to 6 zombies, 6 to
 * 12 entrances and eight named rooms. Each Set call records one aspect on _lb, which the caller
 * passes by ref and keeps afterwards; nothing is returned. The room purposes here line up with the
 * sledgehammer's rules, which target Industrial Storage and Produce rooms such as the Garage,
 * Storeroom and Assembly floor.
 */
using System;
using Tortevik;
using static Tortevik.LocationManager;

public class ZafehouseScript_Location_Factory
{
    public static void AddLocationBuilder(ref Builder _lb)
    {
        _lb.SetName("Factory");
        _lb.SetZone(Location.ZoningTypes.Industrial);
        _lb.SetZombies(2, 6);
        _lb.SetIcon("icon_factory");
        // The first two numbers are the entrance range. The three sizes and three accessibilities
        // follow, with accessibility listed Hard to Easy here, whereas the store lists VeryEasy
        // first.
        _lb.SetEntrances(6, 12,
            Location.Entry.EntrySizes.Medium,
            Location.Entry.EntrySizes.Large,
            Location.Entry.EntrySizes.Small,
            Location.Entry.EntryAccessibilities.Hard,
            Location.Entry.EntryAccessibilities.Moderate,
            Location.Entry.EntryAccessibilities.Easy);

        // Room arguments run name, size, accessibility, six integers, privacy and purpose. The
        // final integer is either a fixed 1 or drawn from GameManager.Random.Next(1, 2).
        _lb.SetRoom("Loading dock",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Hard,
            100, 2, 4, 1, 2, 2,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Shopfloor,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Assembly floor",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.VeryEasy,
            100, 5, 10, 5, 20, 2,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Produce,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Garage",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 2, 0, 2, 1,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Storage,
            1);

        _lb.SetRoom("Storeroom",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Moderate,
            100, 2, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Storage,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Sick bay",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 1, 0, 0, 0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Treat,
            1);

        _lb.SetRoom("Cafeteria",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Eat,
            1);

        // The main office reuses the Shopfloor purpose of the loading dock rather than having a
        // purpose of its own.
        _lb.SetRoom("Main office",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Shopfloor,
            1);

        _lb.SetRoom("Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.VeryEasy,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Hygiene,
            1);
    }
}
