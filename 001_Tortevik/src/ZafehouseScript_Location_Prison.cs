using Tortevik;
using static Tortevik.LocationManager;

public class ZafehouseScript_Location_Prison {

	public static void AddLocationBuilder(
		ref LocationManager.Builder _lb
	) {

		_lb.SetName("Prison");
		_lb.SetZone(Location.ZoningTypes.GovernmentalLaw);
		_lb.SetIcon("icon_prison");

		_lb.SetEntrances(
			entranceCount: 1,
			exitCount: 1,
			entranceSize: Location.Entry.EntrySizes.Large,
			exitSize: Location.Entry.EntrySizes.Medium,
			breachSize: Location.Entry.EntrySizes.Medium,
			entranceAccessibility: Location.Entry.EntryAccessibilities.VeryEasy,
			exitAccessibility: Location.Entry.EntryAccessibilities.VeryEasy,
			breachAccessibility: Location.Entry.EntryAccessibilities.VeryEasy
		);

		// ROOM 1
		_lb.SetRoom(
			name: "Visiting area",
			size: Location.Room.RoomSizes.Large,
			accessibility: Location.Room.RoomAccessibilities.Easy,
			discoveryChance: 100,
			maxSurvivors: 2,
			minSpawnZombies: 4,
			maxSpawnZombies: 2,
			minSpawnZombiesAfterGroupAttack: 8,
			maxSpawnZombiesAfterGroupAttack: 0,
			privacyLevel: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Social,
			itemSetCount: 1
		);
		// ROOM 2
		_lb.SetRoom(
			name: "Office",
			size: Location.Room.RoomSizes.Small,
			accessibility: Location.Room.RoomAccessibilities.Moderate,
			discoveryChance: 100,
			maxSurvivors: 1,
			minSpawnZombies: 2,
			maxSpawnZombies: 0,
			minSpawnZombiesAfterGroupAttack: 0,
			maxSpawnZombiesAfterGroupAttack: 1,
			privacyLevel: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Work,
			itemSetCount: 1
		);
		// ROOM 3
		_lb.SetRoom(
			name: "Cell block",
			size: Location.Room.RoomSizes.Medium,
			accessibility: Location.Room.RoomAccessibilities.Hard,
			discoveryChance: 100,
			maxSurvivors: 1,
			minSpawnZombies: 1,
			maxSpawnZombies: 0,
			minSpawnZombiesAfterGroupAttack: 0,
			maxSpawnZombiesAfterGroupAttack: 0,
			privacyLevel: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Sleep,
			itemSetCount: GameManager.Random.Next(4, 8)
		);

		// ROOM 4
		_lb.SetRoom(
			name: "Armory",
			size: Location.Room.RoomSizes.Large,
			accessibility: Location.Room.RoomAccessibilities.Hard,
			discoveryChance: 100,
			maxSurvivors: 1,
			minSpawnZombies: 1,
			maxSpawnZombies: 0,
			minSpawnZombiesAfterGroupAttack: 0,
			maxSpawnZombiesAfterGroupAttack: 0,
			privacyLevel: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Storage,
			itemSetCount: GameManager.Random.Next(2, 4)
		);

	}

}
