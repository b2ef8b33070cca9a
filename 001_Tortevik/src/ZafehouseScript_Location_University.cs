/*
 * Describes the university location template by configuring a location builder passed by
 * reference: name, civic education zone, zombie figures, icon and entrances, then eight rooms
 * added in order with SetRoom. Most rooms pass a fixed final argument of 1. The lecture hall,
 * bathroom and laboratory draw theirs from GameManager.Random each time the builder runs, so two
 * universities built from it can differ.
 */
using System;
using Tortevik;
using static Tortevik.LocationManager;

// This script was last edited with the ZafehouseScriptEditor (v1.2): maybe don't edit it here

/* -----------------------------------------------------------------------------
 * Location: University
 * -----------------------------------------------------------------------------
 */

public class ZafehouseScript_Location_University 
{

	/// <summary>
	/// Works only through calls on the caller's builder and returns nothing; the only game state it
	/// reads is GameManager.Random.
	/// </summary>
	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
		_lb.SetName("University");
		_lb.SetZone(Location.ZoningTypes.CivicEducation);
		// The zombie figures 15 and 25 are well above the warehouse's 3 and 6.
		_lb.SetZombies(15, 25);
		_lb.SetIcon("icon_university");

		// The entrance figures 10 and 20 come first, then three entry sizes, then three
		// accessibilities that range here from VeryEasy to Hard.
		_lb.SetEntrances(10, 20,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntrySizes.Medium,
			Location.Entry.EntrySizes.Small,
			Location.Entry.EntryAccessibilities.VeryEasy,
			Location.Entry.EntryAccessibilities.Hard,
			Location.Entry.EntryAccessibilities.Moderate);
		
		// the classrooms
		_lb.SetRoom("Lecture hall", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy,
			100, 2, 4, 4,	8, 1,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Social,
			GameManager.Random.Next(1, 5));
		
		// bathroom
		_lb.SetRoom("Bathroom", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy,
			100, 1, 1, 0, 1, 0,
			Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Hygiene,
			GameManager.Random.Next(1, 3));
		
		// lab
		_lb.SetRoom("Laboratory", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Moderate,
			100, 2, 2, 0, 0, 0,
			Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage,
			GameManager.Random.Next(2, 4));
		
		// storeroom
		_lb.SetRoom("Storeroom", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Hard,
			100, 1, 1, 0, 0, 0,
			Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Storage,
			1);

		// sickbay
		_lb.SetRoom("Sick bay", Location.Room.RoomSizes.Small, Location.Room.RoomAccessibilities.Easy,
			100, 1, 1, 0, 0, 0,
			Location.Room.PrivacyLevels.PrivateRoom, Location.Room.Purposes.Treat,
			1);

		// cafeteria
		_lb.SetRoom("Cafeteria", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Easy,
			100, 4, 6, 4, 12, 2,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Eat,
			1);

		// office
		_lb.SetRoom("Office", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Hard,
			100, 1, 2, 4, 6, 1,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Social,
			1);
	
		// library
		_lb.SetRoom("Library", Location.Room.RoomSizes.Medium, Location.Room.RoomAccessibilities.Hard,
			100, 2, 4, 4, 6, 1,
			Location.Room.PrivacyLevels.PublicRoom, Location.Room.Purposes.Storage,
			1);
	}
}
