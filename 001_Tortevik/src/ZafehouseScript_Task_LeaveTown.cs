/*
 * Runs the end-game departure in the repair game mode, where a repaired vehicle drives the
 * assigned survivors out of town. Initialise sets the tick interval, requirements and extra
 * parameters. Conditions enables the task only when the vehicle is at the task's location, fully
 * repaired, and the map note has been discovered. A single simulation tick then plays out the
 * whole departure into one EntryBuilder: who leaves and who is abandoned, a possible ejection, a
 * revenge attempt and a zombie collision. It then writes the diary and ends the game, as lost if
 * no assigned survivors remain and as won otherwise.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;

using Tortevik;
using static Tortevik.GameManager.Collections;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;


internal class ZafehouseScript_Task_LeaveTown {

	#region Task Settings

	/// <summary>
	/// AssignAllOnly and AllowRestingSurvivors are read from extraParameters by the task system.
	/// ValidGameModes limits the task to Repair games.
	/// </summary>
	public static void Task_LeaveTown_Initialise(
		ref int tickInterval,
		ref SurvivorPersonality personalityRequirements,
		ref Survivor.SurvivorStatistics statisticsRequirements,
		ref bool isIdleTask,
		ref Dictionary<string, object> extraParameters
	) {
		// Set the tick length
		tickInterval = 1;

		// Set the personality testing values
		personalityRequirements = new SurvivorPersonality(
			SurvivorPersonality.RIASECPriority.None,			// Realistic
			SurvivorPersonality.RIASECPriority.Medium,					// Investigative
			SurvivorPersonality.RIASECPriority.Medium,					// Artistic
			SurvivorPersonality.RIASECPriority.Low,				// Social
			SurvivorPersonality.RIASECPriority.Medium,					// Enterprising
			SurvivorPersonality.RIASECPriority.High					// Conventional
		);
		// Set the statistics testing values
		statisticsRequirements = new Survivor.SurvivorStatistics(
			0,															// Vigour
			0,															// Grit
			1,															// Acumen
			1															// Knowledge
		);
		// Set the AI assignment status
		isIdleTask = false;

		// Additional key-value pairs, utilised by this task only
		extraParameters.Add("Gerund", "Leaving town");
		extraParameters.Add("ConditionsText", "Requires a repaired vehicle, a map and at least one survivor at the location.");
		extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Large);
		extraParameters.Add("AllowRestingSurvivors", true);
		extraParameters.Add("AssignAllOnly", true);
		extraParameters.Add("ValidGameModes", new List<GameManager.GameModes>() { GameManager.GameModes.Repair });

	}

	public static bool Task_LeaveTown_Conditions(
		ref Task _t
	) {
		// All three checks must pass. The map check reads the "RepairMap" entry straight from the
		// database, so that key must exist.
		if (VehicleVictoryHelpers.VehicleAtLocation(_t.Location) && VehicleVictoryHelpers.VehicleFullyRepaired() && RescueItemManager.RescueItemDatabase["RepairMap"].IsDiscovered) {
			return true;
		}
		return false;
	}

	public static string Task_LeaveTown_Status(
		ref Task _t
	) {
		return "Leave town.";
	}

	public static void Task_LeaveTown_OnTurnTick(
		ref Task _t
	) {
	}

	/// <summary>
	/// Runs the full departure in one pass and always returns false, after calling either LoseGame
	/// or WinGame.
	/// </summary>
	public static bool Task_LeaveTown_OnSimulationTick(
		ref Task _t
	) {
		AudioManager.Play("startcar", AudioManager.VolumeLevels.High, false, false, false);
		new DebugHelper("Leave town", 30);

		EntryBuilder b = new EntryBuilder(_t.Location);
		int num = _t.AssignedSurvivors.Count;
		SurvivorCollection leaving_ss = _t.AssignedSurvivors;
		// The narrative strings start as null. C# concatenation treats null as empty, so the first
		// += simply yields the appended text.
		string str = null;

		// This collects living survivors who are not at the task's location, not only unassigned
		// ones. They are named as those the group did not wait for.
		SurvivorCollection notAssigned = new SurvivorCollection();
		foreach (Survivor s in GameState.Survivors.LivingSurvivors) {
			if (!(_t.Location.Survivors.Contains(s))) {
				notAssigned.Add(s);
			}
		}
		if (notAssigned.Count > 0) {
			str += leaving_ss + " decided not to wait for " + notAssigned + ". " + leaving_ss.HeSheThey() + " " + (num == 1 ? "jumped" : "piled");
		} else {
			str += _t.AssignedSurvivors + " " + (num == 1 ? "jumped" : "piled");
		}
		str += " into the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + ". ";

		b.AddString(str);

		// The survivors at the location who are not in the leaving group are abandoned.
		SurvivorCollection left_ss = new SurvivorCollection(
			_t.Location.Survivors
				.Where(s => !(leaving_ss.Contains(s)))
				.ToList()
		);

		// str2 stays null when nobody is abandoned. The drop branch later relies on that null to
		// decide whether to rewrite this sentence.
		string str2 = null;
		if (left_ss.Count > 0) {
			str2 += left_ss + " " + left_ss.WasWere().ToLower() + " left behind to distract the zombies. ";
		}

		// Each assigned survivor's liability score is their injury count plus 40 if any zombie
		// infection is present. Only scores above 10 qualify for ejection. Example: two injuries
		// plus infection gives 42, while eleven injuries and no infection gives 11. Among
		// qualifying survivors, the strictly highest score wins, so on a tie the earlier survivor
		// stays chosen.
		Dictionary<Survivor, Dictionary<string, int>> liabilities = new Dictionary<Survivor, Dictionary<string, int>>();
		Survivor drop = null;
		foreach (Survivor s in _t.AssignedSurvivors) {
			liabilities.Add(s, new Dictionary<string, int>() {
				{ "Injuries", s.GetInjuriesOrderedByMagnitude(true).Count },
				{ "Infected", (s.ZombieInfectionProgression != Survivor.ZombieInfectionLevels.None ? 40 : 0) }
			});
			if (liabilities[s].Sum(liability => liability.Value) > 10) {
				if (drop == null) {
					drop = s;
				} else {
					if (liabilities[s].Sum(liability => liability.Value) > liabilities[drop].Sum(liability => liability.Value)) {
						drop = s;
					}
				}
			}
		}
		// An ejection needs at least two assigned survivors and an enemy pair from GetEnemyPair
		// that includes the chosen survivor. The other member of that pair does the throwing.
		if (_t.AssignedSurvivors.Count > 1 && drop != null) {
			string str3 = null;
			SurvivorCollection enemyPair = _t.AssignedSurvivors.GetEnemyPair(false, 3.0F);
			if (enemyPair != null && enemyPair.Contains(drop)) {
				Survivor enemy = drop == enemyPair[0] ? enemyPair[1] : enemyPair[0];
				// The largest liability entry picks the stated reason. Example: three injuries
				// against infection's 40 gives "Infected".
				KeyValuePair<string, int> reason = liabilities[drop].Aggregate((l, r) => l.Value > r.Value ? l : r);
				switch (reason.Key) {
					case "Infected":
						str3 += enemy.Name + " wouldn't allow " + drop.Name + " to leave the town with " + drop.HisHer().ToLower() + " infection. ";
						break;
					case "Injuries":
						str3 += enemy.Name + " said " + drop.Name + "'s injuries were a liability. ";
						break;
				}
				str3 += enemy.Name + " threw " + drop.HimHer().ToLower() + " from the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " as it drove away. ";
				b.AddString(str3);
				// The ejected survivor leaves the assigned group and joins the abandoned group.
				// The abandoned sentence names them only if someone was already being left behind;
				// otherwise they still join the group that may retaliate below.
				_t.AssignedSurvivors.Remove(drop);
				if (str2 != null) {
					str2 = drop.Name + " joined " + left_ss + ", who were left behind to distract the zombies. ";
				}
				left_ss.Add(drop);
			}
		}

		b.AddString(str2);

		// Only the first abandoned survivor retaliates. GetFirearm tries to hand them a ranged
		// weapon from the location, and otherwise they fall back to grabbing an obvious item.
		if (left_ss.Count > 0) {

			if (GetFirearm(_t, left_ss[0])) {

				Item weap = left_ss[0].Items.GetItemsWithPositiveProperty(Item.GameItemTypes.Weapon, "AccuracyFar")[0];
				string bltString = "bullet";
				if (weap.GetProperty<Item.WeaponProperties>() != null && weap.GetProperty<Item.WeaponProperties>().AmmunitionType == Item.WeaponProperties.AmmunitionTypes.Crossbow) {
					bltString = "quarrel";
				}
				CombatHelpers.PlaySnipingWeaponSound(ref _t, weap);

				b.AddString(left_ss[0] + " didn't take it lying down: " + left_ss[0].HeShe().ToLower() + " picked up a " + weap.Name.ToLower() + " and fired at the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " as it sped away. ");

				string str4 = null;
				// Each roll passes when the drawn number is below the shooter's Acumen.Full, so
				// higher Acumen makes every step likelier. A window hit needs one more pass to
				// kill the first assigned survivor. A miss gets a separate tire roll, which after
				// the crash needs one more pass for zombies to take that survivor.
				if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Acumen.Full) {
					str4 += "A " + bltString + " shattered the rear window";
					if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Acumen.Full) {
						str4 += " and killed " + _t.AssignedSurvivors[0].Name + " instantly. ";
						_t.AssignedSurvivors[0].Kill("Task | Shot during Road Kill end-game");
					} else {
						str4 += " but didn't hit anyone inside. ";
					}
				} else if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Acumen.Full) {
					str4 += "A " + bltString + " hit one of the rear tires, causing it spin out of control. ";
					str4 += "The " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " slammed into a pole, shattering one of the passenger windows. ";
					if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Acumen.Full) {
						str4 += "A group of nearby zombies grabbed " + _t.AssignedSurvivors[0] + " and pulled " + _t.AssignedSurvivors[0].HimHer().ToLower() + " out the window. ";
						if (_t.AssignedSurvivors.Count > 1) {
							str4 += _t.AssignedSurvivors[1] + " didn't hang around. ";
						}
						_t.AssignedSurvivors[0].Kill("Task | Pulled out of vehicle during Road Kill end-game");
					} else {
						// Math.Min picks the second assigned survivor as the driver when there are
						// two or more, and the only survivor otherwise.
						str4 += "The damage wasn't too severe and " + _t.AssignedSurvivors[Math.Min(1, _t.AssignedSurvivors.Count - 1)] + " managed to regain control. ";
					}
				} else {
					str4 += "The " + bltString + "s missed and " + _t.AssignedSurvivors[Math.Min(1, _t.AssignedSurvivors.Count - 1)].Name + " managed to get the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " clear of the " + _t.Location.Name.ToLower() + ". ";
				}

				b.AddString(str4);

			} else {

				Item weap = null;
				// The list is shuffled and the loop keeps overwriting weap, so the last obvious
				// item found with weight strictly between VeryLight and Heavy is used.
				foreach (Item item in _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).ToList().Shuffled()) {
					if (item.ItemWeight > Item.GameItemWeights.VeryLight && item.ItemWeight < Item.GameItemWeights.Heavy) {
						weap = item;
					}
				}

				string str4 = null;
				if (weap == null) {
					str4 += "Stunned, " + left_ss + " watched as the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " sped away. It won't be long for " + left_ss.HimHerThem().ToLower() + " now. ";
				} else {
					str4 += left_ss[0] + " grabbed a " + weap.Name.ToLower() + " and charged at the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + ", swinging wildly. ";
					// This branch mirrors the firearm rolls but tests Vigour.Full: one pass
					// smashes a window, and a second pass kills the first assigned survivor.
					if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Vigour.Full) {
						str4 += left_ss[0].HeShe() + " smashed a window";
						if (GameManager.Random.Next(0, 10) < left_ss[0].Statistics.Vigour.Full) {
							str4 += " then swung again, striking " + _t.AssignedSurvivors[0].Name + " in the head, killing " + _t.AssignedSurvivors[0].HimHer().ToLower() + " instantly. ";
							_t.AssignedSurvivors[0].Kill("Task | Killed during Road Kill end-game");
						} else {
							str4 += " but the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " managed to speed away. ";
						}
					} else {
						str4 += "It was all in vain. " + left_ss + " watched as the vehicle sped away. ";
					}
				}

				b.AddString(str4);

			}
		}

		// zpl counts the zombies within a 2.0 radius of the location and drives the collision
		// odds. A crash needs more than 20 of them plus a Next(20, 50) draw below the count, and a
		// second such draw makes a zombie grab someone. Example: with 35 zombies, each draw passes
		// when it lands below 35.
		int zpl = _t.Location.GetZombiesInRadiusAroundLocation(2.0F).Count;
		string str10 = null;
		// s_asm is a shuffled copy of the assigned survivors, so the grabbed survivor is random.
		// Because the crash needs more than one assigned survivor, s_asm[1] exists in both
		// outcomes.
		SurvivorCollection s_asm = new SurvivorCollection(_t.AssignedSurvivors.ToList());
		GameManager.Functions.ShuffleList(ref s_asm);
		if (_t.AssignedSurvivors.Count > 1 && zpl > 20 && GameManager.Random.Next(20, 50) < zpl) {
			str10 += "The " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " ploughed into a mob of zombies. ";
			str10 += "One zombie smashed through the windscreen";
			if (GameManager.Random.Next(20, 50) < zpl) {
				str10 += " and grabbed " + s_asm[0].Name;
				// The grabbed survivor is saved only when the group's average relationship score
				// is above 7.0. Otherwise they are killed and removed from s_asm, but not from the
				// assigned survivors.
				if (s_asm.Count > 1 && s_asm.GetAverageRelationshipScore() > 7.0F) {
					str10 += ", but " + s_asm[1].Name + " was quick to help and kicked the zombie away. ";
				} else {
					str10 += ". " + s_asm[1].Name + " wasn't thinking about the group and was too slow to help. The zombie bit into " + s_asm[0].Name + " and " + s_asm[1].Name + " had no choice but to push " + s_asm[0].Name + " out of the " + VehicleVictoryHelpers.GetVehicleName().ToLower() + ". ";
					Survivor bitten = s_asm[0];
					bitten.Kill("Task | Bitten during Road Kill end-game");
					s_asm.Remove(bitten);
				}
			}
		}

		b.AddString(str10);

		// With no assigned survivors left, the game is lost. The sentence about the vehicle being
		// beyond repair is added only if someone remains abandoned or away from the location.
		if (_t.AssignedSurvivors.Count == 0) {
			string str5 = null;
			str5 += "The " + VehicleVictoryHelpers.GetVehicleName().ToLower() + " careened off the road and spun out of control. ";
			if (left_ss.Count + notAssigned.Count > 0) {
				str5 += "It was damaged beyond repair. There is no hope of escape. ";
			}
			str5 += "All is lost. ";
			b.AddString(str5);
			b.WriteToDiary();
			GameManager.SetEndGameText(b.GetCompleteEntryAsString(), GameManager.GameVictoryStates.Lost);
			// Force bigger height...
			GameManager.MaximumEndGameTextRenderingHeight = 400;
			GameManager.LoseGame();
			return false;
		}

		string str8 = null;
		str8 += s_asm.ToString() + " made it out of the town. ";
		// Only obvious Meal-type food and obvious "Can of Gasoline" items at the location count.
		// Food is short when meals number fewer than the survivors who escaped, and fuel is enough
		// at five or more cans. Example: three escapees, two meals and six cans give "not enough
		// food" but "enough gas".
		int food = _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Food).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).ToList().Where(f => f.GetProperty<Item.FoodProperties>().FoodType == Item.FoodProperties.FoodTypes.Meal).ToList().Count;
		int gas = _t.Location.GetItemsByName("Can of Gasoline").GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).Count;
		bool insufficientFood = food < s_asm.Count ? true : false;
		bool sufficientFuel = gas < (5) ? false : true;
		if (s_asm.Count > 0) {
			if (insufficientFood) {
				str8 += "Unfortunately, " + s_asm.HeSheThey().ToLower() + " " + HelperFunctions.NounToPlural(s_asm.Count, "doesn't ", "don't") + " have enough food to last the trip";
				if (sufficientFuel) {
					str8 += " but at least there's enough gas. ";
				} else {
					str8 += " and " + s_asm.HeSheThey().ToLower() + " will need to scavenge some gas on the way. ";
				}
			} else {
				str8 += "Fortunately, " + s_asm.HeSheThey().ToLower() + " " + s_asm.HasHave().ToLower() +  " enough food";
				if (sufficientFuel) {
					str8 += " and gas to last the trip. ";
				} else {
					str8 += " but " + s_asm.HeSheThey().ToLower() + " might need to scavenge gas on the way. ";
				}
			}
		}

		b.AddString(str8);

		string str9 = null;
		// The relationship remark needs at least two escapees. Averages from 3.0 to 7.0 add no
		// sentence.
		if (s_asm.Count > 1) {
			if (s_asm.GetAverageRelationshipScore() < 3.0F) {
				str9 += "Despite that, " + s_asm.NameOrCoupleOrTheyLower() + " aren't getting along at all. Even with a full set of supplies, they may not be able to keep things together. ";
			} else if (s_asm.GetAverageRelationshipScore() > 7.0F) {
				str9 += "Regardless, " + s_asm.NameOrCoupleOrTheyLower() + " are getting along so well that they'll be able to keep things together. ";
			}
		}

		b.AddString(str9);

		b.AddString("It's a long road ahead... ");
		b.WriteToDiary();
		// The assigned survivors are cleared after the diary entry is written and before the game
		// is won.
		_t.AssignedSurvivors.Clear();

		GameManager.SetEndGameText(b.GetCompleteEntryAsString(), GameManager.GameVictoryStates.Won);
		// Force bigger height...
		GameManager.MaximumEndGameTextRenderingHeight = 400;
		GameManager.WinGame();
		return false;

	}

	public static void Task_LeaveTown_OnFirstRun(
		ref Task _t
	) {
		// Nothing happens
	}

	#endregion

	#region Helper Functions

	/// <summary>
	/// Scores each obvious non-melee weapon at the location by AccuracyFar, counting only weapons
	/// with ammunition for at least one use among the obvious items there. If any qualifies, it
	/// moves ScoreCollection's FirstItem from the location to the survivor as a task item and
	/// returns true; otherwise it changes nothing and returns false.
	/// </summary>
	public static bool GetFirearm(Task _t, Survivor s) {
		ScoreCollection<Item> scores = new ScoreCollection<Item>();
		foreach (Item item in _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Item.GameItemTypes.Weapon)) {
			Item.WeaponProperties w = item.GetProperty<Item.WeaponProperties>();
			if (!(w.IsMelee) && BattleManager.SufficientAmmoForWeapon(item, 1, _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious))) {
				scores.Add(item, w.AccuracyFar);
			}
		}
		if (scores.Count > 0) {
			Item preferred = scores.FirstItem;
			_t.Location.RemoveItem(preferred);
			s.Items.AddTaskItem(preferred, _t);
			return true;
		}
		return false;
	}

	#endregion

}
