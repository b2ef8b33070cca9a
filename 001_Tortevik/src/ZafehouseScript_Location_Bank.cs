using System;

using Tortevik;
using Tortevik.FileManagement;
using Tortevik.PlayerController;
using Tortevik.NPCs;
using Tortevik.Drawing;
using Tortevik.Items;
using Tortevik.Views;
using Tortevik.HUD;
using Tortevik.Maths;

public class ZafehouseScript_Location_Bank
{
    public static void AddLocationBuilder(ref LocationManager.Builder _lb)
    {
        _lb.SetName("Bank");
        _lb.SetZone(LocationManager.Location.ZoningTypes.Commercial);
        _lb.SetZombies(5, 8);//Walker Range
        _lb.SetIcon("icon_bank");

        _lb.SetEntrances(1, 2, LocationManager.Location.Entry.EntrySizes.Small, LocationManager.Location.Entry.EntrySizes.Large, LocationManager.Location.Entry.EntrySizes.RollUp, LocationManager.Location.Entry.EntryAccessibilities.LoadingDock, LocationManager.Location.Entry.EntryAccessibilities.LoadingDock, LocationManager.Location.Entry.EntryAccessibilities.Interior);

        _lb.SetRoom("Lobby", LocationManager.Location.Room.RoomSizes.Large, LocationManager.Location.Room.RoomAccessibilities.NoShooting, 100, 2, 4, 2, 8, 2, LocationManager.Location.Room.PrivacyLevels.Employee, LocationManager.Location.Room.Purposes.Entertainment, 1); // 0.LOBBY

        _lb.SetRoom("Office", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.NoShooting, 100, 1, 2, 0, 0, 1, LocationManager.Location.Room.PrivacyLevels.Contained, LocationManager.Location.Room.Purposes.Entertainment, GameManager.Random.Next(2, 6)); // 1.OFFICE

        _lb.SetRoom("Bathroom", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.ShootingAllowed, 100, 1, 1, 0, 0, 0, LocationManager.Location.Room.PrivacyLevels.Contained, LocationManager.Location.Room.Purposes.Bathroom, 1); // 2.Bathroom

        _lb.SetRoom("Vault", LocationManager.Location.Room.RoomSizes.Small, LocationManager.Location.Room.RoomAccessibilities.Exterior, 100, 1, 1, 0, 0, 0, LocationManager.Location.Room.PrivacyLevels.Contained, LocationManager.Location.Room.Purposes.Storage, 1); // 3.Vault
    }
}
