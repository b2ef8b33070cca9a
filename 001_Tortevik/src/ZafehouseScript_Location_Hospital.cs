/*
 * Describes a hospital to the location builder passed by reference: its name, zoning, zombie
 * range, icon, entrances and nineteen rooms. Each SetRoom call adds one named room with a size, an
 * accessibility, a fourth number, five further integers, a privacy level, a purpose and a final
 * value. Three of the final values are drawn from GameManager.Random each time this runs, so two
 * hospitals built from it can differ.
 */
using System;
using Tortevik;
using static Tortevik.LocationManager;

public class ZafehouseScript_Location_Hospital
{
    /// <summary>
    /// Nothing is returned; the whole result lives in the state of _lb after these calls.
    /// </summary>
    public static void AddLocationBuilder(ref Builder _lb)
    {
        // 25-35 zombies

        _lb.SetName("Hospital");
        _lb.SetZone(Location.ZoningTypes.GovernmentalHealth);
        _lb.SetZombies(25, 35);
        _lb.SetIcon("icon_hospital");
        _lb.SetEntrances(5, 10, Location.Entry.EntrySizes.Medium, Location.Entry.EntrySizes.Large, Location.Entry.EntrySizes.Small, Location.Entry.EntryAccessibilities.VeryEasy, Location.Entry.EntryAccessibilities.Easy, Location.Entry.EntryAccessibilities.Moderate);
        // The two general wards take their final argument from GameManager.Random; apart from the
        // storage closet, every other room passes a literal 1 there.
        _lb.SetRoom("Women's ward", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Sleep, GameManager.Random.Next(1, 2));
        _lb.SetRoom("Men's ward", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Sleep, GameManager.Random.Next(1, 2));
        _lb.SetRoom("Children's ward", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Sleep, 1);
        // The maternity ward differs from the children's ward only in its fourth argument, 75
        // instead of 100; the smaller operating theatre is the only other room with 75.
        _lb.SetRoom("Maternity ward", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 75, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Sleep, 1);
        // Unlike the other wards, the psychiatric ward is VeryHard to access and passes 0, 0, 1 in
        // the last three integers where they pass 1, 2, 0.
        _lb.SetRoom("Psychiatric ward", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryHard, 100, 1, 2, 0, 0, 1, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Sleep, 1);
        _lb.SetRoom("Main office", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Easy, 100, 1, 2, 2, 4, 1, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Work, 1);
        // Reception, the cafeteria and the staff lounge are the only rooms marked PublicRoom; all
        // others are PrivateRoom.
        _lb.SetRoom("Reception", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 2, 6, 2, Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Work, 1);
        _lb.SetRoom("Pharmacy", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.VeryHard, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Work, 1);
        _lb.SetRoom("Main storage", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Hard, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage, 1);
        // The storage closet is the only Small room, and its final argument is drawn from
        // GameManager.Random.Next(3, 6).
        _lb.SetRoom("Storage closet", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Hard, 100, 1, 1, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage, GameManager.Random.Next(3, 6));
        _lb.SetRoom("Cafeteria", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 1, 2, 1, Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Eat, 1);
        _lb.SetRoom("Staff lounge", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Moderate, 100, 1, 2, 1, 2, 0, Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Social, 1);
        _lb.SetRoom("Main operating theatre", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Hard, 100, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Treat, 1);
        _lb.SetRoom("Operating theatre", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Hard, 75, 1, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Treat, 1);
        // From the emergency room through the morgue, the fifth argument is 2; every other room
        // passes 1 there.
        _lb.SetRoom("Emergency room", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Moderate, 100, 2, 2, 0, 0, 2, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Treat, 1);
        _lb.SetRoom("Main bathroom", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Moderate, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Hygiene, 1);
        _lb.SetRoom("Staff bathroom", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Moderate, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Hygiene, 1);
        _lb.SetRoom("Morgue", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.VeryHard, 100, 2, 2, 0, 0, 0, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage, 1);
        // The garage is one of four Storage rooms, and the only one of them with nonzero values
        // (0, 2, 1) in the last three integers.
        _lb.SetRoom("Garage", Location.Room.RoomSizes.Large, Location.Room.RoomAccessibilities.Hard, 100, 1, 2, 0, 2, 1, Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage, 1);
    }
}
