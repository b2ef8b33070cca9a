/*
 * Configures the location builder for a commercial "Diner" location. It sets the zombie range,
 * icon and entrances, then declares five room kinds with size, accessibility, privacy, purpose and
 * count. The builder is passed by reference and changed in place, so each Set call adds to or
 * overrides the same definition.
 */
using System;
using Locations = Tortevik.LocationManager;
using Tortevik;
using Rooms = Tortevik.LocationManager.Location.Room;

public class ZafehouseScript_Location_Diner
{
	public static void AddLocationBuilder(ref Locations.Builder _lb)
	{
		_lb.SetName("Diner");
		_lb.SetZone(Locations.Location.ZoningTypes.Commercial);
		_lb.SetZombies(4, 8);
		_lb.SetIcon("icon_diner");
		// The two leading numbers come before three entry sizes and three entry accessibility
		// levels, each given in the same medium/large/small and moderate/very hard/hard order as
		// written.
		_lb.SetEntrances(2, 3, Locations.Location.Entry.EntrySizes.Medium, Locations.Location.Entry.EntrySizes.Large, Locations.Location.Entry.EntrySizes.Small, 
			Locations.Location.Entry.EntryAccessibilities.Moderate, Locations.Location.Entry.EntryAccessibilities.VeryHard, Locations.Location.Entry.EntryAccessibilities.Hard);

		// Rooms are set positionally with a name, size, accessibility and five further numbers,
		// then named privacy, purpose and count. The dining area is the only public room.
		_lb.SetRoom("Dining area", Rooms.RoomSizes.Large, Rooms.RoomAccessibilities.Hard, 100, 2, 4, 2, 8, 2,
			privacy: Rooms.PrivacyLevels.PublicRoom, purpose: Rooms.Purposes.Eat, count: 1);
		_lb.SetRoom("Storeroom", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Hard, 100, 2, 2, 0, 0, 1,
			privacy: Rooms.PrivacyLevels.PrivateRoom, purpose: Rooms.Purposes.Storage, count: GameManager.Random.Next(1, 2));
		_lb.SetRoom("Office", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Hard, 100, 1, 2, 0, 0, 1,
			privacy: Rooms.PrivacyLevels.PrivateRoom, purpose: Rooms.Purposes.Work, count: 1);
		_lb.SetRoom("Bathroom", Rooms.RoomSizes.Small, Rooms.RoomAccessibilities.Moderate, 100, 1, 1, 0, 0, 0,
			privacy: Rooms.PrivacyLevels.PrivateRoom, purpose: Rooms.Purposes.Hygiene, count: 1);
		// The kitchen shares the Eat purpose with the dining area but is private.
		_lb.SetRoom("Kitchen", Rooms.RoomSizes.Medium, Rooms.RoomAccessibilities.Moderate, 100, 1, 1, 0, 0, 0,
			privacy: Rooms.PrivacyLevels.PrivateRoom, purpose: Rooms.Purposes.Eat, count: 1);
	}
}
