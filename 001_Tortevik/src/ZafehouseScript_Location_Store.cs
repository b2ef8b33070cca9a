/*
 * Describes the Store location to the shared builder: a commercial zone with 4 to 8 zombies, 2 to
 * 3 entrances and four rooms, set up in the same call order as the factory script. Neither the
 * sledgehammer nor the scope script has a rule naming the Commercial zone.
 */
using System;
using Tortevik;
using static Tortevik.LocationManager;

public class ZafehouseScript_Location_Store
{
    public static void AddLocationBuilder(ref Builder _lb)
    {
        _lb.SetName("Store");
        _lb.SetZone(Location.ZoningTypes.Commercial);
        _lb.SetZombies(4, 8);
        _lb.SetIcon("icon_store");
        // Entrance accessibilities are listed VeryEasy, Moderate, Hard, the reverse of the
        // factory's Hard-first order, while the three sizes keep the same order as the factory.
        _lb.SetEntrances(2, 3,
            Location.Entry.EntrySizes.Medium,
            Location.Entry.EntrySizes.Large,
            Location.Entry.EntrySizes.Small,
            Location.Entry.EntryAccessibilities.VeryEasy,
            Location.Entry.EntryAccessibilities.Moderate,
            Location.Entry.EntryAccessibilities.Hard);

        _lb.SetRoom("Aisles",
            Location.Room.RoomSizes.Large,
            Location.Room.RoomAccessibilities.VeryEasy,
            100, 2, 4, 2, 8, 2,
            Location.Room.PrivacyLevels.PublicRoom,
            Location.Room.Purposes.Shopfloor,
            1);

        // The storeroom is the only room here whose final count comes from
        // GameManager.Random.Next(1, 2); the other rooms pass 1.
        _lb.SetRoom("Storeroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Moderate,
            100, 2, 2, 0, 0, 1,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Storage,
            GameManager.Random.Next(1, 2));

        _lb.SetRoom("Office",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 2, 0, 0, 1,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Shopfloor,
            1);

        _lb.SetRoom("Bathroom",
            Location.Room.RoomSizes.Small,
            Location.Room.RoomAccessibilities.Moderate,
            100, 1, 1, 0, 0, 0,
            Location.Room.PrivacyLevels.PrivateRoom,
            Location.Room.Purposes.Hygiene,
            1);
    }
}
