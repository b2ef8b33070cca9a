using System;
using Tortevik;
using Tortevik.LocationManager;

public class ZafehouseScript_Location_Hospital
{
    public static void AddLocationBuilder(ref Builder _lb)
    {
        // 25-35 zombies

        _lb.SetName("Hospital");
        _lb.SetZone(Location.ZoningTypes.URBAN);
        _lb.SetZombies(25, 35);
        _lb.SetIcon("icon_hospital");
        _lb.SetEntrances(5, 10, Location.Entry.EntrySizes.MEDIUM, Location.Entry.EntrySizes.LARGE, Location.Entry.EntrySizes.SMALL, Location.Entry.EntryAccessibilities.PUBLIC, Location.Entry.EntryAccessibilities.RESTRICTED, Location.Entry.EntryAccessibilities.EMPLOYEES);
        _lb.SetRoom("Women's ward", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.RESIDENTIAL, GameManager.Random.Next(1, 2));
        _lb.SetRoom("Men's ward", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.RESIDENTIAL, GameManager.Random.Next(1, 2));
        _lb.SetRoom("Children's ward", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.RESIDENTIAL, 1);
        _lb.SetRoom("Maternity ward", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 75, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.RESIDENTIAL, 1);
        _lb.SetRoom("Psychiatric ward", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.INACCESSIBLE, 100, 1, 2, 0, 0, 1, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.RESIDENTIAL, 1);
        _lb.SetRoom("Main office", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.EMPLOYEES, 100, 1, 2, 2, 4, 1, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.MANAGEMENT, 1);
        _lb.SetRoom("Reception", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 100, 1, 2, 2, 6, 2, Location.Room.PrivacyLevels.USERS, Location.Room.Purposes.ADMINISTRATION, 1);
        _lb.SetRoom("Pharmacy", Location.Room.RoomSizes.MEDIUM, Location.Room.RoomAccessibilities.INACCESSIBLE, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.ADMINISTRATION, 1);
        _lb.SetRoom("Main storage", Location.Room.RoomSizes.MEDIUM, Location.Room.RoomAccessibilities.KEYREQUIRED, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.STORAGE, 1);
        _lb.SetRoom("Storage closet", Location.Room.RoomSizes.TINY, Location.Room.RoomAccessibilities.KEYREQUIRED, 100, 1, 1, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.STORAGE, GameManager.Random.Next(3, 6));
        _lb.SetRoom("Cafeteria", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.PUBLIC, 100, 1, 2, 1, 2, 1, Location.Room.PrivacyLevels.USERS, Location.Room.Purposes.FOOD, 1);
        _lb.SetRoom("Staff lounge", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.RESTRICTED, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.USERS, Location.Room.Purposes.RECREATIONAL, 1);
        _lb.SetRoom("Main operating theatre", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.KEYREQUIRED, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.LAB, 1);
        _lb.SetRoom("Operating theatre", Location.Room.RoomSizes.MEDIUM, Location.Room.RoomAccessibilities.KEYREQUIRED, 75, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.LAB, 1);
        _lb.SetRoom("Emergency room", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.RESTRICTED, 100, 2, 2, 0, 0, 2, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.LAB, 1);
        _lb.SetRoom("Main bathroom", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.RESTRICTED, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.TOILET, 1);
        _lb.SetRoom("Staff bathroom", Location.Room.RoomSizes.MEDIUM, Location.Room.RoomAccessibilities.RESTRICTED, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.TOILET, 1);
        _lb.SetRoom("Morgue", Location.Room.RoomSizes.MEDIUM, Location.Room.RoomAccessibilities.INACCESSIBLE, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.STORAGE, 1);
        _lb.SetRoom("Garage", Location.Room.RoomSizes.LARGE, Location.Room.RoomAccessibilities.KEYREQUIRED, 100, 1, 2, 0, 2, 1, Location.Room.PrivacyLevels.ANONYMOUS, Location.Room.Purposes.STORAGE, 1);
    }
}
