/*
 * Describes the warehouse location template on a location builder passed by reference: name,
 * commercial zone, zombie figures, icon, entrances, then five rooms added in order. Only the
 * internal storeroom's final SetRoom argument is random, drawn from GameManager.Random on each
 * build. The loading dock is the only room given 75 instead of 100 as its first numeric argument.
 */
using System;
using Tortevik;
using static Tortevik.LocationManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Location: Warehouse
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_Location_Warehouse 
{

	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
		_lb.SetName("Warehouse");
		// The zone is Commercial, whereas the crowbar and gasoline distribution rules name only
		// Residential and Industrial zones.
		_lb.SetZone(Location.ZoningTypes.Commercial);
		_lb.SetZombies(3, 6);
		_lb.SetIcon("icon_warehouse");

		// Four and eight are passed as the entrance figures, and the second entry accessibility is
		// set to VeryHard.
		_lb.SetEntrances(4, 8,
			Location.Entry.EntrySizes.Medium,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntryAccessibilities.Moderate,
			Location.Entry.EntryAccessibilities.VeryHard,
			Location.Entry.EntryAccessibilities.Moderate);

		// the main room
		_lb.SetRoom("Main storeroom", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy,
			100, 4, 6, 8, 12, 4,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Storage,
			1);

		// internal storeroom
		_lb.SetRoom("Storeroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Hard,
			100, 2, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage,
			GameManager.Random.Next(2, 4));

		// office
		_lb.SetRoom("Office", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy,
			100, 1, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Social,
			1);

		// bathroom
		_lb.SetRoom("Bathroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Easy,
			100,1,2,0,0,0,
			Location.Room.PrivacyLevels.PublicRoom,Location.Room.Purposes.Hygiene,
			1);
			
		  // loading dock
		_lb.SetRoom("Loading dock", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy, 
			75,1,2,0,0,1,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Storage,
			1);
	}
}
