//#################################################################
// ADD A NEW LOCATION CALLED A MUSEUM TO THE GAME
//#################################################################



public class ZafehouseScript_Location_Museum
{
/// <summary>
/// Fills the location builder passed by reference with the museum's name, zone, location-wide
/// zombie range, icon and entrances. It then adds fourteen named rooms, each with a count of 1, so
/// every museum gets exactly one of each room.
/// </summary>
public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
{
	_lb.SetName("Museum");
    _lb.SetZone(Tortevik.LocationManager.Location.ZoningTypes.CivicEducation);
    
	// This 8 to 16 range is set for the whole location, separately from the zombie min and max
	// given to each SetRoom call below.
	_lb.SetZombies(8, 16);
    _lb.SetIcon("icon_museum");
   
    
    // Sets 2 to 4 entrances. The arguments follow the inline comments: three entry sizes (Small,
    // Medium, Small), then three accessibilities (Moderate, Easy, VeryEasy).
    _lb.SetEntrances(
+2, +4, // how many entrances minmax
              Tortevik.LocationManager.Location.Entry.EntrySizes.Small,
             Tortevik.LocationManager.Location.Entry.EntrySizes.Medium,   // min and max entry sizes
             Tortevik.LocationManager.Location.Entry.EntrySizes.Small,
            Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Moderate,
        Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Easy,  // entry accessibility
                 Tortevik.LocationManager.Location.Entry.EntryAccessibilities.VeryEasy );
    
 //name,size,access,contam,minhostile,maxhostile,minnoise,maxnoise,ME,secuirty,purpose,count   
    
    _lb.SetRoom("Main lobby",
        Tortevik.LocationManager.Location.Room.RoomSizes.Small,   // size 
        Tortevik.LocationManager.Location.Room.RoomAccessibilities.VeryEasy,     // access
        100,                                            //contamination
        2, 8,                                               // zombie count min max
        3, 6,                                           // noise level
        2,                                              // management effectiveness
        Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,   // security
        Tortevik.LocationManager.Location.Room.Purposes.Work,                 // first use
        +1);          

    
    // The rooms from here on use the same positional order as the commented lobby call: name,
    // size, access, contamination, zombie min and max, noise min and max, management
    // effectiveness, privacy, purpose, count. The office always has exactly 2 zombies and zero
    // management effectiveness.
    _lb.SetRoom("Office",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 
+2, +2, 
+2, +6,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
+1);

    // The storeroom has Hard access and zero noise, and it uses Shopfloor as its purpose.
    _lb.SetRoom("Storeroom",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 
+1, +1, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);

     // The computer room has contamination 60, below the 100 used by most rooms.
     _lb.SetRoom("Computer room",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 60, 
+1, +1, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
+1);

    // The cafe is the only museum room with the Sleep purpose. It also has the second-lowest
    // contamination (30) and fixed values of 2 for both zombies and noise.
    _lb.SetRoom("Cafe",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 30, 
+2, +2, 
+2, +2,
+1, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Sleep, 
+1);

    // Both bathrooms use the Work purpose and differ only in access and privacy. This main
    // bathroom is PublicRoom with Easy access.
    _lb.SetRoom("Main bathroom",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
+1);
    
     // The staff bathroom is PrivateRoom with Moderate access.
     _lb.SetRoom("Staff bathroom",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Work, 
+1);
    
    // The archives are one of only two Medium-sized rooms and combine Hard access with the
    // Shopfloor purpose.
    _lb.SetRoom("Archives",
Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
            
    // The exhibit rooms all share Easy access, PrivateRoom privacy, the Shopfloor purpose and 1 to
    // 2 zombies. They differ mainly in contamination.
    _lb.SetRoom("Local History exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 80, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
    _lb.SetRoom("14th Century Warfare exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 80, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
    _lb.SetRoom("Dark Ages exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 80, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
             
    // This exhibit's contamination of 5 is the lowest in the museum.
    _lb.SetRoom("Biblical History exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 5, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    // The Ancient Mediterranean exhibit is the only Medium-sized exhibit, and its contamination of
    // 100 is the highest among the exhibits.
    _lb.SetRoom("Ancient Mediterranean exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
    
        // The History of Science exhibit is the last room added, with contamination 20.
        _lb.SetRoom("History of Science exhibit",
Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Easy, 20, 
+1, +2, 
+0, +0,
+0, 
Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom,
Tortevik.LocationManager.Location.Room.Purposes.Shopfloor, 
+1);
				
}
}
