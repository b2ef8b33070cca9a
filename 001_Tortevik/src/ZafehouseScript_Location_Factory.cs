using System;
using Tortevik;
using Tortevik.LocationManager;

public class ZafehouseScript_Location_Factory
{
    public static void AddLocationBuilder(ref Builder _lb)
    {
        _lb.SetName("Factory");
        _lb.SetZone(Location.ZoningTypes.Industrial);
        _lb.SetZombies(2, 6);
        _lb.SetIcon("icon_factory");
        _lb.SetEntrances(6, 12,
            Location.Entry.EntrySizes.Medium,
            Location.Entry.EntrySizes.Large,
            Location.Entry.EntrySizes.Small,
            Location.Entry.EntryAccessibilities.Locked,
            Location.Entry.EntryAccessibilities.Restricted,
            Location.Entry.EntryAccessibilities.Passable);

        _lb.SetRoom("Loading dock",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Barred,
            100, 2, 4, 1, 2, 2,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Commercial,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Assembly floor",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Passable,
            100, 5, 10, 5, 20, 2,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Manufacturing,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Garage",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Restricted,
            100, 1, 2, 0, 2, 1,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Storage,
            1);

        _lb.SetRoom("Storeroom",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Restricted,
            100, 2, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Storage,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Sick bay",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Closed,
            100, 1, 1, 0, 0, 0,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Medical,
            1);

        _lb.SetRoom("Cafeteria",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.Closed,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Restaurant,
            1);

        _lb.SetRoom("Main office",
            Location.Room.RoomSizes.Medium,
            Location.Room.RoomAccessibilities.Closed,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Commercial,
            1);

        _lb.SetRoom("Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Open,
            100, 1, 2, 0, 0, 0,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Bathroom,
            1);
    }
}
