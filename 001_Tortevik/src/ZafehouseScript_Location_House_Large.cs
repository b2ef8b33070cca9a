using System;
using Tortevik.LocationManager;
using Tortevik;
public class ZafehouseScript_Location_House_Large
{
    public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
    {
        _lb.SetName("Large house");
        _lb.SetZone(Location.ZoningTypes.BasicResidential);
        _lb.SetZombies(2, 7);
        _lb.SetEntrances //Entrances
        (
        2,
        5,
        Location.Entry.EntrySizes.Small,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntrySizes.Medium,
        Location.Entry.EntryAccessibilities.Access_Locked,
        Location.Entry.EntryAccessibilities.Public,
        Location.Entry.EntryAccessibilities.Enclosed
        );
        _lb.SetRoom //Main room
        (
        "Living room",
        Location.Room.RoomSizes.Huge,
        Location.Room.RoomAccessibilities.Access_Allowed,
        100,
        2,
        4,
        2,
        4,
        2,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Residential,
        1
        );
        _lb.SetRoom //Kitchen
        (
        "Kitchen",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Restricted,
        100,
        1,
        2,
        1,
        2,
        1,
        Location.Room.PrivacyLevels.Public,
        Location.Room.Purposes.Food_Production,
        1
        );
        _lb.SetRoom //Bathroom
        (
        "Bathroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Sanitation,
        GameManager.Random.Next(2, 4)
        );
        _lb.SetRoom //Bedroom
        (
        "Main bedroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        1,
        1,
        2,
        1,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Storage,
        1
        );
        _lb.SetRoom //Study
        (
        "Study",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        1,
        0,
        1,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Commercial_Retail,
        1
        );
        _lb.SetRoom //Bedroom
        (
        "Second bedroom",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Storage,
        1
        );
        _lb.SetRoom //Bedroom
        (
        "Third bedroom",
        Location.Room.RoomSizes.Medium,
        Location.Room.RoomAccessibilities.Access_Forbidden,
        100,
        1,
        1,
        1,
        1,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Storage,
        1
        );
        _lb.SetRoom //Basement
        (
        "Basement",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Locked,
        90,
        1,
        1,
        0,
        0,
        1,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Attic
        (
        "Attic",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Secret,
        60,
        1,
        1,
        0,
        1,
        0,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
        _lb.SetRoom //Garage
        (
        "Garage",
        Location.Room.RoomSizes.Large,
        Location.Room.RoomAccessibilities.Access_Locked,
        100,
        1,
        2,
        0,
        2,
        1,
        Location.Room.PrivacyLevels.Private,
        Location.Room.Purposes.Government,
        1
        );
    }
}
