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
 * Location: Warehouse
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_Location_Warehouse 
{

	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
		_lb.SetName("Warehouse");
		_lb.SetZone(Location.ZoningTypes.ZoneCommercial);
		_lb.SetZombies(3, 6);
		_lb.SetIcon("icon_warehouse");

		_lb.SetEntrances(4, 8,
			Location.Entry.EntrySizes.Standard,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntrySizes.Tiny,
			Location.Entry.EntryAccessibilities.Normal,
			Location.Entry.EntryAccessibilities.Hidden,
			Location.Entry.EntryAccessibilities.SlightlyObstructed);

		// the main room
		_lb.SetRoom("Main storeroom", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.Normal,
			100, 4, 6, 8, 12, 4,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.Storage,
			1);

		// internal storeroom
		_lb.SetRoom("Storeroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Locked,
			100, 2, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.SemiPrivate, Location.Room.Purposes.Storage,
			GameManager.Random.Next(2, 4));

		// office
		_lb.SetRoom("Office", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.SlightlyObstructed,
			100, 1, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.LivingArea,
			1);

		// bathroom
		_lb.SetRoom("Bathroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Normal,
			100,1,2,0,0,0,
			Location.Room.PrivacyLevels.Open,Location.Room.Purposes.Bathroom,
			1);
			
		  // loading dock
		_lb.SetRoom("Loading dock", Location.Room.RoomSizes.Standard, Location.Room.RoomAccessibilities.Normal, 
			75,1,2,0,0,1,
			Location.Room.PrivacyLevels.Open, Location.Room.Purposes.Storage,
			1);
	}
}
