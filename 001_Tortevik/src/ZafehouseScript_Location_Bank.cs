/*
 * Defines the bank location by filling the given builder with its name, commercial zoning, a
 * walker range, an icon, its entrances and four rooms, each set in turn.
 */
using System;

using Tortevik;

public class ZafehouseScript_Location_Bank
{
    /// <summary>
    /// Because the builder is passed by ref, the calls below act on the caller's builder even if it
    /// is a value type.
    /// </summary>
    public static void AddLocationBuilder(ref LocationManager.Builder _lb)
    {
        _lb.SetName("Bank");
        _lb.SetZone(LocationManager.Location.ZoningTypes.Commercial);
        _lb.SetZombies(5, 8);//Walker Range
        _lb.SetIcon("icon_bank");

        _lb.SetEntrances(1, 2, LocationManager.Location.Entry.EntrySizes.Small, LocationManager.Location.Entry.EntrySizes.Large, LocationManager.Location.Entry.EntrySizes.Large, LocationManager.Location.Entry.EntryAccessibilities.Easy, LocationManager.Location.Entry.EntryAccessibilities.Easy, LocationManager.Location.Entry.EntryAccessibilities.Moderate);

        _lb.SetRoom("Lobby", LocationManager.Location.Room.RoomSizes.Large, LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 2, 4, 2, 8, 2, LocationManager.Location.Room.PrivacyLevels.PublicRoom, LocationManager.Location.Room.Purposes.Social, 1); // 0.LOBBY

        // Unlike the other rooms, the last argument here comes from GameManager.Random, so it can
        // differ each time a bank is built.
        _lb.SetRoom("Office", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 1, 2, 0, 0, 1, LocationManager.Location.Room.PrivacyLevels.PrivateRoom, LocationManager.Location.Room.Purposes.Social, GameManager.Random.Next(2, 6)); // 1.OFFICE

        _lb.SetRoom("Bathroom", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 1, 1, 0, 0, 0, LocationManager.Location.Room.PrivacyLevels.PrivateRoom, LocationManager.Location.Room.Purposes.Hygiene, 1); // 2.Bathroom

        // The vault is the only room given Hard accessibility and the Storage purpose.
        _lb.SetRoom("Vault", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 1, 1, 0, 0, 0, LocationManager.Location.Room.PrivacyLevels.PrivateRoom, LocationManager.Location.Room.Purposes.Storage, 1); // 3.Vault
    }
}
