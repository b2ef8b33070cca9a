using System;
using Tortevik;
 
 public class ZafehouseScript_Location_Church
 {
	 #region external variables
 	 //add variable declarations for use outside of this file here
	 //these are specific to _this_ script, and shouldn't be used outside of these
	 //unless you want to risk breaking stuff
	 #endregion
	 
	 #region initialisation
     public static void AddLocationBuilder(ref LocationManager.Builder _lb)
     {
		_lb.SetName("Church");	
		_lb.SetZone(Tortevik.LocationManager.Location.ZoningTypes.CivicWorship);
		_lb.SetZombies(15, 25);
		_lb.SetIcon("icon_church");
		
		_lb.SetEntrances(2, 3, Tortevik.LocationManager.Location.Entry.EntrySizes.Large, 
				Tortevik.LocationManager.Location.Entry.EntrySizes.Small, 
				Tortevik.LocationManager.Location.Entry.EntrySizes.Medium, 

				Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Hard, 
				Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Easy,
				Tortevik.LocationManager.Location.Entry.EntryAccessibilities.VeryHard);

		_lb.SetRoom("Main hall",
				// room size
				Tortevik.LocationManager.Location.Room.RoomSizes.Large,

				// room access
				Tortevik.LocationManager.Location.Room.RoomAccessibilities.VeryHard,

				// % chance of this room being zombie free
				100,

				// min rooms of this type
				2,

				// max rooms of this type
				4,

				// rooms per car (this is copied by road up or down if bigger or smaller but always occurs once)
				// leave this to 2 unless the room is uber uber common
				2,

				// max windows
				8,

				// windows like this
				0,

				// privacy level
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,

				// purpose of the room
				Tortevik.LocationManager.Location.Room.Purposes.Work,

				// internal weight - set this to 1 for recursion loops of the set
				 1);

		_lb.SetRoom("Antechamber",
				// room size
				Tortevik.LocationManager.Location.Room.RoomSizes.Small,

				// room access
				Tortevik.LocationManager.Location.Room.RoomAccessibilities.VeryHard,

				// % chance of this room being zombie free
				100,

				// min rooms of this type
				2,

				// max rooms of this type
				4,

				// rooms per car (this is copied by road up or down if bigger or smaller but always occurs once)
				// leave this to 2 unless the room is uber uber common
				2,

				// max windows
				8,

				// windows like this
				0,

				// privacy level
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,

				// purpose of the room
				Tortevik.LocationManager.Location.Room.Purposes.Work,

				// internal weight - set this to 1 for recursion loops of the set
				 2);

		_lb.SetRoom("Office",
				Tortevik.LocationManager.Location.Room.RoomSizes.Small,
				Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard,
				100,
				1,
				2,
				0,
				0,
				1,
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
				Tortevik.LocationManager.Location.Room.Purposes.Social,
				1);

		_lb.SetRoom("Bathroom",
				Tortevik.LocationManager.Location.Room.RoomSizes.Small,
				Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy,
				100,
				1,
				1,
				0,
				0,
				0,
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
				Tortevik.LocationManager.Location.Room.Purposes.Hygiene,
				1);
		
		_lb.SetRoom("Storeroom",
				Tortevik.LocationManager.Location.Room.RoomSizes.Small,
				Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy,
				100,
				1,
				1,
				0,
				0,
				0,
				Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
				Tortevik.LocationManager.Location.Room.Purposes.Produce,
				Tortevik.GameManager.Random.Next(1,2));


     }
	 #endregion
	 
	 #region global callers
	 #endregion
 }
