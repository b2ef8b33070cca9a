/// <summary>
/// Configures one location, named Bar and zoned commercial, by calling setters on the location
/// builder passed in by reference, so the caller's builder holds the result once the method
/// returns. The calls set two zombie figures, the icon key and the entrance settings, and then add
/// five rooms in this order: main bar, cellar, office, bathroom and kitchen. Nothing is returned or
/// validated here; every value goes straight to the builder.
/// </summary>
public class ZafehouseScript_Location_Bar
{
	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
        _lb.SetName("Bar");
        _lb.SetZone(Tortevik.LocationManager.Location.ZoningTypes.Commercial);
        _lb.SetZombies(4, 8);
		_lb.SetIcon("icon_bar");
		
		_lb.SetEntrances(1, 4, Tortevik.LocationManager.Location.Entry.EntrySizes.Small, Tortevik.LocationManager.Location.Entry.EntrySizes.Large, Tortevik.LocationManager.Location.Entry.EntrySizes.Medium, Tortevik.LocationManager.Location.Entry.EntryAccessibilities.Hard, Tortevik.LocationManager.Location.Entry.EntryAccessibilities.VeryHard, Tortevik.LocationManager.Location.Entry.EntryAccessibilities.VeryEasy);
		
        // Each room gets one SetRoom call with size, accessibility, privacy and purpose enums plus
        // numeric arguments passed through unchanged; the main bar is the only public room.
        _lb.SetRoom("Main bar", Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.VeryEasy, 100, 1, 2, 2, 6, 2, Tortevik.LocationManager.Location.Room.PrivacyLevels.PublicRoom, Tortevik.LocationManager.Location.Room.Purposes.Social, 1); 
        // Unlike the other rooms, the cellar's final argument comes from the game's random source,
        // so it is drawn anew each time this builder method runs.
        _lb.SetRoom("Cellar", Tortevik.LocationManager.Location.Room.RoomSizes.Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 2, 2, 0, 0, 1, Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom, Tortevik.LocationManager.Location.Room.Purposes.Eat, Tortevik.GameManager.Random.Next(1, 2));
		_lb.SetRoom("Office", Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Hard, 100, 1, 2, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom, Tortevik.LocationManager.Location.Room.Purposes.Social, 1);
		_lb.SetRoom("Bathroom", Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 1, 1, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom, Tortevik.LocationManager.Location.Room.Purposes.Hygiene, 1);
		_lb.SetRoom("Kitchen", Tortevik.LocationManager.Location.Room.RoomSizes.Small, Tortevik.LocationManager.Location.Room.RoomAccessibilities.Moderate, 100, 1, 1, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels.PrivateRoom, Tortevik.LocationManager.Location.Room.Purposes.Eat, 1);
		
	}
}
