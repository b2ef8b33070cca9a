using Tortevik;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;

public partial class CoreFunctions
{
	public static string SurvivorDescriber(Tortevik.SurvivorManager.Survivor s)
	{
		var name = s.Name;
		var occupation = s.Occupation.Name.ToLower();
		var VAWGStat = SurvivorDescribers.GetBestVAWGStat(s);
		var motivation = SurvivorDescribers.GetTopMotivation(s);
		var helpfulness = SurvivorDescribers.GetTaskChampionString(s);
		var education = SurvivorDescribers.GetEducationString(s);
		var age = s.Age + "";
		var sexuality = SurvivorDescribers.GetSexualityString(s);
		var wealth = SurvivorDescribers.GetWealthString(s);
		var prejudice = GetPrejudiceAsString(s);
		var result = s.Name + " was " + HelperFunctions.AorAnWithString(occupation).ToLower() + ". ";
		result += s.HeShe() + " is " + age + ", " + sexuality + ", " + education + " and " + wealth + ". ";
		result += "\n\n" + s.HeShe() + " is " + VAWGStat + ", " + motivation;
		if (helpfulness != null && helpfulness != "" && helpfulness != " ")
		{
			result += ", and is most useful " + helpfulness + ". ";
		}
		else
		{
			result += ", but is not especially useful at anything. ";
		}
		if (prejudice != null)
		{
			result += "\n\n" + s.HeShe() + " " + prejudice + ". ";
		}
		return result;
	}

	private static string GetPrejudiceAsString(Tortevik.SurvivorManager.Survivor s)
	{
		var ageRelatedPrejudice = new Dictionary<string, string>()
		{
			{"MiddleAgedPeople", "the middle-aged"},
			{"OlderPeople", "the elderly"},
			{"YoungerPeople", "young people"}
		};
		var ancestryRelatedPrejudice = new Dictionary<string, string>()
		{
			{"African", "racist"},
			{"CentralAndSouthAsian", "racist"},
			{"EastAsian", "racist"},
			{"European", "racist"},
			{"MiddleEastern", "racist"},
			{"NativeAmerican", "racist"},
			{"Oceanian", "racist"},
		};
		var educationRelatedPrejudice = new Dictionary<string, string>()
		{
			{"HighSchool", "uneducated"},
			{"PrimarySchool", "uneducated"},
			{"Uneducated", "uneducated"},
			{"Tertiary", "educated"},
			{"University", "educated"},
		};
		var sexualityRelatedPrejudice = new Dictionary<string, string>()
		{
			{"Gay", "gay people"},
			{"Straight", "straight people"}
		};
		var sexRelatedPrejudice = new Dictionary<string, string>()
		{
			{"Female", "women"},
			{"Male", "men"}
		};
		var wealthRelatedPrejudice = new Dictionary<string, string>()
		{
			{"MiddleClass", "the middle-class"},
			{"Poor", "the poor"},
			{"Rich", "the wealthy"}
		};
		string finalString = null;
		foreach (string prejudice in s.Prejudices)
		{
			if (ageRelatedPrejudice.ContainsKey(prejudice))
			{
				finalString += "distrusts " + ageRelatedPrejudice[prejudice];
			}
			else if (ancestryRelatedPrejudice.ContainsKey(prejudice))
			{
				finalString += "claims " + s.HeShe().ToLower() + " isn't racist, " + s.HeShe().ToLower() + " just doesn't like the look of " + GetSurvivorsOfAncestry(prejudice);
			}
			else if (educationRelatedPrejudice.ContainsKey(prejudice))
			{
				string value = educationRelatedPrejudice[prejudice];
				if (value == "uneducated")
				{
					finalString += "is dismissive of the uneducated. ";
				}
				else if (value == "educated")
				{
					finalString += "is suspicious of intellectuals. ";
				}
			}
			else if (sexualityRelatedPrejudice.ContainsKey(prejudice))
			{
				finalString += "doesn't accept " + sexualityRelatedPrejudice[prejudice];
			}
			else if (sexRelatedPrejudice.ContainsKey(prejudice))
			{
				finalString += "is uncomfortable around " + sexRelatedPrejudice[prejudice];
			}
			else if (wealthRelatedPrejudice.ContainsKey(prejudice))
			{
				finalString += "has a lingering prejudice toward " + wealthRelatedPrejudice[prejudice];
			}
		}
		return finalString;
	}

	/// <summary>
	/// Returns the group of survivors with the ancestry given via enumeration (as a human-readable string).
	/// </summary>
	/// <param name="ancestry">The ancestry</param>
	/// <returns>The survivor names as printable string</returns>
	private static string GetSurvivorsOfAncestry(string ancestry)
	{
		// convert to enumeration first
		var ancestryRelatedPrejudice = new Dictionary<string, Tortevik.SurvivorManager.Ancestries>()
		{
			{"African", Tortevik.SurvivorManager.Ancestries.African},
			{"CentralAndSouthAsian", Tortevik.SurvivorManager.Ancestries.CentralAndSouthAsian},
			{"EastAsian", Tortevik.SurvivorManager.Ancestries.EastAsian},
			{"European", Tortevik.SurvivorManager.Ancestries.European},
			{"MiddleEastern", Tortevik.SurvivorManager.Ancestries.MiddleEastern},
			{"NativeAmerican", Tortevik.SurvivorManager.Ancestries.NativeAmerican},
		};
		if (!ancestryRelatedPrejudice.ContainsKey(ancestry))
		{
			return "some people";
		}

		// search all survivors
		var survivorsOfAncestry = new Tortevik.SurvivorManager.SurvivorCollection();
		foreach (var s in Tortevik.GameState.Survivors.LivingSurvivors)
		{
			if (s.Ancestry == ancestryRelatedPrejudice[ancestry])
			{
				survivorsOfAncestry.Add(s);
			}
		}
		if (survivorsOfAncestry.Count == 0)
		{
			return "some people";
		}

		return survivorsOfAncestry.ToString();
	}

	/// <summary>
	/// Applies experience and relationship changes caused by a battle.
	/// </summary>
	/// <param name="loc">The location where battle took place</param>
	/// <param name="br">The result from the battle that took place</param>
	public static void ProcessBattleRelationshipsForLocation(Tortevik.LocationManager.Location loc, Tortevik.BattleManager.BattleResult br)
	{
		// create a parser for the results so we can more accurately describe the battle
		var bnr = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);

		// one tiny (positive) point of experience for each individual survivor that killed a zombie
		br.SurvivorsAlive.ApplyPositiveExperience(0.1f * bnr.GetTotalZombiesKilled(), br);

		// let the combat traumatise survivors
		foreach (var s in br.SurvivorsAlive)
		{
			if (br.SurvivorBattleResults.ContainsKey(s))
			{
				foreach (Tortevik.SurvivorManager.Survivor.DamageResult dr in br.SurvivorBattleResults[s].AttacksFromZombiesResults)
				{
					HelperFunctions.HatesEveryoneAtLocationFromCombat(loc, s, 0.5f * dr.Injuries.Count, br);
				}
			}

			if (br.SurvivorsInfected.Contains(s))
			{
				HelperFunctions.HatesEveryoneAtLocationFromCombat(loc, s, 1, br);
			}
		}
		foreach (Tortevik.SurvivorManager.Survivor s in br.SurvivorsKilled)
		{
			HelperFunctions.AdjustRelationshipOnDeathFromCombat(br.SurvivorsAlive, s, br);
		}
	}

	/// <summary>
	/// Organises the results of a battle into a coherent narrative for display.
	/// </summary>
	/// <param name="loc">The location where battle took place</param>
	/// <param name="br">The result from the battle that took place</param>
	public static void ProcessBattleResultsForLocation(Tortevik.LocationManager.Location loc, Tortevik.BattleManager.BattleResult br)
	{
		// create a parser for the results so we can more accurately describe the battle
		var bnr = new Tortevik.BattleManager.BattleNarrativeParser(br, loc);

		// set the surviving survivors as those who are still marked as survivors at the location
		br.SurvivorsAlive = loc.Survivors;

		// diagnostic print
		#region diagnostic print

		string battleString = null;
		battleString += "\n\n===========================================";
		battleString += "\nTURN BATTLE RESULT\n";
		battleString += "\nSurvivors won (alt): " + SurvivorsWonAlt(br, loc);
		battleString += "\nSurvivors killed: " + br.SurvivorsKilled;
		battleString += "\nSurvivors remaining (br): " + br.SurvivorsAlive;
		battleString += "\nSurvivors at loc: " + loc.Survivors;
		battleString += "\nRemaining zombies: " + RemainingZombies(br, loc);
		battleString += "\nKilled zombies: " + bnr.GetTotalZombiesKilled();
		battleString += "\nTotal zombies involved: " + bnr.GetTotalZombiesInvolved();
		battleString += "\n===========================================";

		string battleSummary = null;

		#endregion
		// collate rooms where survivors have perished and who perished in them
		var everyone = new SurvivorManager.SurvivorCollection();
		everyone.AddRange(br.SurvivorsAlive);
		everyone.AddRange(br.SurvivorsKilled);
		var killedSurvivorsByRoom = CombatHelpers.PerishedSurvivorsByRoom(br);

		// collate rooms where zombies have been killed
		var killedZombiesByRoom = CombatHelpers.KilledZombiesByRoom(br, everyone, loc);

		// sort the rooms into singular decreasing order by carnage; the rooms with the greatest number of deaths are at [0] in the list
		var rooms_c = CombatHelpers.BattleRoomsSortedByCarnage(br, killedSurvivorsByRoom, killedZombiesByRoom);

		// per-room description of zombie killing blows, if any
		var zombieKillingBlows = ZombieKillingBlowsStringsPerRoom(br, bnr, rooms_c, everyone);

		// per-room description of survivor deaths, if any
		var survivorDeaths = SurvivorDeathStringsByRoom(br, bnr, rooms_c, everyone);

		// per-room description of fired traps, if any
		var firedTraps = CombatHelpers.GetFiredTrapStringPerRoom(br, rooms_c);

		// equip survivors still standing
		GearHelper.FitSurvivors(everyone, br.ProtectiveItemsEquipped, loc, true);
		var fitoutString = GearHelper.FitoutPrepString(everyone);

		// injury string from who the last zombie killed
		var latestInjuries = CombatHelpers.GetLatestInjuriesString(br, bnr, br.SurvivorsAlive, "main battle");

		// where were survivors coming to breach
		var breachReport = BreachReportByRoom(br, bnr);

		// where did barricades hold
		var barricadeReport = BarricadeReportString(br, bnr, loc);

		// did zombies still inside or nearby come to collected
		var remainingZombieReport = RemainingZombieReport(br, bnr, loc);

		List<string> descriptionParts = new List<string>();

		// pre-battle setup effects for a location
		if (br.InformationStrings.ContainsKey("PreBattleSetupForLocation") && breachReport != null && breachReport != "")
		{
			// add reasons if breaching was taking place and also some zombies came to collect
			descriptionParts.Add(br.InformationStrings["PreBattleSetupForLocation"]);
		}
		else if (br.InformationStrings.ContainsKey("PreBattleSetupForLocation") && br.AreSurvivorsBreaching == true)
		{
			// add reasons if breaching was taking place
			descriptionParts.Add(br.InformationStrings["PreBattleSetupForLocation"]);
		}

		// report breaches at entrances that survivors made
		if (breachReport != null && breachReport != "")
		{
			descriptionParts.Add(breachReport);
		}

		// include any single-line extra prepend strings
		foreach (string s in br.SurvivorCombatGroupStrings)
		{
			descriptionParts.Add(s);
		}

		// include any single-line extra prepend strings
		foreach (string s in br.PrependStrings)
		{
			descriptionParts.Add(s);
		}

		// report on equipment fitout state (it's always something...)
		descriptionParts.Add(fitoutString);

		// describe the deaths of survivors and the killing blows of zombies happening in rooms of the location
		var narrativesInRooms = new List<string>();
		foreach (var room in rooms_c) // rooms in order of most carnage first
		{
			var localParts = new List<String>();

			// in a given room describe the specific context of zombies being killed
			if (firedTraps.ContainsKey(room))
			{
				var firedTrapString = firedTraps[room];
				if (firedTrapString != null && firedTrapString != "")
				{
					localParts.Add(firedTrapString);
				}
			}

			// in a given room describe the zombie killing blows being given
			if (zombieKillingBlows.ContainsKey(room))
			{
				var zkbroomString = zombieKillingBlows[room];
				if (zkbroomString != null && zkbroomString != "")
				{
					localParts.Add(zkbroomString);
				}
			}

			// in a given room describe where survivors are dying (if they are on the battlefield)
			if (survivorDeaths.ContainsKey(room))
			{
				var rsdString = survivorDeaths[room];
				if (rsdString != null && rsdString != "")
				{
					localParts.Add(rsdString);
				}
			}

			// safety check of there is info to local room narratives
			if (localParts.Count > 0)
			{
				var localList = new List<string>();

				// include a prefix before every list of parts
				string prefixString = null;
				if (narrativesInRooms.Count == 0)
				{
					prefixString = "Most of the fighting took place in the ";
				}
				else if (rooms_c.Count == 2)
				{
					prefixString = "Meanwhile in the ";
				}
				else if (rooms_c.Count >= 3)
				{
					prefixString = "In the ";
				}
				prefixString += room.Name.ToLower() + "... " + localParts[0];
				localParts.RemoveAt(0);
				localList.Add(prefixString);

				// add everything left after first string removed
				localList.AddRange(localParts);

				// add each string part to the narrative
				narrativesInRooms.AddRange(localList);
			}
		}

		// if there are per-room specific strings to use...
		if (narrativesInRooms.Count > 0)
		{
			// ...and no one was killed, proceed to add them regardless
			if (br.SurvivorsKilled.Count == 0)
			{
				// narrativesInRooms may have been padded out above in first foreach loop
				foreach (string specificString in narrativesInRooms)
				{
					descriptionParts.Add(specificString);
				}
			}
			else // otherwise describe collated casualties in detail by group too
			{
				// describe the deaths of survivors in combat groups (e.g. Group A fought through the kitchen)
				bool singleRoomCarnage = false;
				var roomsSurvivorsDiedIn = br.GetRoomsSurvivorsKilledZombiesIn().Union(br.GetRoomsSurvivorsDiedIn()).ToList();
				if (roomsSurvivorsDiedIn.Count() == 1)
				{
					// only one room worth of fighting took place, add casualties by group after first sentence
					// adding a statement saying all the fighting took place in a single room
					descriptionParts.Add("All the fighting took place in the " + roomsSurvivorsDiedIn[0].Name.ToLower() + ". ");
					singleRoomCarnage = true;
				}

				List<string> casualtyLines = CombatHelpers.SurvivorBySurvivorCombatReport(br, bnr, everyone, killedSurvivorsByRoom, singleRoomCarnage);

				foreach (string s in casualtyLines)
				{
					descriptionParts.Add(s);
				}
			}
		}

		// describe just miscellaneous zombies who came to collect that weren't accounted for in any other room, there were killed
		if (bnr.GetTotalZombiesInvolved() > 0 && loc.Survivors.Count > 0) // survivors must have survived somehow, we're not disscussing a total wipeout
		{
			if (remainingZombieReport != null && remainingZombieReport != "") // make sure there is a remaining zombie report to make
			{
				descriptionParts.Add(remainingZombieReport);
			}
		}

		// describe zombies who were stopped from targeting entrances in the above
		if (barricadeReport != null && barricadeReport != "")
		{
			descriptionParts.Add(barricadeReport);
		}
		else if (bnr.GetTotalZombiesInvolved() == 0) // if all we have to report are zombies outside damaging barricades, no involvement came from within...
		{
			string barricadesAttackedString = GetAttackedBarricadesAsString(br, bnr, loc);
			if (barricadesAttackedString != null)
			{
				descriptionParts.Add(barricadesAttackedString);
			}
		}

		// describe injuries caused by last zombie to die
		if (latestInjuries != null && latestInjuries != "")
		{
			descriptionParts.Add(latestInjuries);
		}

		// play audio associated with the fighting
		CombatHelpers.PlayBattleAudio(br, bnr, everyone, loc, true);

		#region diagnostic print

		Tortevik.DebugManager.Log.Write(battleString + "\n" + battleSummary, false);

		#endregion

		foreach (var part in descriptionParts)
		{
			DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(part, loc, DiaryManager.DiaryEntry.DiaryEntryPriorities.High));
		}

		// filter out absent relationship events and convert the strings to lines worth printing
		var relationshipLine = HelperFunctions.GetRelationshipChangesFromCombat(br, loc);

		// add the relationship changes as their own diary entry
		if (relationshipLine != "" && relationshipLine != null)
		{
			DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(relationshipLine, loc, DiaryManager.DiaryEntry.DiaryEntryPriorities.High));
		}

		// check for notes from scavengers in corpses of zombies that died
		if (bnr.GetTotalZombiesKilled() > 0 && loc.GetZombieCount() == 0 && loc.Survivors.Count > 0) // zombie count must be zero
		{
			for (int i = 0; i < bnr.GetTotalZombiesKilled(); i++)
			{
				if (GameManager.Random.Next(0, 999) == 0) // small chance per killed zombie to notice a note
				{
					RescueItemHelpers.ReceiveNoteFromCorpses(loc);
					return;
				}
			}
		}
	}

	/// <summary>
	/// Do pre-battle setup for a single location.
	/// </summary>
	/// <param name="loc">The location</param>
	/// <param name="br">The battle result object</param>
	public static void PreBattleSetupForLocation(Tortevik.LocationManager.Location loc, Tortevik.BattleManager.BattleResult br)
	{
		// collect spotters and patrols
		var spotterCollection = new Tortevik.SurvivorManager.SurvivorCollection();
		var patrolCollection = new Tortevik.SurvivorManager.SurvivorCollection();
		var thePatrol = (Tortevik.TaskManager.Task)null;
		foreach (var task in loc.ActiveTasks)
		{
			// who is in spotting tasks?
			if (task.Name == "Spot" || task.Name == "Snipe")
			{
				spotterCollection.AddRange(task.AssignedSurvivors.Where(s => { return !s.Dead; }));
			}

			// who is in patrols?
			if (task.Name == "Patrol")
			{
				thePatrol = task;
				patrolCollection.AddRange(task.AssignedSurvivors.Where(s => { return !s.Dead; }));
			}
		}

		var chanceOfPreparation = ((float)loc.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.Spotted).Count) / ((float)loc.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.All).Count);

		var preparedness = preparations.none;
		if (br.AreSurvivorsBreaching == true)
		{
			preparedness = preparations.breaching;
		}
		else if (chanceOfPreparation > 0.75)
		{
			preparedness = preparations.prepared;
		}
		else if (chanceOfPreparation > 0.50)
		{
			preparedness = preparations.minimal;
		}
		else
		{
			preparedness = preparations.none;
		}

		string whySurprised = null;
		if (preparedness == preparations.breaching)
		{
			// describe why survivors are there still
			var numZombiesAttackingOutside = loc.GetAdjacentZombies(Tortevik.LocationManager.Location.ZombieFilters.All).Count;
			var numZombiesInside = loc.GetZombieCount();
			var survivorsBreaching = new SurvivorManager.SurvivorCollection();
			survivorsBreaching.AddRange(loc.Survivors);
			whySurprised += survivorsBreaching.ToString() + " " + survivorsBreaching.WasWere().ToLower() + " still trying to clear out the " + HelperFunctions.NounToPlural(numZombiesInside, "one remaining zombie", "remaining zombies") + " inside the " + loc.Name.ToLower() + ". ";
			if (numZombiesAttackingOutside <= 1)
			{
				whySurprised += "There were few zombies outside the place. ";
			}
			else if (numZombiesAttackingOutside <= 5)
			{
				whySurprised += "A small mob had gathered outside the place. ";
			}
			else if (numZombiesAttackingOutside <= 15)
			{
				whySurprised += "A large mob had gathered outside the place. ";
			}
			else
			{
				whySurprised += "Zombies were massing outside the place, waiting to swarm in. ";
			}
		}
		else if (preparedness == preparations.prepared)
		{
			// add a buff so survivors from this location have enhanced grit and are more knowledgeable about the battle they are entering
			foreach (Tortevik.SurvivorManager.Survivor s in loc.Survivors)
			{
				var gritBuff = (int)Math.Ceiling(s.Statistics.Grit.BaseValue * 1.5f);
				s.Statistics.Grit.AddModifier("Battle preparedness", 10, gritBuff);

				var acumenBuff = (int)Math.Ceiling(s.Statistics.Acumen.BaseValue * 1.5f);
				s.Statistics.Acumen.AddModifier("Battle preparedness", 10, acumenBuff);
			}

			// describe how survivor prepared
			var person = "We";
			var pronoun = HelperFunctions.NounToPlural(CombatHelpers.GetAllZombiesPassedThroughEntrances(br), "it", "them");
			if (loc.Survivors.Count == 1) // just one person
			{
				person = loc.Survivors[0].Name;
			}
			var descs1 = new[] { "ready for a fight", "prepared for battle" };
			var descs2 = new[] { "saw them coming" };
			if (CombatHelpers.GetAllZombiesPassedThroughEntrances(br) == 1)
			{
				whySurprised += person + " " + loc.Survivors.WasWere().ToLower() + " " + descs1[GameManager.Random.Next(0, descs1.Length)] + ".\n";
			}
			else
			{
				whySurprised += person + " " + descs2[GameManager.Random.Next(0, descs2.Length)] + ".\n";
			}

			// add string describing why available patrols and spotters were inserted near entrance
			// A patrol from the barbershop was deployed here
			if (patrolCollection.Count > 0)
			{
				var patrolString = CombatHelpers.PreBattleThinRanksByPatrol(thePatrol);
				if (patrolString != null)
				{
					whySurprised += patrolString;
				}
			}

			// shore up entrances from furniture, remove furniture and barricades
			var furnitureInLoc = loc.GetAllItems().GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Furniture);
			furnitureInLoc.RemoveNonFurniture();
			var largestFurnitureItemRoom = new Tortevik.LocationManager.Location.Room();
			var largestFurnitureItemRoomEntrance = (Tortevik.LocationManager.Location.Entrance)null;
			var minStrength = 100; // arbitrary number to work with first
			foreach (var entrance in loc.Entrances)
			{
				if (entrance.BarricadeStrength < minStrength && entrance.IsFullyBarricaded == false && entrance.IsWindow == false)
				{
					largestFurnitureItemRoomEntrance = entrance;
					minStrength = entrance.BarricadeStrength;
				}
			}
			if (largestFurnitureItemRoomEntrance != null)
			{
				// only relocate furniture to apply a buff if there are surivors to see it
				if (spotterCollection.Count > 0)
				{

					// find a piece of furniture on which we could rest a barricade to use
					var theFurniture = new Tortevik.ItemManager.Item();
					foreach (var item in furnitureInLoc)
					{
						var fp = item.GetProperty<ItemManager.Item.FurnitureProperties>();
						if (fp.Size == ItemManager.Item.FurnitureProperties.FurnitureSize.Large)
						{
							theFurniture = item;
							var fr = item.GetContainingRoom();
							largestFurnitureItemRoomEntrance.AddBarricadeModifier("Temp furniture barricade", 50, Tortevik.LocationManager.Location.Entry.EntryBarricadeQualities.Moderate, 59);
							furnitureInLoc.Remove(theFurniture);
							theFurniture.Destroy();
							break;
						}
					}

					whySurprised += "\n" + spotterCollection.ToString() + " " + spotterCollection.WasWere().ToLower() + " watching for zombies at the time ";
					if (theFurniture.Name == "")
					{
						whySurprised += "but could not find anything to reinforce the entrances. ";
					}
					else
					{
						whySurprised += "and moved a " + theFurniture.Name.ToLower() + " in front of the " + largestFurnitureItemRoomEntrance.LeadsToRoom.Name.ToLower() + " entrance, ";
						whySurprised += "giving us more time to get into position. ";
					}
				}
			}
		}
		else if (preparedness == preparations.minimal)
		{
			if (spotterCollection.Count > 0)
			{
				whySurprised += "Although " + spotterCollection.ToString() + " " + spotterCollection.WasWere().ToLower() + " looking for zombies,  we were still caught off guard, ";
			}
			else
			{
				whySurprised += "Without any spotters we had little chance of preparing ourselves, ";
			}
			whySurprised += "but we managed to scramble into some defensive positions. ";

			// add string describing why available patrols and spotters were inserted near entrance
			// A patrol from the barbershop was deployed here
			if (patrolCollection.Count > 0)
			{
				var patrolString = CombatHelpers.PreBattleThinRanksByPatrol(thePatrol);
				if (patrolString != null)
				{
					whySurprised += "\n";
					whySurprised += patrolString;
					whySurprised += "\n";
				}
			}

			// add a buff so survivors from this location have enhanced grit and are more knowledgeable about the battle they are entering
			foreach (Tortevik.SurvivorManager.Survivor s in loc.Survivors)
			{
				var gritBuff = (int)Math.Ceiling(s.Statistics.Grit.BaseValue * 1.5f);
				s.Statistics.Grit.AddModifier("Battle preparedness", 5, gritBuff);

				var acumenBuff = (int)Math.Ceiling(s.Statistics.Acumen.BaseValue * 1.5f);
				s.Statistics.Acumen.AddModifier("Battle preparedness", 5, acumenBuff);
			}
		}
		else if (preparedness == preparations.none)
		{
			if (spotterCollection.Count > 0)
			{
				whySurprised += "Despite " + spotterCollection.ToString() + " spotting for zombies, we were caught off guard.";
			}
			else
			{
				whySurprised += "Without any spotters to warn us, we were caught off guard. ";
			}
		}

		// update descriptions
		br.InformationStrings["PreBattleSetupForLocation"] = whySurprised;

		Tortevik.DebugManager.Log.Write("Pre-battle setup executed for location: " + whySurprised, false);

		CombatHelpers.ApplyLocationOccupationCombatBonuses(loc, loc.Survivors);
	}

	/// <summary>
	/// Returns a human-readable list of barricades affected and rooms they leat to.
	/// </summary>
	/// <param name="br">The result of the battle</param>
	/// <param name="bnr">The narrative parser helper for the result</param>
	/// <param name="loc">The location where the survivors were held up</param>
	/// <returns></returns>
	private static string GetAttackedBarricadesAsString(Tortevik.BattleManager.BattleResult br, Tortevik.BattleManager.BattleNarrativeParser bnr, Tortevik.LocationManager.Location loc)
	{
		// failing to damage any barricades
		var roomsCount = new Dictionary<string, int>();
		foreach (System.Collections.Generic.KeyValuePair<Tortevik.LocationManager.Location.Entrance, Tortevik.BattleManager.BarricadeResult> result in br.BarricadeResults)
		{
			if (!roomsCount.ContainsKey(result.Key.LeadsToRoom.Name))
			{
				roomsCount.Add(result.Key.LeadsToRoom.Name, 0);
			}
			roomsCount[result.Key.LeadsToRoom.Name]++;
		}

		var rooms = new List<string>();
		foreach (var v in roomsCount.Keys)
		{
			rooms.Add(v);
		}

		string attackedBarricadesString = null;
		if (roomsCount.Count == 1)
		{
			var isAre = "was";
			var numberAgreement = "A barricade";
			var pronoun = "it";
			if (roomsCount[rooms[0]] > 1)
			{
				isAre = "were";
				numberAgreement = "Barricades";
				pronoun = "they";
			}
			attackedBarricadesString = numberAgreement + " blocking the " + rooms[0].ToLower() + " " + isAre + " attacked, but " + pronoun + " held firm.";
		}
		else if (roomsCount.Count > 1)
		{
			var rs = new List<string>();
			foreach (var v in roomsCount.Keys)
			{
				rs.Add(v);
			}
			var roomsString = InternalExtensions.GetStringSeq(rs);
			attackedBarricadesString = "Barricades leading to the " + roomsString.ToLower() + " were attacked, but they held firm. ";
		}

		return attackedBarricadesString;
	}
}
