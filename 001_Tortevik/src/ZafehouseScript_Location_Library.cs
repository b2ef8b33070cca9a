using Tortevik.LocationManager;
public class ZafehouseScript_Location_Library
{
    public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
    {
        _lb.SetName("Library");
        _lb.SetZone(Location.ZoningTypes.Special);
        _lb.SetZombies(8, 14);
        _lb.SetIcon("icon_library");
        _lb.SetEntrances
        (
        2,
        6,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntrySizes.Large,
        Location.Entry.EntrySizes.Small,
        Location.Entry.EntryAccessibilities.Enclosed,
        Location.Entry.EntryAccessibilities.Public,
        Location.Entry.EntryAccessibilities.Hidden
        );
        _lb.SetRoom //Main lobby
        (
        "Main lobby",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Allowed,
        100,
        2,
        8,
        3,
        6,
        2,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Commercial_Retail,
        1
        );
        _lb.SetRoom //Office or two
        (
        "Office",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        2,
        2,
        2,
        6,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Commercial_Retail,
        1
        );
        _lb.SetRoom //Copier
        (
        "Copy room",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        80,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Commercial_Retail,
        1
        );
        _lb.SetRoom //Storeroom
        (
        "Storeroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Locked,
        100,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Computer room
        (
        "Computer room",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        60,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Commercial_Retail,
        1
        );
        _lb.SetRoom  //Cafe
        (
        "Cafe",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        30,
        2,
        2,
        2,
        2,
        1,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Food_Production,
        1
        );
        _lb.SetRoom //Journals
        (
        "Journals section",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        20,
        1,
        1,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Main bathroom
        (
        "Main bathroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Sanitation,
        1
        );
        _lb.SetRoom //Staff bathroom
        (
        "Staff bathroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Sanitation,
        1
        );
        _lb.SetRoom //Archives
        (
        "Archives",
        Location.Room.RoomSizes.Huge,
        Location.Room.RoomAccessibilities.Access_Locked,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //General fiction
        (
        "General fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Children's fiction
        (
        "Children's fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Science fiction
        (
        "Science fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        80,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom
        (
        "Post-Apocalyptic fiction section",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        5,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Nonfiction section
        (
        "Non-fiction section",
        Location.Room.RoomSizes.Huge,
        Location.Room.RoomAccessibilities.Access_Restricted,
        100,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Erotic section
        (
        "Erotic fiction section",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Restricted,
        20,
        1,
        2,
        0,
        0,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
    }
}
