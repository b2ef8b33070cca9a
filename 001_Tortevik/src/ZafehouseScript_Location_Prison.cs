/*
 * Describes the prison location to the LocationManager.Builder passed by reference: name, zone and
 * icon, exactly one entrance, then four room kinds. The visiting area and office appear once each.
 * The cell block and armory counts come from GameManager.Random, drawn each time this method runs.
 */
using Tortevik;
using static Tortevik.LocationManager;

public class ZafehouseScript_Location_Prison {

	/// <summary>
	/// Returns nothing; every setting is applied as a side effect on the builder, in the order the
	/// calls appear.
	/// </summary>
	public static void AddLocationBuilder(
		ref LocationManager.Builder _lb
	) {

		_lb.SetName("Prison");
		_lb.SetZone(Location.ZoningTypes.GovernmentalLaw);
		_lb.SetIcon("icon_prison");

		// The minimum and maximum are both 1, so the prison always has a single entrance. All
		// three access values are VeryEasy, so only its size varies: Large for the common pick,
		// Medium for the others.
		_lb.SetEntrances(
			minEntrances: 1,
			maxEntrances: 1,
			sizeCommon: Location.Entry.EntrySizes.Large,
			sizeUncommon: Location.Entry.EntrySizes.Medium,
			sizeRare: Location.Entry.EntrySizes.Medium,
			accessCommon: Location.Entry.EntryAccessibilities.VeryEasy,
			accessUncommon: Location.Entry.EntryAccessibilities.VeryEasy,
			accessRare: Location.Entry.EntryAccessibilities.VeryEasy
		);

		// ROOM 1
		_lb.SetRoom(
			name: "Visiting area",
			size: Location.Room.RoomSizes.Large,
			access: Location.Room.RoomAccessibilities.Easy,
			appearChance: 100,
			minDoors: 2,
			maxDoors: 4,
			minWindows: 2,
			maxWindows: 8,
			assignEntrance: 0,
			privacy: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Social,
			count: 1
		);
		// ROOM 2
		_lb.SetRoom(
			name: "Office",
			size: Location.Room.RoomSizes.Small,
			access: Location.Room.RoomAccessibilities.Moderate,
			appearChance: 100,
			minDoors: 1,
			maxDoors: 2,
			minWindows: 0,
			maxWindows: 0,
			assignEntrance: 1,
			privacy: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Work,
			count: 1
		);
		// ROOM 3
		_lb.SetRoom(
			name: "Cell block",
			size: Location.Room.RoomSizes.Medium,
			access: Location.Room.RoomAccessibilities.Hard,
			appearChance: 100,
			minDoors: 1,
			maxDoors: 1,
			minWindows: 0,
			maxWindows: 0,
			assignEntrance: 0,
			privacy: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Sleep,
			count: GameManager.Random.Next(4, 8)
		);

		// ROOM 4
		_lb.SetRoom(
			name: "Armory",
			size: Location.Room.RoomSizes.Large,
			access: Location.Room.RoomAccessibilities.Hard,
			appearChance: 100,
			minDoors: 1,
			maxDoors: 1,
			minWindows: 0,
			maxWindows: 0,
			assignEntrance: 0,
			privacy: Location.Room.PrivacyLevels.PrivateRoom,
			purpose: Location.Room.Purposes.Storage,
			count: GameManager.Random.Next(2, 4)
		);

	}

}
