//#################################################################
// ADD A NEW LOCATION CALLED A SCHOOL TO THE GAME
//#################################################################

using System;


public class ZafehouseScript_Location_School
{
/// <summary>
/// Sets up the school in the same order as the museum builder but with more zombies (15 to 25) and
/// more entrances (6 to 12). Nine room types are added. Classroom and bathroom counts are drawn at
/// random when this method runs; every other room is added once.
/// </summary>
public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
{
	_lb.SetName("School");
    _lb.SetZone(Tortevik.LocationManager.Location.ZoningTypes.CivicEducation);
    
	_lb.SetZombies(15, 25);
    _lb.SetIcon("icon_school");
   
    
    // The entrance accessibilities are VeryHard, Hard and Moderate, harder than the museum's
    // Moderate, Easy and VeryEasy.
    _lb.SetEntrances(
+6, +12, // how many entrances minmax
              Tortevik.LocationManager.Location.Entry.EntrySizes.Small,
             Tortevik.LocationManager.Location.Entry.EntrySizes.Medium,   // min and max entry sizes
             Tortevik.LocationManager.Location.Entry.EntrySizes.Small,
            Tortevik.LocationManager.Location.Entry.EntryAccessibilities.VeryHard,
        Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Hard,  // entry accessibility
                 Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Moderate );
    
 //name,size,access,contam,minhostile,maxhostile,minnoise,maxnoise,ME,secuirty,purpose,count   
    
    _lb.SetRoom("Classroom",
        Tortevik.LocationManager.Location.Room.RoomSizes.Medium,   // size 
        Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate,     // access
        100,                                            //contamination
        2, 2,                                               // zombie count min max
        4, 10,                                           // noise level
        1,                                              // management effectiveness
        Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,   // security
        Tortevik.LocationManager.Location.Room.Purposes.Work,                 // first use
        Tortevik.GameManager.Random.Next(2, 5));          // count (2-4)

    
    // The bathroom count is drawn from Random.Next(1, 3) and passed to SetRoom as a plain number.
    _lb.SetRoom("Bathroom",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 
+1, +1, 
+0, +1,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
Tortevik.GameManager.Random.Next(1, 3));

    
    // The gymnasium has the widest zombie (4 to 6) and noise (6 to 12) ranges of any school room,
    // and management effectiveness 2.
    _lb.SetRoom("Gymnasium",
Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 
+4, +6, 
+6, +12,
+2, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
      
    _lb.SetRoom("Storeroom",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 
+1, +1, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
    
    // The sick bay is the only room in either location with the Treat purpose.
    _lb.SetRoom("Sick bay",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 
+1, +1, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Treat, 
+1);
    
    // The cafeteria has the Sleep purpose, like the museum cafe, with 4 to 6 zombies and noise
    // from 4 to 12.
    _lb.SetRoom("Cafeteria",
Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 
+4, +6, 
+4, +12,
+2, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Sleep, 
+1);
    
        
    // The office here is PublicRoom with management effectiveness 1, unlike the museum office's
    // PrivateRoom and 0.
    _lb.SetRoom("Office",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 
+1, +2, 
+4, +6,
+1, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
+1);
    
            
    // The library is Medium-sized and uses the Shopfloor purpose.
    _lb.SetRoom("Library",
Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 
+2, +4, 
+4, +6,
+1, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
    // The workshop is the only room with the Produce purpose, and it has Hard access and zero
    // management effectiveness.
    _lb.SetRoom("Workshop",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 
+2, +4, 
+4, +6,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Produce, 
+1);

    
		
}
}
