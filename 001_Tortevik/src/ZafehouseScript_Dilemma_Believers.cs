/*
 * Runs a one-off dilemma in which a group holding a church demands either a priest or a list of
 * items. Its state is shared through GameState.Globals keys prefixed "Believers_" and through the
 * static d_location and tracker fields. Initialise must run first to seed those keys and fetch the
 * tracker. Conditions then picks a church and builds the wanted-items list, and LongDescription
 * clears and barricades the church and writes the prompt. Each answer's ShortDescription decides
 * whether that option is offered, and its OnClick writes the diary outcome. The fight option runs
 * a shooting phase and then an impromptu battle simulation.
 */
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.EventsManager;
using static Tortevik.LocationManager;
using static Tortevik.ZombieManager;

using static Tortevik.GameManager;

using static Tortevik.ItemManager;
using static Tortevik.TaskManager;
using static Tortevik.BattleManager;
using static Tortevik.DiaryManager;
using static Tortevik.RescueItemManager;
using static Tortevik.AudioManager;


public class ZafehouseScript_Dilemma_Believers
{
	/// <summary>
	/// Church chosen for the dilemma. It is set by Conditions and then read by LongDescription, the
	/// answer handlers and ResolveCombat, so those rely on Conditions having run first.
	/// </summary>
	static Location d_location;
	/// <summary>
	/// Fetched in Initialise and used by every answer to record choices and battle data, so
	/// Initialise has to run before any of them.
	/// </summary>
	static DilemmaTracker tracker;
	/// <summary>
	/// Game modes in which Conditions goes on past its first check.
	/// </summary>
	static List<GameModes> gameModes = new List<GameModes>() { GameModes.Rescue };

	/// <summary>
	/// Writes a debug summary of the Globals state. The int casts need the arrival and departure
	/// keys to hold ints, which Initialise stores.
	/// </summary>
	public static void OutputDilemmaStatus()
	{
		EntryBuilder eb = new EntryBuilder();
		eb.AddString("--- Believers Status ---");
		eb.AddString("Location: " + (Location)GameState.Globals["Believers_Location"] ?? "Not set");
		eb.AddString("Arrival: " + (int)GameState.Globals["Believers_ArrivalDay"]);
		eb.AddString("Depart: " + (int)GameState.Globals["Believers_DepartureDay"]);
		eb.AddString("Items needed: " + GetShoppingListAsString() ?? "Not set");
		eb.WriteToDebugger();
	}
	
	/// <summary>
	/// Returns the option suffixes for this dilemma. The names match the
	/// Dilemma_BelieversAnswerN_ShortDescription and _OnClick method pairs below. It also resets
	/// every Believers_ global to a starting value.
	/// </summary>
	public static List<string> Dilemma_Believers_Initialise(ref Dilemma _d)
	{
		// The tracker is looked up by the dilemma's short description, so all of this dilemma's
		// answers record into the same tracker.
		tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

		//2. Set up your return options
		List<string> options = new List<string>();
		options.Add("BelieversAnswer");
		options.Add("BelieversAnswer2");
		options.Add("BelieversAnswer3");
		options.Add("BelieversAnswer4");

		// Declare and initialize variables here for the dilemma

		GameState.Globals["Believers_Completed"] = false;
		// Left null so that Conditions knows it still has to assign a church.
		GameState.Globals["Believers_Location"] = null;
		// Arrival is a random count of days after GameManager.StartDate, which is the same measure
		// Conditions compares against.
		GameState.Globals["Believers_ArrivalDay"] = Random.Next(0, RescueVariables.MaximumDay);
		// Departure is arrival plus a random extra span. For example, arrival 12 plus a draw of 3
		// gives departure 15, and Conditions then accepts elapsed days 12 through 15, because it
		// rejects only values below arrival or above departure.
		GameState.Globals["Believers_DepartureDay"] = (int)GameState.Globals["Believers_ArrivalDay"] + Random.Next(1, 5);
		// Counts how many times the prompt has been shown. GetResolutionIntro uses it to choose
		// between first-visit and return-visit wording.
		GameState.Globals["Believers_Visited"] = 0;

		// Null until SetShoppingList builds the name-to-count dictionary. GetShoppingListAsString
		// returns null while it is unset.
		GameState.Globals["Believers_ItemsNeeded"] = null;

		// Answer2 sets the left flag when the player walks away, and Conditions clears both flags
		// again on each evaluation.
		GameState.Globals["Believers_SurvivorsReturning"] = false;
		GameState.Globals["Believers_SurvivorsLeft"] = false;

		// Picture shown with the dilemma.
		_d.PhotoTexture = InterfaceManager.TextureAssets["believers_1_bible.jpg"];
        
		
		//3. Return the list of associated options
		return options;
	}

	/// <summary>
	/// Checks the game mode, completion and the day window, then assigns a church and builds the
	/// shopping list. These side effects happen even when the method declines.
	/// </summary>
	public static bool Dilemma_Believers_Conditions(ref Dilemma _d)
	{
		//1. Determine if the dilemma meets the criteria to occur
		
		if(!gameModes.Contains(GameState.GameMode))
		{
			return false;
		}

		// Both flags are cleared on every evaluation, so Answer2's flag lasts only until the next
		// check.
		GameState.Globals["Believers_SurvivorsReturning"] = false;
		GameState.Globals["Believers_SurvivorsLeft"] = false;

		if (GameState.GameMode == GameModes.Rescue)
		{
			return false;
		}
		
		// Once the dilemma has been resolved, the church assignment is dropped.
		if ((bool)GameState.Globals["Believers_Completed"])
		{
			GameState.Globals["Believers_Location"] = null;
			return false;
		}

		//Check the date

		if ((GameManager.CurrentDate - GameManager.StartDate).Days < (int)GameState.Globals["Believers_ArrivalDay"])
		{
			// Before the arrival day the church is cleared, so the first in-window check picks a
			// church that is free of survivors at that time.
			GameState.Globals["Believers_Location"] = null;
			return false;
		}

		// Elapsed days are whole days since the start date. With departure 15, day 16 fails here
		// and the church is released.
		if ((GameManager.CurrentDate - GameManager.StartDate).Days > (int)GameState.Globals["Believers_DepartureDay"])
		{
			GameState.Globals["Believers_Location"] = null;
			return false;
		}

		//Assign a location

		if ((Location)GameState.Globals["Believers_Location"] == null)
		{
			// Candidate churches are those with no survivors inside. The first one in the order
			// GetLocationsByType returns is taken.
			List<Location> churches = GameState.Locations.AllLocations.GetLocationsByType(LocationManager.LocationTypes.Church).Where(c => c.Survivors.Count == 0).ToList();
			if (churches.Count > 0)
			{
				// The church is stored in Globals so that later evaluations inside the window
				// reuse it instead of picking again.
				GameState.Globals["Believers_Location"] = churches[0];
				d_location = (Location)GameState.Globals["Believers_Location"];
				_d.Location = d_location;
			}
			else
			{
				// With no empty church available, nothing is assigned and the check fails.
				return false;
			}
		}
		else
		{
			// A church is already assigned, so the static field and the dilemma are pointed back
			// at it.
			d_location = (Location)GameState.Globals["Believers_Location"];
			_d.Location = d_location;
		}
		//Propagate items needed
		
		if((Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"] == null)
		{
			// The list is built once per run. SetShoppingList also returns early if one already
			// exists.
			SetShoppingList(ref _d);
		}

		return false;
	}

	public static string Dilemma_Believers_ShortDescription(ref Dilemma _d)
	{
		//1. Return the title of the dilemma here
		return "Believers";
	}

	/// <summary>
	/// Relies on d_location having been set by Conditions. It clears and re-barricades the church,
	/// bumps the visit counter, builds the prompt with the wanted items and a battle-odds hint, and
	/// starts the tracker for this group.
	/// </summary>
	public static string Dilemma_Believers_LongDescription(ref Dilemma _d)
	{
		// Runs before the text is built. PrepareChurch needs the shopping list, because it removes
		// the church's own obvious items that match it.
		PrepareChurch(ref d_location);
		//1. Give a description of the dilemma, the circumstances and ask the player if they want to respond to it
		_d.Location = d_location;
		GameState.Globals["Believers_Visited"] = (int)GameState.Globals["Believers_Visited"] + 1;
		string LongDescriptionText = null;
		LongDescriptionText += "A man opened the church door saying a large group of faithful are taking refuge inside for a few days and we aren't welcome. ";
		LongDescriptionText += "\n\nHe said they'd leave right now if a worthy priest could go with them";
		
		// Picks a priest from the arriving group, or null when there is none.
		Survivor priest = ((SurvivorCollection)_d.Variables["arriving_ss"]).GetRandom("Priest");

		// With a priest present but only one living survivor, Answer4 cannot be offered, because
		// it needs at least two. The text therefore mentions only the items.
		if (priest != null && GameState.Survivors.LivingSurvivors.Count == 1)
		{
			LongDescriptionText += ", but he doesn't think " + priest.Name + " is capable of leading their group. ";
			LongDescriptionText += "He said he'd leave if he had " + GetShoppingListAsString() + ". ";
		}
		else
		{
			LongDescriptionText+= ", or if we supplied them with some essential items. He wants " + GetShoppingListAsString() + ". ";
		}
		
		//2. Naturally, they want something from you
		LongDescriptionText += CalculateSuccessChance(_d);
		
		// The tracker is given the church and the arriving group before any answer stores a
		// choice.
		tracker.Initialise(d_location, (SurvivorCollection)_d.Variables["arriving_ss"]);

		return LongDescriptionText;
	}

	/// <summary>
	/// Runs sixteen simulated battles (i from 0 to 15) of the arriving group and its carried items
	/// against ten enemies. It then reads the predicted odds from the last simulation and turns
	/// them into a line of flavour text. Odds not matched below give an empty string.
	/// </summary>
	private static string CalculateSuccessChance(Dilemma _d)
	{
		// The simulation-mode flag is set around the runs and cleared afterwards, so that only
		// these calls happen in that mode.
		BattleManager.ImpromptuBattleSimulationMode = true;

		// The same enemy count that ResolveCombat starts from.
		int zombies_total = 10;

		var items = ((ItemCollection)_d.Variables["items"]);
		var attackers = ((SurvivorCollection)_d.Variables["arriving_ss"]);

		for (int i = 0; i <= 15; i += 1)
		{
			var simulatedBattle = BattleManager.DoImpromptuBattleSimulation(attackers, zombies_total, 50, BattleManager.EnemyWeaponQualities.Average, false, null, 1000, 0.8f, false, BattleManager.SurvivorBattleResult.CombatDistances.Close, items);
		}

		BattleManager.ImpromptuBattleSimulationMode = false;

		var cal = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();
		var extra = "";

		// Fantastic odds split on group cohesion. An average relationship score of 7 or more picks
		// the confident line, and anything lower falls to the next branch.
		if (cal == DilemmaPredictor.Odds.Fantastic && attackers.GetAverageRelationshipScore() >= 7)
		{
			extra = "\n\nWe can beat these guys; we're working well together and armed to the teeth.";
		}
		else if(cal == DilemmaPredictor.Odds.Fantastic)
		{
			extra = "\n\nWe're not the most cohesive group, but raw firepower should see us through.";
		}
		else if (cal == DilemmaPredictor.Odds.Excellent)
		{
			extra = "\n\nWe could get the upper hand over these guys, but we'd lose people.";
		}
		else if (cal == DilemmaPredictor.Odds.Average)
		{
			extra = "\n\nBoth sides are evenly matched, there's no way to predict the result.";
		}
		else if (cal == DilemmaPredictor.Odds.Poor)
		{
			extra = "\n\nIt's clear starting a fight with these guys would be suicide.";
		}

		return extra;
	}

	public static string Dilemma_Believers_OnClick(ref Dilemma _d)
	{
		// Clicking the dilemma itself produces no text.
		return null;
	}

	/// <summary>
	/// Offers the fight only when at least one arriving survivor is not a priest, since
	/// ResolveCombat sends priests away instead of fighting. An all-priest or empty group gets null
	/// and no option.
	/// </summary>
	public static string Dilemma_BelieversAnswer_ShortDescription(ref Dilemma _d)
	{
		//1. Add a short description of the PLAYER's response to the dilemma
		SurvivorCollection arriving = (SurvivorCollection)_d.Variables["arriving_ss"];
		foreach (Survivor s in arriving)
		{
			if(s.Occupation.Name != "Priest")
			return "Breach the church.";
		}
		
		return null;
	}

	/// <summary>
	/// Writes the visit intro followed by the combat narrative as one diary entry at the church.
	/// ResolveCombat marks the dilemma completed only on a win.
	/// </summary>
	public static string Dilemma_BelieversAnswer_OnClick(ref Dilemma _d)
	{
		//2. Player has selected their response
		EntryBuilder e = new EntryBuilder(d_location);
		e.AddString(GetResolutionIntro(ref _d));
		e.AddString(ResolveCombat(ref _d, (SurvivorCollection)_d.Variables["arriving_ss"]));
		e.WriteToDiary();

		// Records the choice under the dilemma's short description.
		tracker.StoreChoice(_d.ShortDescription);

		return null;
	}

	/// <summary>
	/// Always offered.
	/// </summary>
	public static string Dilemma_BelieversAnswer2_ShortDescription(ref Dilemma _d)
	{
		//3. Add a second short description of the PLAYER's response to the dilemma IF THERE IS one
		return "Leave.";
	}

	/// <summary>
	/// Walking away leaves Believers_Completed false, so the dilemma can come up again while the
	/// day window stays open.
	/// </summary>
	public static string Dilemma_BelieversAnswer2_OnClick(ref Dilemma _d)
	{
		//4. Player has selected their response, second option
		SurvivorCollection arriving = (SurvivorCollection)_d.Variables["arriving_ss"];

		EntryBuilder e = new EntryBuilder(d_location);
		e.AddString(GetResolutionIntro(ref _d));
		e.AddString(arriving.NameOrCoupleOrWe() + " left them alone. ");
		e.WriteToDiary();
		
		tracker.StoreChoice(_d.ShortDescription);

		GameState.Globals["Believers_SurvivorsLeft"] = true;

		return null;
	}

	/// <summary>
	/// Offered only when the carried items cover every wanted name and count.
	/// CheckIfShoppingListComplete needs the shopping list to have been built.
	/// </summary>
	public static string Dilemma_BelieversAnswer3_ShortDescription(ref Dilemma _d)
	{
		ItemCollection items = (ItemCollection)_d.Variables["items"];
		if (CheckIfShoppingListComplete(items))
		{
			return "Hand over items.";
		}

		return null;
		
	}

	/// <summary>
	/// Hands over the items and resolves the dilemma. The diary text is written before
	/// HandOverItems, which rechecks completeness itself.
	/// </summary>
	public static string Dilemma_BelieversAnswer3_OnClick(ref Dilemma _d)
	{
		SurvivorCollection arriving = (SurvivorCollection)_d.Variables["arriving_ss"];

		EntryBuilder e = new EntryBuilder(d_location);
		e.AddString(GetResolutionIntro(ref _d));
		e.AddString(arriving.NameOrCoupleOrWe() + " gave them what they wanted. They collected the gear, packed up and cleared out of the church. ");
		e.WriteToDiary();

		// Uses the default all-or-nothing mode, so items are destroyed only if the full list can
		// be met.
		HandOverItems((ItemCollection)_d.Variables["items"]);
		GameState.Globals["Believers_Completed"] = true;
		
		tracker.StoreChoice(_d.ShortDescription);
		return null;
	}

	/// <summary>
	/// Needs a priest in the arriving group and at least two living survivors, so someone is left
	/// after the priest goes.
	/// </summary>
	public static string Dilemma_BelieversAnswer4_ShortDescription(ref Dilemma _d)
	{
        Survivor s = ((SurvivorCollection)_d.Variables["arriving_ss"]).GetRandom("Priest");
		if (s != null && GameState.Survivors.LivingSurvivors.Count >= 2)
		{
			return "Let " + s.Name + " leave the group and lead them away. ";
		}
		return null;
	}

	/// <summary>
	/// The priest leaves with the group. Relationships are adjusted as if the priest had died, the
	/// priest is deleted, and any others in the party may find a reward.
	/// </summary>
	public static string Dilemma_BelieversAnswer4_OnClick(ref Dilemma _d)
	{
		tracker.StoreChoice("Sacrifice priest");
		// The arriving group minus the priest. Its size picks the departure wording and decides
		// whether a reward is searched for.
		var attackers = new SurvivorCollection((SurvivorCollection)_d.Variables["arriving_ss"]);

		Survivor priest = ((SurvivorCollection)_d.Variables["arriving_ss"]).GetRandom("Priest");
		attackers.Remove(priest);
		bool s_are_friends = false;

		//Want to know something cruel? Let's do it!

		if (priest.GetAverageRelationshipWithGroup(GameState.Survivors.LivingSurvivors) < 3)//SO MANY ENEMIES
		{
			// The flag is set when the priest's average relationship with the living group is
			// below 3. It selects the "happily joined" wording.
			s_are_friends = true;
		}

		EntryBuilder e = new EntryBuilder(d_location);
		e.AddString(GetResolutionIntro(ref _d));

		// With more than two others present, the neutral wording is used whatever the flag says.
		if (attackers.Count > 2)
		{
			e.AddString("We let " + priest.Name + " join the group. They seemed eager to leave and cleared out quickly. ");
		}
		else if (s_are_friends)
		{
			e.AddString(priest.Name + " happily joined the group. They seemed eager to leave and cleared out quickly. ");
		}
		else
		{
			e.AddString(priest.Name + " reluctantly left us and joined the group. They seemed eager to leave and cleared out quickly. ");
		}

		//Their friends react

		List<SurvivorCollection> ss_groups = GameState.Survivors.LivingSurvivors.AdjustRelationshipsOnDeathAndGetGroups(priest);
		if (ss_groups != null && ss_groups.Count > 0)
		{
			SurvivorCollection ss_group_one = ss_groups[0];
			if (ss_group_one.Count > 0)
			{
				e.AddString(ss_group_one.ToString() + " " + ss_group_one.WasWere().ToLower() + " sorry to see " + priest.Name + " leave. ");
			}
		}

		// Deletion comes after the reaction text has used the priest's name and relationships.
		priest.Delete(true);

		if (attackers.Count > 0)
		{
			var reward = GetBelieverReward(d_location);
			if (reward != null)
			{
				e.AddString(attackers.NameOrCoupleOrWe() + " found " + reward);
			}
		}

		e.WriteToDiary();
		
		// Set on every path, so this answer always ends the dilemma.
		GameState.Globals["Believers_Completed"] = true;
		return null;
	}

	//Highly specialised

	public static string GetResolutionIntro(ref Dilemma _d)
	{
		// Builds the opening shared by all answers from the arriving, lagging and first-arriving
		// groups stored in the dilemma's variables.
		string entry = null;

		SurvivorCollection ss_a = (SurvivorCollection)_d.Variables["arriving_ss"];
		SurvivorCollection ss_l = (SurvivorCollection)_d.Variables["lagging_ss"];
		SurvivorCollection ss_first = (SurvivorCollection)_d.Variables["first_ss"];

		// When part of the party lagged behind, the intro first says the front group waited for
		// them.
		if (ss_l.Count > 0)
		{
			entry += ss_first.ToString() + " waited for " + ss_l.ToString() + " before making their approach.\n\n";
		}

		// The counter is raised in LongDescription, so a value of 1 means this is the first time
		// the prompt was shown.
		if ((int)GameState.Globals["Believers_Visited"] == 1)
		{
			entry += ss_a.NameOrCoupleOrWe() + " met a man outside the church. The man said a large group of faithful are taking refuge inside and we aren't welcome. ";
			entry += "He said they would leave if a priest joined them or we gave them some essential items. He wanted " + GetShoppingListAsString() + ". ";
		}
		else
		{
			entry += ss_a.NameOrCoupleOrWe() + " returned to the church. The man repeated his demands, saying they wanted either a priest to lead them or some essential items. ";
			entry += "He wanted " + GetShoppingListAsString() + ". ";
		}

		return entry;
	}

	/// <summary>
	/// Splits off priests and sends them home. Armed fighters then snipe through the church windows
	/// to thin ten enemies. The fighters are re-armed, ammunition is shared out, and the rest are
	/// fought in an impromptu battle. The method returns the narrative and records results in the
	/// tracker.
	/// </summary>
	static string ResolveCombat(ref Dilemma _d, SurvivorCollection s_s)
	{
		//Partition the attackers

		SurvivorCollection attacking_ss = new SurvivorCollection((from s in (SurvivorCollection)_d.Variables["arriving_ss"] where s.Occupation.Name != "Priest" select s).ToList());
		// Priests take no part. They are split from the fighters by occupation name.
		SurvivorCollection defending_ss = new SurvivorCollection((from s in (SurvivorCollection)_d.Variables["arriving_ss"] where s.Occupation.Name == "Priest" select s).ToList());
		Location origin = (Location)_d.Variables["origin_loc"];

		// Falls back to the church chosen in Conditions when the dilemma has no location.
		if(_d.Location == null)
		{
			_d.Location = d_location;
		}

		// Priests are sent straight back to the origin location with no items.
		SurvivorManager.CreateNewSurvivorMoveGroupAndMoveImmediately(new SurvivorCollection(defending_ss), new ItemCollection(), _d.Location, origin, LocationManager.RaidActions.Investigate);

		string entry_b = null;

		if (defending_ss.Count > 0)
		{
			entry_b += defending_ss.ToString() + " " + defending_ss.WasWere().ToLower() + " distressed and refused to fight. ";
			// Each priest gains a negative experience toward the fighters.
			defending_ss.ToList().ForEach(s => s.ApplyNegativeExperienceTowardGroup(attacking_ss, 1));
		}
		

		ItemCollection items = (ItemCollection)_d.Variables["items"];

		// The loadout is stored before the shooting phase uses up any ammunition.
		tracker.StorePreBattleItemLoadout(items);
		
		bool joint_shooting_performed = false;
		// Shots continue only while more than seven enemies remain, so the window phase can kill
		// at most three of the ten. For example, at 8 remaining a hit leaves 7 and the loop stops.
		int ammo_needed = 7;
		int zombies_total = 10;
		int zombies_remaining = zombies_total;

		string pre_battle_narrative = null;

		//Partition the famine supplies will all the weapons and distinct rooms
		
		var equipper = new Equipper((ItemCollection)_d.Variables["items"], Item.GameItemTypes.Weapon, "AccuracyNear", true);
		// Survivors are tried from the best combatant down, and only those the equipper could arm
		// take part in the shooting.
		var could_equip = new SurvivorCollection();

		foreach (var s in BattleManager.GetSurvivorsOrderedByBestCombatants(attacking_ss))
		{
			if (equipper.Equip(s))
			{
				could_equip.Add(s);
			}
		}

		if (could_equip.Count > 0)
		{
			//For atmosphere harrase the suits with some long range shots

			var rooms = new List<LocationManager.Location.Room>();
			// Joint shooting needs more than one fighter and an average relationship score above a
			// random draw.
			if (attacking_ss.Count > 1 && attacking_ss.GetAverageRelationshipScore() > Random.Next(0,8))
			{
				joint_shooting_performed = true;
			}

			// The rooms are the distinct rooms behind window entrances, capped at the number of
			// fighters.
			rooms = _d.Location.Entrances.Where(w => w.IsWindow).Select(w => w.LeadsToRoom).Distinct().Take(attacking_ss.Count).ToList();

			//Then list their guns

			var weapon_names = new List<string>();

			// A cloned Snipe task serves as the base for each shot's success roll.
			var task_manifestation = TaskDatabase["Snipe"].Clone();

			foreach (Survivor s in could_equip)
			{
				int shots = 1;
				
				if (joint_shooting_performed)
				{
					// In joint shooting each shooter fires once per window room, instead of once.
					shots = rooms.Count;
				}
				
				for (int j = 0; j < shots && zombies_remaining > ammo_needed; j += 1)
				{
					Item equipped = equipper.GetEquippedItemForSurvivor(s);

					// A shot is fired only if the equipped weapon has one round available in the
					// shared items. It then makes noise and plays a sound.
					if (BattleManager.SufficientAmmoForWeapon(equipped, 1, items))
					{
						var test = equipped.GetProperty<Item.WeaponProperties>();
						_d.Location.MakeNoise(equipped.NoiseOnUse);

						weapon_names.Add(equipped.Name);

						HelperFunctions.PlayWeaponSound(_d.Location, equipped);

						task_manifestation.AssignedSurvivors.AddRange(could_equip);
						var task_calc = new TaskCalculator(task_manifestation, 100, 95, 1.0f);
						task_calc.AddSurvivorEffectivenessBonus(s, 0);
						task_calc.AddSurvivorWeaponBonus(s, "AccuracyNear", 1.0f);
						task_calc.AddRelationshipPenalty(0.5f);

						// Each successful roll kills one enemy before the main battle.
						if (task_calc.Roll())
						{
							zombies_remaining -= 1;
						}
					}

					BattleManager.ConsumeAmmunition(equipped, 1, items);
				}
			}

			if (weapon_names.Count > 0)
			{
				// The weapon names are shuffled and at most five shot sounds are queued with
				// random delays. They play at low volume when the player is viewing another
				// location.
				GameManager.Functions.ShuffleList(ref weapon_names);
				int count = System.Math.Min(5, weapon_names.Count);

				foreach (string n in weapon_names.GetRange(0, count))
				{
					string weaponSound = HelperFunctions.GetWeaponSound(n);

					var volume = VolumeLevels.High;
					if(GameState.Locations.SelectedLocation != _d.Location)
					{
						volume = VolumeLevels.Low;
					}

					AudioManager.QueuePlay(weaponSound, Random.Next(100, 500), volume);          
				}
			}

			// Kills from the window phase. For example, 10 minus 8 remaining gives 2, written as
			// "two".
			int cd_usage = zombies_total - zombies_remaining;

			if (could_equip.Count == 1)
			{
				// Names the first window room, or the location itself when it has no window rooms.
				pre_battle_narrative += could_equip.ToString() + " let off a few rounds into the " + (rooms.Count>0 ? rooms[0].Name.ToLower() : _d.Location.Name.ToLower());

				if(cd_usage > 0)
				{
				pre_battle_narrative += " killing " + (cd_usage).ToWord().ToLower() + " of them. ";
				}
				else
				{
					pre_battle_narrative += " but didn't manage to hit anything. ";
				}
			}
			else if (could_equip.Count > 1)
			{
				if(joint_shooting_performed) //Was joint
				{
					pre_battle_narrative += could_equip.NameOrCoupleOrWe() + " coordinated our attack and methodically worked our way around the location, firing inside. ";
				}
				else
				{
					pre_battle_narrative += could_equip.NameOrCoupleOrWe() + " haphazardly split up and circled around the church, firing at anything inside. ";
				}

				if(cd_usage > 0)
				{
					// Multi-shooter kills are described only when window rooms exist. With none,
					// the kill sentence is left out.
					if (rooms.Count > 0)
					{
						pre_battle_narrative += "We focused our attack on the few unbarricaded windows leading into the ";

						// At most three room names are listed.
						pre_battle_narrative += rooms.Take(3).ToList().Select(r => r.Name.ToLower()).ToList().GetStringSeq();

						pre_battle_narrative += " killing " + (cd_usage).ToWord().ToLower() + " of them. ";
					}

				}
				else
                {
					pre_battle_narrative += "But we didn't hit anything. ";
                }
			}
		}
		
		InternalExtensions.StringToConsole(pre_battle_narrative);

		equipper.Finish();
		////ORDER MATTERS FOR REMOVING SINCE I DIDN'T SUPPORT TEMPORARY ITEMS

		ItemCollection temp_items = new ItemCollection(items);

		// The best fighters choose first. Each real weapon taken (not fists and not temporary) is
		// removed from temp_items so the next survivor cannot pick the same one.
		foreach (Survivor s in BattleManager.GetSurvivorsOrderedByBestCombatants(attacking_ss))
		{
			BattleManager.EquipBestWeaponForSurvivor(s, null, null, BattleManager.SurvivorBattleResult.CombatDistances.Close, false, temp_items);
			if (s.BattleProperties.AssignedWeapon != null && s.BattleProperties.AssignedWeapon.IsFistWeapon == false && s.BattleProperties.AssignedWeapon.Temporary == false)
			{
				temp_items.Remove(s.BattleProperties.AssignedWeapon);
			}
		}

		//Move ammo around before the battle

		int bullets_moved;
		// Ammunition is passed around repeatedly until a full pass over the fighters moves no
		// bullets.
		do
		{
			bullets_moved = 0;
			foreach (Survivor s in attacking_ss)
			{
				BattleManager.GrabAmmunition(s, items, ref bullets_moved);
			}

		} while (bullets_moved != 0);

		//Run the battle

		{
			// Generated death messages are suppressed only for the duration of the battle call.
			SurvivorManager.SuppressGeneratedSurvivorDeathMessages = true;
			BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting the believers at the church";
			// The enemy count is whatever survived the window phase, from seven to ten.
			BattleResult battle_result = BattleManager.DoImpromptuBattleSimulation(attacking_ss, zombies_remaining, 50, EnemyWeaponQualities.Average, false, null, 1000, 0.8f, false, BattleManager.SurvivorBattleResult.CombatDistances.Close);
			SurvivorManager.SuppressGeneratedSurvivorDeathMessages = false;

			CombatHelpers.PlayBattleAudioForHumansVHumans(battle_result, attacking_ss, d_location);

			//Cleanup

			BattleManager.CleanUpAfterImpromptuBattle(attacking_ss);

            //Create the narrative and push updates to Believers 

            BattleNarrativeParser parser = new BattleNarrativeParser(battle_result, d_location);

			// The narrative is assembled from separate parts that stay null when they do not
			// apply, then added in a fixed order below.
			string b_progress = null;
			string b_ended = null;
			string b_rewards = null;

			b_progress += attacking_ss.NameOrCoupleOrWe() + " had no choice but to burst through the front door. ";
			// The interior description depends on the outcome. A loss describes a prepared
			// defence, and a win describes a surprised one.
			if (battle_result.SurvivorsWon == false)
			{
				b_progress += "Inside, " + attacking_ss.HeSheWe().ToLower() + " found them strategically positioned behind pews and makeshift barricades. ";
				b_progress += "They knew what they were doing. ";
			}
			else
			{
				b_progress += "They weren't expecting a fight. They scrambled around, some dived behind pews, others fumbled around for their weapons. ";
			}

			string b_over = null;
			if (battle_result.SurvivorsWon)
			{
				b_over += "It was a massacre. All " + ((int)battle_result.EnemySurvivorsKilled.Count).ToWord().ToLower() + " of them were killed. ";
				b_ended = CombatHelpers.GetFinalInjuryReport(battle_result, d_location);
			}
			else
			{
				// A lone fighter is taken down, while a larger party is wiped out.
				b_over += "They " + (attacking_ss.Count == 1 ? "quickly took " + attacking_ss.HimHerThem().ToLower() + " down" : "wiped us out") + ". ";
			}

			string b_loot = null;

			if (battle_result.SurvivorsWon)
			{
				// Only a win drops enemy weapons, searches for a reward and completes the dilemma.
				// A loss leaves the dilemma open.
				b_loot = CombatHelpers.DropEnemyWeaponsOnDeath(battle_result, d_location);

				b_rewards = GetBelieverReward(d_location);
				if(b_rewards != null)
				{
					b_rewards = battle_result.SurvivorsAlive.NameOrCoupleOrWe() + " found " + b_rewards;
				}

				if (b_loot != null)
				{
					b_loot = battle_result.SurvivorsAlive.HeSheWe() + " also scavenged " + b_loot.ToString().ToLower() + ". ";
				}

				GameState.Globals["Believers_Completed"] = true;
			}

			EntryBuilder e = new EntryBuilder(_d.Location);
			e.AddString(entry_b);
			e.AddString(pre_battle_narrative);
			e.AddString(b_progress);
			e.AddString(b_over);
			
			e.AddString(b_rewards);
			e.AddString(b_loot);
			e.AddString(b_ended);

			// Battle figures and the parsed narrative are stored in the tracker after the entry
			// has been built.
			tracker.StoreBattleResultVariables(battle_result, parser);

			// Returned as a string so that Answer_OnClick can place it after the intro in its own
			// diary entry.
			return e.GetCompleteEntryAsString();
		}
	}

	//Util

	

	public static void PrepareChurch(ref Location church)
	{
		// Clears zombies inside and next to the church and removes corpses, so each visit starts
		// from a cleared building.
		church.GetZombies().ToList().ForEach(z => z.Kill());
		church.GetAdjacentZombies().ToList().ForEach(z => z.Kill());
		church.Rooms.ForEach(r => r.Corpses = 0);

		foreach (var e in church.Entrances)
		{
			// Every entrance is fully barricaded, and its quality is then drawn at random.
			e.BarricadeStrength = e.MaxBarricadeStrength;

            switch (Random.Next(0, 2))
			{
				case 0:
					e.BarricadeQuality = Location.Entry.EntryBarricadeQualities.Reinforced;
				break;

				case 1:
					e.BarricadeQuality = Location.Entry.EntryBarricadeQualities.Heavy;
				break;

				case 2:
					e.BarricadeQuality = Location.Entry.EntryBarricadeQualities.Moderate;
				break;
			}
		}

		//They stole everything but...
		
		HandOverItems(church.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious), false);
	}

	/// <summary>
	/// Builds the wanted-items dictionary once. It gathers non-ammo, non-weapon, non-special items
	/// from every location, takes random-sized batches of tools, medicine and non-meal food,
	/// shuffles them and converts the first ten.
	/// </summary>
	public static void SetShoppingList(ref Dilemma _d)
	{
		if ((Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"] != null)
		{
			return;
		}

        //Want to chuck everything useful in a list first
        ItemCollection useful_items = new ItemCollection((from c in (from loc in GameState.Locations.AllLocations from item in loc.GetAllItems() select new { loc, item }) where c.item.PrimaryItemType != Item.GameItemTypes.Ammunition where c.item.PrimaryItemType != Item.GameItemTypes.Weapon where !c.item.IsSpecial select c.item).ToList());

		ItemCollection candidateItems = new ItemCollection();

		candidateItems.AddRange(useful_items.GetItemsOfType(Item.GameItemTypes.Weapon, true).Take(Random.Next(1, 5)));

        candidateItems.AddRange(useful_items.GetItemsOfType(Item.GameItemTypes.Tool, true).Take(Random.Next(3, 8)));

        candidateItems.AddRange(useful_items.GetItemsOfType(Item.GameItemTypes.Medicine, true).Take(Random.Next(10, 15)));

        candidateItems.AddRange(useful_items.GetItemsOfType(Item.GameItemTypes.Food, true).Where(i=>i.GetProperty<Item.FoodProperties>().FoodType != Item.FoodProperties.FoodTypes.Meal).Take(Random.Next(5, 10)));

		GameManager.Functions.ShuffleList(ref candidateItems);

		// Caps the list at ten items before grouping. Three identical items among the ten become a
		// single plural entry with count 3.
		int total = 10;

		var trunk = ConvertItemsToShoppingList(new ItemCollection(candidateItems.Take(total)));

		GameState.Globals["Believers_ItemsNeeded"] = trunk;
	}

	/// <summary>
	/// Formats the list as "count name" entries in lower case, joined by GetStringSeq. It returns
	/// null before the list exists.
	/// </summary>
	public static string GetShoppingListAsString()
	{
		Dictionary<string, int> b_trunk;

		if ((Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"] == null)
		{
			return null;
		}
		else
		{
			b_trunk = (Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"];
		}

		List<string> desc_list = new List<string>();

		foreach (var item in b_trunk)
		{
			desc_list.Add(item.Value.ToString() + " " + item.Key.ToLower());
		}

		return desc_list.GetStringSeq();
	}

	/// <summary>
	/// Counts carried items whose singular or plural name matches each key, and stops at the first
	/// shortfall. It needs the list to have been built. An empty list counts as complete.
	/// </summary>
	public static bool CheckIfShoppingListComplete(ItemCollection items)
	{
		bool all_items = true;

		foreach (var c in (Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"])
		{
			string item_name = c.Key;
			int count = c.Value;

			if ((from i in items where i.Name == item_name || i.PluralName == item_name select i).Count() < count)
			{
				all_items = false;
				break;
			}
		}

		return all_items;
	}

	/// <summary>
	/// With all_or_nothing the method does nothing unless the whole list can be met. Otherwise it
	/// removes whatever matches, up to each count. PrepareChurch uses the second mode on the
	/// church's own items.
	/// </summary>
	public static void HandOverItems(ItemCollection items, bool all_or_nothing = true)
	{
		//Check to see they actually have the items

		if (all_or_nothing == true)
		{
			if (!CheckIfShoppingListComplete(items))
			{
				return;
			}
		}

		//Get the items

		ItemCollection to_destroy = new ItemCollection();

		// Matches are gathered first and destroyed afterwards, so destroying items does not
		// disturb the queries over items.
		foreach (var c in (Dictionary<string, int>)GameState.Globals["Believers_ItemsNeeded"])
		{
			int count = c.Value;
			string name = c.Key;
			(from i in items where i.Name == name || i.PluralName == name select i).Take(count).ToList().ForEach(i => to_destroy.Add(i));
		}

		//Destroy the items

		foreach (Item i in to_destroy)
		{
			i.Destroy();
		}

		// Debug output of what was wanted and what was taken.
		InternalExtensions.StringToConsole("Believers wanted: " + GetShoppingListAsString());
		InternalExtensions.StringToConsole("Items handed over: " + to_destroy.ToGroupedString());
	}

	/// <summary>
	/// Groups items by name. A name keeps its singular key with count 1, and the key switches to
	/// the plural once a second one appears. For example, three items named A with plural As go
	/// {A:1}, then {As:2}, then {As:3}. This is why the matching elsewhere checks both Name and
	/// PluralName.
	/// </summary>
	public static Dictionary<string, int> ConvertItemsToShoppingList(ItemCollection items)
	{
		Dictionary<string, int> list = new Dictionary<string, int>();

		foreach(var i in items)
		{
			if (list.ContainsKey(i.Name))
			{
				int c = list[i.Name];
				list.Remove(i.Name);

				// The singular entry is replaced by the plural, carrying the old count plus one.
				list.Add(i.PluralName, 0);
				list[i.PluralName] = c + 1;
			}
			else if (list.ContainsKey(i.PluralName))
			{
				list[i.PluralName] += 1;
			}

			// Items already counted above fail this check, so only a name seen for the first time
			// is added with count 1.
			if (list.ContainsKey(i.Name) == false && list.ContainsKey(i.PluralName) == false)
			{
				list.Add(i.Name, 1);
			}
		}

		return list;
	}

	/// <summary>
	/// Picks reward text by game mode. The first time, it discovers that mode's rescue item. Later
	/// calls discover a random item instead, and Repair mode may also drop a needed vehicle part at
	/// the location. It returns null when nothing is gained.
	/// </summary>
	public static string GetBelieverReward(Location loc)
	{
		string common = null;
		string rescue_item_id = null;
		string famine_item_id = null;

		string items_gained = null;

		switch (GameState.GameMode)
		{
			case GameModes.Rescue:
				common = "a walkie talkie. We can use this to contact the rescue chopper when it arrives. ";
				rescue_item_id = "Radio";
				famine_item_id = "a note. It contains details about the rescue operation. ";
				break;
			case GameModes.Repair:
				common = "a map. We can use this to safely leave the town once we find a vehicle. ";
				rescue_item_id = "RepairMap";
				famine_item_id = "a note. It contains details about recent scavenging operation. ";
				break;
		}

		RescueItem discovered = RescueItemDatabase[rescue_item_id];
		// The mode's main item is given only if it has not been discovered yet.
		if (DiscoveredRescueItems.Contains(discovered) == false)
		{
			RescueItemHelpers.DiscoverItemAndAddDiaryEntry(null, discovered, loc);
			items_gained += common;
		}
		else
		{
            RescueItem found = RescueItemHelpers.DiscoverRandomItemAndAddDiaryEntry(null, loc);

            // When nothing new could be discovered, no text is added.
            if (found != null)
			{
				items_gained += famine_item_id;
			}
		}

		if (GameState.GameMode == GameModes.Repair && Random.Next(0,1) == 0)
		{
			// Vehicle parts still needed are read from Globals. A random one is cloned into the
			// location.
			List<string> lacking = (List<string>)GameState.Globals["VehiclePartsNeededNow"];

			if (lacking.Count > 0)
			{
				var part = ItemDatabase.GetItemWithName(lacking.Random()).Clone();
				loc.AddItem(part);

				items_gained += "\n\nThat " + part.Name.ToLower() + " might come in handy. ";
			}

		}

		return items_gained;
	}
}
