/*
 * Configures a LocationManager.Builder for a residential large house: a name, a zone, a zombie
 * range, the entrances, then ten rooms, each added by one SetRoom call. Every SetRoom call passes
 * the same shape of arguments. These are a name, a size and an accessibility, then a number that
 * is 100 for most rooms. Five small integers follow, then a privacy level, a purpose and a final
 * integer. The method returns nothing; all it sets goes onto the builder passed in.
 */
using System;
using static Tortevik.LocationManager;
using Tortevik;
public class ZafehouseScript_Location_House_Large
{
    public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
    {
        _lb.SetName("Large house");
        _lb.SetZone(Location.ZoningTypes.Residential);
        // Zombies are given as the pair 2 and 7; the Library passes 8 and 14 to the same call.
        _lb.SetZombies(2, 7);
        // SetEntrances takes two integers, then three EntrySizes, then three EntryAccessibilities,
        // in that order.
        _lb.SetEntrances //Entrances
        (
        2,
        5,
        Location.Entry.EntrySizes.Small,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntryAccessibilities.Hard,
        Location.Entry.EntryAccessibilities.VeryEasy,
        Location.Entry.EntryAccessibilities.Hard
        );
        // Rooms and item distribution rules both take a Location.Room.Purposes value. This living
        // room is given Sleep, the purpose the Stereo's rules name, rather than a purpose that
        // follows its name.
        _lb.SetRoom //Main room
        (
        "Living room",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryEasy,
        100,
        2,
        4,
        2,
        4,
        2,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Sleep,
        1
        );
        _lb.SetRoom //Kitchen
        (
        "Kitchen",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        100,
        1,
        2,
        1,
        2,
        1,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Eat,
        1
        );
        _lb.SetRoom //Bathroom
        (
        "Bathroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Hygiene,
        GameManager.Random.Next(2, 4)
        );
        // The three bedrooms are tagged Storage and the Study Shopfloor, so their purpose values
        // do not follow their names.
        _lb.SetRoom //Bedroom
        (
        "Main bedroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        1,
        1,
        2,
        1,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Storage,
        1
        );
        _lb.SetRoom //Study
        (
        "Study",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        1,
        0,
        1,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Shopfloor,
        1
        );
        _lb.SetRoom //Bedroom
        (
        "Second bedroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Storage,
        1
        );
        _lb.SetRoom //Bedroom
        (
        "Third bedroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Storage,
        1
        );
        // Basement, Attic and Garage are the Work rooms, the purpose the Wrench's Residential rule
        // names. Their fourth argument drops from 100 to 90 for the Basement and 60 for the Attic.
        _lb.SetRoom //Basement
        (
        "Basement",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Hard,
        90,
        1,
        1,
        0,
        0,
        1,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Attic
        (
        "Attic",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        60,
        1,
        1,
        0,
        1,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Garage
        (
        "Garage",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Hard,
        100,
        1,
        2,
        0,
        2,
        1,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
    }
}
