using System;
using Locations = Tortevik.LocationManager;
using Random = Tortevik.GameManager.Random;
using Rooms = Tortevik.LocationManager.Location.Room;

public class ZafehouseScript_Location_Diner
{
	public static void AddLocationBuilder(ref Locations.Builder _lb)
	{
		_lb.SetName("Diner");
		_lb.SetZone(Locations.Location.ZoningTypes.Commercial);
		_lb.SetZombies(4, 8);
		_lb.SetIcon("icon_diner");
		_lb.SetEntrances(2, 3, Locations.Location.Entry.EntrySizes.Medium, Locations.Location.Entry.EntrySizes.Large, Locations.Location.Entry.EntrySizes.Small, 
			Locations.Location.Entry.EntryAccessibilities.Windowed, Locations.Location.Entry.EntryAccessibilities.Boarded, Locations.Location.Entry.EntryAccessibilities.Locked);

		_lb.SetRoom("Dining area", Rooms.RoomSizes.Large, Rooms.RoomAccessibilities.Locked, 100, 2, 4, 2, 8, 2,
			_privacy: Rooms.PrivacyLevels.Public, _purpose: Rooms.Purposes.Generic, totalMin: 1);
		_lb.SetRoom("Storeroom", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Boarded, 100, 2, 2, 0, 0, 1,
			_privacy: Rooms.PrivacyLevels.Restricted, _purpose: Rooms.Purposes.Stock, totalMin: Random.Next(1, 2));
		_lb.SetRoom("Office", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Boarded, 100, 1, 2, 0, 0, 1,
			_privacy: Rooms.PrivacyLevels.Restricted, _purpose: Rooms.Purposes.Office, totalMin: 1);
		_lb.SetRoom("Bathroom", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Lockable, 100, 1, 1, 0, 0, 0,
			_privacy: Rooms.PrivacyLevels.Restricted, _purpose: Rooms.Purposes.Toilet, totalMin: 1);
		_lb.SetRoom("Kitchen", Rooms.RoomSizes.Medium, Rooms.RoomAccessibilities.Lockable, 100, 1, 1, 0, 0, 0,
			_privacy: Rooms.PrivacyLevels.Restricted, _purpose: Rooms.Purposes.Kitchen, totalMin: 1);
	}
}
