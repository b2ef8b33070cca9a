/*
 * Supplies the game's hook handlers for survivor recruitment, debug key combinations, starting
 * items and town layout, plus helpers that group battle results by room and by survivor.
 * ConfigureEventHooks subscribes the private handlers to manager events. The recruitment handlers
 * share state through each new survivor's CustomValues: the items handler stores "items_carried",
 * and the accept and reject handlers read it back together with "found_location", "discoverers",
 * "attracted" and the optional "starting_injury". Both the accept and reject paths write a photo
 * diary entry, then a text entry at the found location, and take the survivor out of SurvivorPool.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Extensions;

using Tortevik;

using Room = Tortevik.LocationManager.Location.Room;
using BattleResult = Tortevik.BattleManager.BattleResult;
using BattleNarrativeParser = Tortevik.BattleManager.BattleNarrativeParser;
using Survivor = Tortevik.SurvivorManager.Survivor;
using SurvivorCollection = Tortevik.SurvivorManager.SurvivorCollection;
using Location = Tortevik.LocationManager.Location;
using Item = Tortevik.ItemManager.Item;
using ItemCollection = Tortevik.ItemManager.ItemCollection;
using static Tortevik.ItemManager;
using TownBuilder = Tortevik.MapManager.TownBuilder;

public partial class CoreFunctions
{
	private enum preparations { none, minimal, prepared, breaching }

	/// <summary>
	/// Maps every room in battle_rooms to its killing-blow text from
	/// ZombieKillingBlowsInARoomToString. A room whose text is null still gets a key with a null
	/// value, so callers can index any battle room without a missing-key error. If a room appears
	/// twice, the ContainsKey guard stops a duplicate Add, and a later non-null string overwrites
	/// an earlier one.
	/// </summary>
	private static Dictionary<Room, string> ZombieKillingBlowsStringsPerRoom(BattleResult br, BattleNarrativeParser bnr, Tortevik.GameManager.Collections.ScoreCollection<Room> battle_rooms, SurvivorCollection s_s)
	{
		Dictionary<Room, string> dictionary = new Dictionary<Room, string>();
		foreach (Room room in battle_rooms)
		{
			if (!dictionary.ContainsKey(room))
			{
				dictionary.Add(room, null);
			}
			string value = ZombieKillingBlowsInARoomToString(br, bnr, room, s_s);
			if (value != null)
			{
				dictionary[room] = value;
			}
		}
		return dictionary;
	}
	/// <summary>
	/// Builds one entry per survivor in s_s, keyed by survivor, holding the blows that
	/// ListKillingZombieBlowsBySurvivor returns for them. A survivor listed twice just has its
	/// entry reassigned.
	/// </summary>
	private static Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>> GetSurvivorKillingBlowDict(BattleNarrativeParser bnr, SurvivorCollection s_s)
	{
		Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>> dictionary = new Dictionary<Survivor, List<BattleNarrativeParser.KillingBlow>>();
		foreach (Survivor survivor in s_s)
		{
			dictionary[survivor] = bnr.ListKillingZombieBlowsBySurvivor(survivor);
		}
		return dictionary;
	}
	/// <summary>
	/// Copies each survivor's recorded movement paths out of the battle result into a per-survivor
	/// list, one inner room list per movement. The loc argument is not read. A survivor listed
	/// twice in s_s has its paths appended a second time, because the list is created only once and
	/// never cleared.
	/// </summary>
	private static Dictionary<Survivor, List<List<Room>>> GetSurvivorMovementsByRoom(BattleResult br, SurvivorCollection s_s, Location loc)
	{
		Dictionary<Survivor, List<List<Room>>> dictionary = new Dictionary<Survivor, List<List<Room>>>();
		foreach (Survivor survivor in s_s)
		{
			if (!dictionary.ContainsKey(survivor))
			{
				dictionary[survivor] = new List<List<Room>>();
			}
			foreach (List<Room> current in br.SurvivorBattleResults[survivor].Survivor.BattleProperties.Movements)
			{
				dictionary[survivor].Add(current);
			}
		}
		return dictionary;
	}
	public static void Hook_OnGameStart()
	{
		GameStartHelpers.Initialise();
	}
	/// <summary>
	/// Each += adds another subscription, so calling this more than once makes every handler run
	/// once per call when its event fires.
	/// </summary>
	public static void ConfigureEventHooks()
	{
		ItemManager.OnPreItemJunking += new ItemManager.OnPreItemJunkingEventHandler(ItemManager_OnPreItemJunking);
		SurvivorManager.OnNewSurvivorRelationshipCreated += new SurvivorManager.OnNewSurvivorRelationshipCreatedEventHandler(SurvivorManager_OnNewSurvivorRelationshipCreated);
		SurvivorManager.OnNewSurvivorBiographyCreated += new SurvivorManager.OnNewSurvivorBiographyCreatedEventHandler(SurvivorManager_OnNewSurvivorBiographyCreated);
		SurvivorManager.OnNewSurvivorItemsCreated += new SurvivorManager.OnNewSurvivorItemsCreatedEventHandler(SurvivorManager_OnNewSurvivorItemsCreated);
		SurvivorManager.OnNewSurvivorAccepted += new SurvivorManager.OnNewSurvivorAcceptedEventHandler(SurvivorManager_OnNewSurvivorAccepted);
		SurvivorManager.OnNewSurvivorRejected += new SurvivorManager.OnNewSurvivorRejectedEventHandler(SurvivorManager_OnNewSurvivorRejected);
		InterfaceManager.OnInterfaceKeyDown += new InterfaceManager.OnInterfaceKeyDownEventHandler(InterfaceManager_OnInterfaceKeyDown);
		EventsManager.OnSimulationDisengagedTurnTick += new EventsManager.OnSimulationDisengagedTurnTickEventHandler(EventsManager_OnSimulationDisengagedTurnTick);
		EventsManager.OnSimulationDisengagedPreTurnTick += new EventsManager.OnSimulationDisengagedPreTurnTickEventHandler(EventsManager_OnSimulationDisengagedPreTurnTick);
		SurvivorManager.OnSurvivorDeath += new SurvivorManager.OnSurvivorDeathEventHandler(SurvivorManager_OnSurvivorDeath);
	}

	/// <summary>
	/// Writes a diary story for a turned-away survivor. The CustomValues keys are cast straight to
	/// their types, so a missing key or a value of the wrong type throws; only "starting_injury" is
	/// checked before it is read.
	/// </summary>
	private static void SurvivorManager_OnNewSurvivorRejected(Survivor newSurvivor)
	{
		Location location = (Location)newSurvivor.CustomValues["found_location"];
		Tortevik.SurvivorManager.SurvivorCollection survivorCollection = (Tortevik.SurvivorManager.SurvivorCollection)newSurvivor.CustomValues["discoverers"];
		bool flag = (bool)newSurvivor.CustomValues["attracted"];
		string text = null;
		if (newSurvivor.CustomValues.ContainsKey("starting_injury"))
		{
			text = (string)newSurvivor.CustomValues["starting_injury"];
		}
		// Only Food, Medicine and Weapon get a noun. For any other type text2 stays null, and
		// string.Concat renders null as an empty string.
		Tortevik.ItemManager.Item.GameItemTypes gameItemTypes = (Tortevik.ItemManager.Item.GameItemTypes)newSurvivor.CustomValues["items_carried"];
		string text2 = null;
		if (gameItemTypes == Item.GameItemTypes.Food)
		{
			text2 = "food";
		}
		else
		{
			if (gameItemTypes == Item.GameItemTypes.Medicine)
			{
				text2 = "medical supplies";
			}
			else
			{
				if (gameItemTypes == Item.GameItemTypes.Weapon)
				{
					text2 = "weapons";
				}
			}
		}
		StringBuilder stringBuilder = new StringBuilder();
		// An attracted survivor "approached" the group. Otherwise the story says the discoverers
		// found them, or uses a passive sentence when the discoverers collection is empty.
		if (flag)
		{
			stringBuilder.Append(string.Concat(new object[]
			{
				"A survivor - ",
				newSurvivor.FirstName,
				" ",
				newSurvivor.LastName,
				" - approached ",
				(survivorCollection.Count<Survivor>() > 0) ? (survivorCollection.ToString() + " at ") : " the ",
				location.Name.ToLower(),
				". "
			}));
		}
		else
		{
			if (survivorCollection.Count<Survivor>() > 0)
			{
				stringBuilder.Append(string.Concat(new object[]
				{
					survivorCollection.ToString(),
					" discovered another survivor - ",
					newSurvivor.FirstName,
					" ",
					newSurvivor.LastName,
					" - at the ",
					location.Name.ToLower(),
					". "
				}));
			}
			else
			{
				stringBuilder.Append(string.Concat(new object[]
				{
					"Another survivor - ",
					newSurvivor.FirstName,
					" ",
					newSurvivor.LastName,
					" - was discovered at the ",
					location.Name.ToLower(),
					". "
				}));
			}
		}
		// With no starting injury, the text stresses that a healthy survivor was still refused.
		// With an injury, the injury text is lowercased and given as the visible cause.
		if (text == null)
		{
			stringBuilder.Append(string.Concat(new string[]
			{
				"\n\nDespite being healthy and carrying some ",
				text2,
				", ",
				newSurvivor.HeShe().ToLower(),
				" was turned away. "
			}));
		}
		else
		{
			stringBuilder.Append(string.Concat(new string[]
			{
				"\n\n",
				newSurvivor.HeShe(),
				" was carrying some ",
				text2,
				", but looked like ",
				newSurvivor.HeShe().ToLower(),
				" had ",
				text.ToLower(),
				". "
			}));
			stringBuilder.Append(newSurvivor.HeShe() + " was turned away. ");
		}
		// Adds the living group's reaction to the refusal after the narrative sentences.
		stringBuilder.Append(GameState.Survivors.LivingSurvivors.GetNewSurvivorDeniedString(newSurvivor));
		DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(DX9Renderer.SlowCopyTexture(newSurvivor.RenderedSurvivorPortrait), location));
		DiaryManager.AddEntry(location, new string[]
		{
			stringBuilder.ToString()
		});
		// Takes the survivor out of the pool and records the name with PoolHelper as rejected.
		GameState.Survivors.SurvivorPool.Remove(newSurvivor);
		PoolHelper.AddRejectedSurvivor(newSurvivor.Name);
	}
	/// <summary>
	/// Writes the acceptance story, makes room if the group is full, adds the survivor and the
	/// offered items to the found location, and logs the result to the diary. The hasClue argument
	/// is not read here.
	/// </summary>
	private static void SurvivorManager_OnNewSurvivorAccepted(Survivor newSurvivor, ItemCollection items, bool hasClue)
	{
		Location location = (Location)newSurvivor.CustomValues["found_location"];
		Tortevik.SurvivorManager.SurvivorCollection survivorCollection = (Tortevik.SurvivorManager.SurvivorCollection)newSurvivor.CustomValues["discoverers"];
		bool flag = (bool)newSurvivor.CustomValues["attracted"];
		string text = null;
		if (newSurvivor.CustomValues.ContainsKey("starting_injury"))
		{
			text = (string)newSurvivor.CustomValues["starting_injury"];
		}
		Tortevik.ItemManager.Item.GameItemTypes gameItemTypes = (Tortevik.ItemManager.Item.GameItemTypes)newSurvivor.CustomValues["items_carried"];
		string text2 = null;
		if (gameItemTypes == Item.GameItemTypes.Food)
		{
			text2 = "food";
		}
		else
		{
			if (gameItemTypes == Item.GameItemTypes.Medicine)
			{
				text2 = "medical supplies";
			}
			else
			{
				if (gameItemTypes == Item.GameItemTypes.Weapon)
				{
					text2 = "weapons";
				}
			}
		}
		StringBuilder stringBuilder = new StringBuilder();
		if (flag)
		{
			stringBuilder.Append(string.Concat(new object[]
			{
				"A survivor - ",
				newSurvivor.FirstName,
				" ",
				newSurvivor.LastName,
				" - approached ",
				(survivorCollection.Count<Survivor>() > 0) ? (survivorCollection.ToString() + " at ") : " the ",
				location.Name.ToLower(),
				". "
			}));
		}
		else
		{
			if (survivorCollection.Count<Survivor>() > 0)
			{
				stringBuilder.Append(string.Concat(new object[]
				{
					survivorCollection.ToString(),
					" discovered another survivor - ",
					newSurvivor.FirstName,
					" ",
					newSurvivor.LastName,
					" - at the ",
					location.Name.ToLower(),
					". "
				}));
			}
			else
			{
				stringBuilder.Append(string.Concat(new object[]
				{
					"Another survivor - ",
					newSurvivor.FirstName,
					" ",
					newSurvivor.LastName,
					" - was discovered at the ",
					location.Name.ToLower(),
					". "
				}));
			}
		}
		if (text == null)
		{
			stringBuilder.Append(string.Concat(new string[]
			{
				"\n\n",
				newSurvivor.HeShe(),
				" was healthy, unbitten and carrying some ",
				text2,
				". "
			}));
		}
		else
		{
			stringBuilder.Append(string.Concat(new string[]
			{
				"\n\nAlthough ",
				newSurvivor.HeShe().ToLower(),
				" had ",
				text.ToLower(),
				", ",
				newSurvivor.HeShe().ToLower(),
				" was carrying some ",
				text2,
				". "
			}));
		}
		// These checks run after location.Name and newSurvivor's fields have already been read
		// above.
		if (location == null)
		{
			throw new Exception("Starting location is null");
		}
		if (newSurvivor == null)
		{
			throw new Exception("new survivor is null");
		}
		string text3 = null;
		// The count leaves out newSurvivor in case it is already in AllSurvivors. Example: if five
		// other survivors exist, one is removed before the new one is added, so the group goes
		// back to five others plus the newcomer.
		if (GameState.Survivors.AllSurvivors.Where((Survivor s) => s != newSurvivor).Count<Survivor>() == 5)
		{
			// The leaver is the first survivor in the ranking returned with the false argument.
			// The remaining-survivors collection leaves out both the leaver and the newcomer, so
			// the relationship text describes only those who stay.
			Survivor survivorToRemove = GameState.Survivors.AllSurvivors.GetSurvivorsRankedByPopularity(false).First<Survivor>();
			Tortevik.SurvivorManager.SurvivorCollection survivors = new Tortevik.SurvivorManager.SurvivorCollection(from Survivor s in GameState.Survivors.LivingSurvivors
			where s != survivorToRemove && s != newSurvivor
			select s);
			PoolHelper.AddRejectedSurvivor(survivorToRemove.Name);
			// The leaving text, including the relationship string, is built while survivorToRemove
			// still exists, before Delete(true) runs below. It is only appended after the join and
			// adjustment sentences, so the story reads join first, then departure.
			text3 = "\n\nThere was not enough room in the group so " + survivorToRemove.Name + " left. " + survivors.GetRelationshipStringOnSurvivorLeaving(survivorToRemove);
			survivorToRemove.Delete(true);
		}
		stringBuilder.Append("\n\n" + newSurvivor.HeShe() + " joined the group. ");
		// The survivor is added to the game before GetNewSurvivorAdjustmentString, so the
		// living-survivors collection it reads already holds the newcomer. The offered items then
		// go to the found location, not to a survivor.
		SurvivorManager.AddPoolSurvivorToGame(newSurvivor, location);
		stringBuilder.Append(GameState.Survivors.LivingSurvivors.GetNewSurvivorAdjustmentString(newSurvivor));
		foreach (Item current in items)
		{
			location.AddItem(current);
		}
		if (text3 != null)
		{
			stringBuilder.Append(text3);
		}
		GameState.Survivors.SurvivorPool.Remove(newSurvivor);
		DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(DX9Renderer.SlowCopyTexture(newSurvivor.RenderedSurvivorPortrait), location));
		DiaryManager.AddEntry(location, new string[]
		{
			stringBuilder.ToString()
		});
	}
	/// <summary>
	/// Fills the offered items, clears the clue flag, and records the primary type of the first
	/// offered item under "items_carried" for the accept and reject narratives. First&lt;Item&gt;()
	/// throws if GetNewSurvivorItemOffer added nothing to an empty collection.
	/// </summary>
	private static void SurvivorManager_OnNewSurvivorItemsCreated(Survivor newSurvivor, ref ItemCollection items, ref bool hasClue)
	{
		items.AddRange(SurvivorDescribers.GetNewSurvivorItemOffer());
		hasClue = false;
		newSurvivor.CustomValues.Add("items_carried", items.First<Item>().PrimaryItemType);
	}

	private static void SurvivorManager_OnNewSurvivorBiographyCreated(Survivor newSurvivor, ref string bio)
	{
		bio = SurvivorDescribers.GetBio(newSurvivor, false);
	}
	/// <summary>
	/// Sets the starting relationship score from the prejudice between the pair. A prejudice from
	/// the new survivor toward the other one draws from the lowest range, using the arguments 2 and
	/// 3. A prejudice that exists in the other direction uses 3 and 5. No prejudice uses 6 and 8,
	/// so prejudice always starts the relationship lower.
	/// </summary>
	private static void SurvivorManager_OnNewSurvivorRelationshipCreated(Survivor newSurvivor, Survivor otherSurvivor, ref float startingScore)
	{
		Survivor survivor = newSurvivor;
		Survivor survivor2 = otherSurvivor;
		if (SurvivorManager.PrejudicesExists(survivor, survivor2) && SurvivorManager.GetPrejudiceDirection(survivor, survivor2) == SurvivorManager.PrejudiceDirection.FirstToSecond)
		{
			startingScore = (float)GameManager.Random.Next(2, 3);
			return;
		}
		if (SurvivorManager.PrejudicesExists(survivor, survivor2))
		{
			startingScore = (float)GameManager.Random.Next(3, 5);
			return;
		}
		startingScore = (float)GameManager.Random.Next(6, 8);
	}

	private static void SurvivorManager_OnSurvivorDeath(Survivor survivor)
	{
	}
	/// <summary>
	/// Only writes a log line when the pre-tick event fires.
	/// </summary>
	private static void EventsManager_OnSimulationDisengagedPreTurnTick()
	{
		DebugManager.Log.Write("The OnSimulationDisengagedPreTurnTick event has been raised.", false);
	}

	/// <summary>
	/// Only writes a log line when the tick event fires.
	/// </summary>
	private static void EventsManager_OnSimulationDisengagedTurnTick()
	{
		DebugManager.Log.Write("The OnSimulationDisengagedTurnTick event has been raised.", false);
	}

	/// <summary>
	/// Maps debug key combinations to MagicDebug actions and confirms each one with a message box.
	/// The dictionary indexer throws if any tested key is missing from keys. The checks are
	/// separate ifs, so one press can trigger several actions.
	/// </summary>
	private static void InterfaceManager_OnInterfaceKeyDown(Dictionary<Keys, bool> keys)
	{
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.A])
		{
			MagicDebug.KillAllSurvivorsButOne();
			string text = "All but one survivor killed";
			MessageBox.Show(text);
		}
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.D1])
		{
			MagicDebug.KillFirstSurvivor();
			string text2 = "First survivor killed";
			MessageBox.Show(text2);
		}
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.D2])
		{
			MagicDebug.KillSecondSurvivor();
			string text3 = "Second survivor killed";
			MessageBox.Show(text3);
		}
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.D3])
		{
			MagicDebug.KillThirdSurvivor();
			string text4 = "Third survivor killed";
			MessageBox.Show(text4);
		}
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.D4])
		{
			MagicDebug.KillFourthSurvivor();
			string text5 = "Fourth survivor killed";
			MessageBox.Show(text5);
		}
		if (keys[Keys.Shift] && keys[Keys.K] && keys[Keys.D5])
		{
			MagicDebug.KillFifthSurvivor();
			string text6 = "Fifth survivor killed";
			MessageBox.Show(text6);
		}
		if (keys[Keys.Shift] && keys[Keys.D] && keys[Keys.A])
		{
			MagicDebug.DiscoverAllRescueItems();
			string text7 = "All rescue items discovered";
			MessageBox.Show(text7);
		}
		if (keys[Keys.Shift] && keys[Keys.C] && keys[Keys.R] && keys[Keys.F])
		{
			MagicDebug.CureRestFeedAll();
			string text8 = "All survivors fed, cured and rested";
			MessageBox.Show(text8);
		}
		if (keys[Keys.Shift] && keys[Keys.R] && keys[Keys.H])
		{
			MagicDebug.SetRelationshipsToMax();
			string text9 = "Relationships at a maximum";
			MessageBox.Show(text9);
		}
		if (keys[Keys.Shift] && keys[Keys.R] && keys[Keys.L])
		{
			MagicDebug.SetRelationshipsToZero();
			string text10 = "Relationships at zero";
			MessageBox.Show(text10);
		}
		if (keys[Keys.Shift] && keys[Keys.Z] && keys[Keys.A])
		{
			MagicDebug.NukeZombiesInAndAroundAllLocations();
			string text11 = "Zapped all zombies in and around all locations";
			MessageBox.Show(text11);
		}
		if (keys[Keys.Shift] && keys[Keys.Z] && keys[Keys.L])
		{
			MagicDebug.NukeZombiesInAndAroundLocation();
			string text12 = "Zapped all zombies in and around selected location";
			MessageBox.Show(text12);
		}
		if (keys[Keys.Shift] && keys[Keys.I] && keys[Keys.A])
		{
			MagicDebug.InstantArmoury();
			string text13 = "Instant armoury at location";
			MessageBox.Show(text13);
		}
		if (keys[Keys.Shift] && keys[Keys.I] && keys[Keys.W])
		{
			MagicDebug.InstantWorkshop();
			string text14 = "Instant workshop at location";
			MessageBox.Show(text14);
		}
		if (keys[Keys.Shift] && keys[Keys.I] && keys[Keys.H])
		{
			MagicDebug.InstantHospital();
			string text15 = "Instant hospital at location";
			MessageBox.Show(text15);
		}
		if (keys[Keys.Shift] && keys[Keys.I] && keys[Keys.P])
		{
			MagicDebug.InstantPantry();
			string text16 = "Instant pantry at location";
			MessageBox.Show(text16);
		}
		// Holding Shift+A+Z+H or Shift+A+Z+L also meets the Shift+Z+A check above, so the zombies
		// are zapped before these scatter new ones. In the same way, Shift+F+R is contained in
		// Shift+C+R+F, and Shift+F+L runs beside it when those keys overlap.
		if (keys[Keys.Shift] && keys[Keys.A] && keys[Keys.Z] && keys[Keys.H])
		{
			MagicDebug.ScatterFifteenZombiesOutsideSelectedLocation();
			string text17 = "Fifteen zombies scattered around selected location";
			MessageBox.Show(text17);
		}
		if (keys[Keys.Shift] && keys[Keys.A] && keys[Keys.Z] && keys[Keys.L])
		{
			MagicDebug.ScatterFiveZombiesOutsideSelectedLocation();
			string text18 = "Five zombies scattered around selected location";
			MessageBox.Show(text18);
		}
		if (keys[Keys.Shift] && keys[Keys.F] && keys[Keys.L])
		{
			MagicDebug.FortifySelectedLocation();
			string text19 = "Fortified location";
			MessageBox.Show(text19);
		}
		if (keys[Keys.Shift] && keys[Keys.S] && keys[Keys.H])
		{
			MagicDebug.MakeSuperheroes();
			string text20 = "Survivors are superheroes";
			MessageBox.Show(text20);
		}
		if (keys[Keys.Shift] && keys[Keys.F] && keys[Keys.R])
		{
			MagicDebug.ForceRescueInThreeHoursAtSelectedLocation();
			string text21 = "Force rescue in three hours at selected location";
			MessageBox.Show(text21);
		}
	}
	private static void ItemManager_OnPreItemJunking(Item gameItem, ref bool cancelJunking)
	{
	}

	/// <summary>
	/// Adds a handgun and a random 9mm round count to the current game mode's starting items.
	/// Rescue, Repair and Survive build the same pair; any other mode adds nothing. Both items are
	/// hidden, and the object returned by Clone is the one changed and added, not the one returned
	/// by the database lookup.
	/// </summary>
	public static void ConfigureStartingItems()
	{
		ItemCollection itemCollection = new ItemCollection();
		switch (GameManager.CurrentGameMode)
		{
		case GameManager.GameModes.Rescue:
		{
			Item item = ItemDatabase.GetItemWithName("Handgun");
			item = item.Clone(true);
			item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			Item item2 = ItemDatabase.GetItemWithName("9mm round");
			item2 = item2.Clone(true);
			item2.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			item2.Quantity = GameManager.Random.Next(6, 9);
			itemCollection.Add(item);
			itemCollection.Add(item2);
			break;
		}
		case GameManager.GameModes.Repair:
		{
			Item item3 = ItemDatabase.GetItemWithName("Handgun");
			item3 = item3.Clone(true);
			item3.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			Item item4 = ItemDatabase.GetItemWithName("9mm round");
			item4 = item4.Clone(true);
			item4.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			item4.Quantity = GameManager.Random.Next(6, 9);
			itemCollection.Add(item3);
			itemCollection.Add(item4);
			break;
		}
		case GameManager.GameModes.Survive:
		{
			Item item5 = ItemDatabase.GetItemWithName("Handgun");
			item5 = item5.Clone(true);
			item5.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			Item item6 = ItemDatabase.GetItemWithName("9mm round");
			item6 = item6.Clone(true);
			item6.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Hidden;
			item6.Quantity = GameManager.Random.Next(6, 9);
			itemCollection.Add(item5);
			itemCollection.Add(item6);
			break;
		}
		}
		// The ammo option scales only Ammunition items. "low" gives 0.5, "medium" 1.5 and "high"
		// 3, and any other non-default value keeps 1. The result is rounded up: 7 rounds at "low"
		// gives 3.5, which becomes 4, and 7 at "high" gives 21.
		if (GameManager.GameOptions.AmmoDistribution != "default")
		{
			float num = 1f;
			string ammoDistribution = GameManager.GameOptions.AmmoDistribution;
			switch (ammoDistribution)
			{
			case "low":
				num = 0.5f;
				break;
			case "medium":
				num = 1.5f;
				break;
			case "high":
				num = 3f;
				break;
			}
			foreach (Item current in itemCollection)
			{
				if (current.PrimaryItemType == Item.GameItemTypes.Ammunition)
				{
					current.Quantity = (int)System.Math.Ceiling((double)((float)current.Quantity * num));
				}
			}
		}
		// Appends to the mode's existing list rather than replacing it, so every call adds another
		// set of items.
		ItemManager.GameModeStartingItems[GameManager.CurrentGameMode].AddRange(itemCollection);
	}
	/// <summary>
	/// Adds two mandatory and eight primary location names, then three secondary names, each passed
	/// with a number (50, 25 and 25).
	/// </summary>
	public static void OverrideTownMapPopulator(ref TownBuilder townBuilder)
	{
		townBuilder.AddMandatoryLocation("PoliceStation");
		townBuilder.AddMandatoryLocation("Hospital");
		townBuilder.AddPrimaryLocation("School");
		townBuilder.AddPrimaryLocation("Bank");
		townBuilder.AddPrimaryLocation("Library");
		townBuilder.AddPrimaryLocation("Church");
		townBuilder.AddPrimaryLocation("University");
		townBuilder.AddPrimaryLocation("Hotel");
		townBuilder.AddPrimaryLocation("Diner");
		townBuilder.AddPrimaryLocation("Bar");
		townBuilder.AddSecondaryLocation("Store", 50);
		townBuilder.AddSecondaryLocation("Factory", 25);
		townBuilder.AddSecondaryLocation("Warehouse", 25);
	}
	/// <summary>
	/// Returns the inverse of the survivor's Dead flag.
	/// </summary>
	private static bool IsAlive(Survivor s)
	{
		return !s.Dead;
	}
}
