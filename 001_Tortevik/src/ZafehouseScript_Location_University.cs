using System;
using Tortevik;
using Tortevik.ItemManager;
using Tortevik.LocationManager;
using Tortevik.SurvivorManager;
using Tortevik.ZombieManager; 
using Tortevik.AudioManager;
using Tortevik.ScriptManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Location: University
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_Location_University 
{

	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
		_lb.SetName("University");
		_lb.SetZone(Location.ZoningTypes.ZoneCollege);
		_lb.SetZombies(15, 25);
		_lb.SetIcon("icon_university");

		_lb.SetEntrances(10, 20,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntrySizes.Standard,
			Location.Entry.EntrySizes.Tiny,
			Location.Entry.EntryAccessibilities.Open,
			Location.Entry.EntryAccessibilities.Locked,
			Location.Entry.EntryAccessibilities.SlightlyObstructed);
		
		// the classrooms
		_lb.SetRoom("Lecture hall", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.SlightlyObstructed,
			100, 2, 4, 4,	8, 1,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.LivingArea,
			GameManager.Random.Next(1, 5));
		
		// bathroom
		_lb.SetRoom("Bathroom", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Normal,
			100, 1, 1, 0, 1, 0,
			Location.Room.PrivacyLevels.SemiPrivate, Location.Room.Purposes.Bathroom,
			GameManager.Random.Next(1, 3));
		
		// lab
		_lb.SetRoom("Laboratory", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.Obstructed,
			100, 2, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.SemiPrivate, Location.Room.Purposes.Storage,
			GameManager.Random.Next(2, 4));
		
		// storeroom
		_lb.SetRoom("Storeroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Locked,
			100, 1, 1, 0, 0, 0,
			Location.Room.PrivacyLevels.SemiPrivate, Location.Room.Purposes.Storage,
			1);

		// sickbay
		_lb.SetRoom("Sick bay", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.SlightlyObstructed,
			100, 1, 1, 0, 0, 0,
			Location.Room.PrivacyLevels.SemiPrivate, Location.Room.Purposes.Clinic,
			1);

		// cafeteria
		_lb.SetRoom("Cafeteria", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.Normal,
			100, 4, 6, 4, 12, 2,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.Food,
			1);

		// office
		_lb.SetRoom("Office", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Locked,
			100, 1, 2, 4, 6, 1,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.LivingArea,
			1);
	
		// library
		_lb.SetRoom("Library", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.Locked,
			100, 2, 4, 4, 6, 1,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.Storage,
			1);
	}
}
