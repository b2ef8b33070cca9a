/*
 * Configures a LocationManager.Builder for a library in the CivicEducation zone with sixteen
 * rooms. It uses the same builder calls as the large house, plus SetIcon. Location types are
 * reached through the static import of LocationManager alone. Rooms fall into four purpose groups.
 * Shopfloor covers the lobby, office, copy room and computer room, Eat covers the cafe, and
 * Hygiene covers both bathrooms. Work covers the storeroom, journals, archives and every book
 * section. Every room's final argument is 1.
 */
using static Tortevik.LocationManager;
public class ZafehouseScript_Location_Library
{
    public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
    {
        _lb.SetName("Library");
        _lb.SetZone(Location.ZoningTypes.CivicEducation);
        _lb.SetZombies(8, 14);
        // SetIcon is called here but not for the large house; the string is passed as given.
        _lb.SetIcon("icon_library");
        // The first two integers are 2 and 6, against the large house's 2 and 5, followed by three
        // sizes and three accessibilities in the same order.
        _lb.SetEntrances
        (
        2,
        6,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntrySizes.Large,
        Location.Entry.EntrySizes.Small,
        Location.Entry.EntryAccessibilities.Hard,
        Location.Entry.EntryAccessibilities.VeryEasy,
        Location.Entry.EntryAccessibilities.VeryHard
        );
        // The lobby has the largest small integers of any room here (2, 8, 3, 6, 2). It is one of
        // four PublicRoom rooms, with the computer room, cafe and main bathroom.
        _lb.SetRoom //Main lobby
        (
        "Main lobby",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryEasy,
        100,
        2,
        8,
        3,
        6,
        2,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Shopfloor,
        1
        );
        // Office is the only private room here whose third and fourth small integers are non-zero,
        // 2 and 6.
        _lb.SetRoom //Office or two
        (
        "Office",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        2,
        2,
        2,
        6,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Shopfloor,
        1
        );
        _lb.SetRoom //Copier
        (
        "Copy room",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        80,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Shopfloor,
        1
        );
        _lb.SetRoom //Storeroom
        (
        "Storeroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Hard,
        100,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        // The computer room is tagged PublicRoom, while the copy room and storeroom beside it are
        // private, and its fourth argument is 60.
        _lb.SetRoom //Computer room
        (
        "Computer room",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.VeryHard,
        60,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Shopfloor,
        1
        );
        // The cafe is the only Eat room, and apart from the lobby the only room whose fifth small
        // integer is non-zero (1).
        _lb.SetRoom  //Cafe
        (
        "Cafe",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        30,
        2,
        2,
        2,
        2,
        1,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Eat,
        1
        );
        _lb.SetRoom //Journals
        (
        "Journals section",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.VeryHard,
        20,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        // Both bathrooms share their purpose and the integers 1, 2, 0, 0, 0. The main one is
        // Large, Moderate and public, while the staff one is Medium, VeryHard and private.
        _lb.SetRoom //Main bathroom
        (
        "Main bathroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PublicRoom,
        Location.Room.Purposes.Hygiene,
        1
        );
        _lb.SetRoom //Staff bathroom
        (
        "Staff bathroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.VeryHard,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Hygiene,
        1
        );
        _lb.SetRoom //Archives
        (
        "Archives",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Hard,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        // The book sections from here on share Moderate accessibility, privacy, purpose and the
        // integers 1, 2, 0, 0, 0. Mostly the name and fourth argument set them apart: 80 for
        // general, children's and science fiction, 100 for non-fiction, and 20 for erotic fiction,
        // which is also Medium.
        _lb.SetRoom //General fiction
        (
        "General fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Children's fiction
        (
        "Children's fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Science fiction
        (
        "Science fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        // Its fourth argument, 5, is the smallest given to any room in either the house or the
        // library.
        _lb.SetRoom
        (
        "Post-Apocalyptic fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        5,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Nonfiction section
        (
        "Non-fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Moderate,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
        _lb.SetRoom //Erotic section
        (
        "Erotic fiction section",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Moderate,
        20,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.PrivateRoom,
        Location.Room.Purposes.Work,
        1
        );
    }
}
