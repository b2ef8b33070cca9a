public class ZafehouseScript_Location_Bar
{
	public static void AddLocationBuilder(ref Tortevik.LocationManager.Builder _lb)
	{
        _lb.SetName("Bar");
        _lb.SetZone(Tortevik.LocationManager.Location.ZoningTypes._MilitaryAndMedical);
        _lb.SetZombies(4, 8);
		_lb.SetIcon("icon_bar");
		
		_lb.SetEntrances(1, 4, Tortevik.LocationManager.Location.Entry.EntrySizes._Small, Tortevik.LocationManager.Location.Entry.EntrySizes._Large, Tortevik.LocationManager.Location.Entry.EntrySizes._Medium, Tortevik.LocationManager.Location.Entry.EntryAccessibilities._Concealed, Tortevik.LocationManager.Location.Entry.EntryAccessibilities._Hidden, Tortevik.LocationManager.Location.Entry.EntryAccessibilities._Obvious);
		
        _lb.SetRoom("Main bar", Tortevik.LocationManager.Location.Room.RoomSizes._Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities._Obvious, 100, 1, 2, 2, 6, 2, Tortevik.LocationManager.Location.Room.PrivacyLevels._CommunityVisible, Tortevik.LocationManager.Location.Room.Purposes._Social, 1); 
        _lb.SetRoom("Cellar", Tortevik.LocationManager.Location.Room.RoomSizes._Medium, Tortevik.LocationManager.Location.Room.RoomAccessibilities._Hidden, 100, 2, 2, 0, 0, 1, Tortevik.LocationManager.Location.Room.PrivacyLevels._GroupVisible, Tortevik.LocationManager.Location.Room.Purposes._Food, Tortevik.GameManager.Random.Next(1, 2));
		_lb.SetRoom("Office", Tortevik.LocationManager.Location.Room.RoomSizes._Tiny, Tortevik.LocationManager.Location.Room.RoomAccessibilities._Hidden, 100, 1, 2, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels._GroupVisible, Tortevik.LocationManager.Location.Room.Purposes._Recreational, 1);
		_lb.SetRoom("Bathroom", Tortevik.LocationManager.Location.Room.RoomSizes._Tiny, Tortevik.LocationManager.Location.Room.RoomAccessibilities._Concealed, 100, 1, 1, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels._GroupVisible, Tortevik.LocationManager.Location.Room.Purposes._Recreational_WC, 1);
		_lb.SetRoom("Kitchen", Tortevik.LocationManager.Location.Room.RoomSizes._Tiny, Tortevik.LocationManager.Location.Room.RoomAccessibilities._Concealed, 100, 1, 1, 0, 0, 0, Tortevik.LocationManager.Location.Room.PrivacyLevels._GroupVisible, Tortevik.LocationManager.Location.Room.Purposes._Food_PrepareFood, 1);
		
	}
}
