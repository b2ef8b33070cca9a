using System;
using Tortevik;
using Tortevik.LocationManager;

public class ZafehouseScript_Location_Store
{
    public static void AddLocationBuilder(ref Builder _lb)
    {
        _lb.SetName("Store");
        _lb.SetZone(Location.ZoningTypes.Commercial);
        _lb.SetZombies(4, 8);
        _lb.SetIcon("icon_store");
        _lb.SetEntrances(2, 3,
            Location.Entry.EntrySizes.Medium,
            Location.Entry.EntrySizes.Large,
            Location.Entry.EntrySizes.Small,
            Location.Entry.EntryAccessibilities.Open,
            Location.Entry.EntryAccessibilities.Restricted,
            Location.Entry.EntryAccessibilities.Closed);

        _lb.SetRoom("Aisles",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.Open,
            100, 2, 4, 2, 8, 2,
            Location.Room.PrivacyLevels.Public,
            Location.Room.Purposes.Retail,
            1);

        _lb.SetRoom("Storeroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Restricted,
            100, 2, 2, 0, 0, 1,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Storage,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Office",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Restricted,
            100, 1, 2, 0, 0, 1,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Commercial,
            1);

        _lb.SetRoom("Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Closed,
            100, 1, 1, 0, 0, 0,
            Location.Room.PrivacyLevels.Private,
            Location.Room.Purposes.Bathroom,
            1);
    }
}
