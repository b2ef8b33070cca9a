/*
 * Static helpers for a zombie-survival simulation. They turn game state into narrative text, pick
 * random outcomes and move survivors, work out relationship changes after fights, and format
 * strings and debug output. The only shared state they use is GameManager.Random, the
 * GameState.Globals dictionary, the location and survivor objects they are given, and the
 * relationship store in SurvivorManager. The combat-relationship methods form a chain:
 * GetRelationshipChangesFromCombat gets the Happy/Unhappy pair lists from
 * GetRelationshipChangesFromCombatInPairs. It then tries the narrower narrative builders in a
 * fixed order and returns the first one that produces text. Small text utilities such as
 * GetStringSeq, NounToPluralWithCount and CauseInjury are reused by the larger narrative methods
 * in this class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;
using static Tortevik.LocationManager;
using static Tortevik.LocationManager.Location;
using static Tortevik.TaskManager;
using static Tortevik.BattleManager;
using Collections = Tortevik.GameManager.Collections;

using System.Windows.Forms;
public class HelperFunctions
{

    public static string GetRandomRadioFrequency()
	{
		// Next's upper bound is exclusive, so the number always has exactly five digits (10000 to
		// 99998). This lets the fixed character slices below always succeed.
		int number = GameManager.Random.Next(10000,99999);
		string frequency = number.ToString();
		// The first three digits become the whole part and the last two the fraction, so 12345
		// becomes " 123.45". The leading space is part of the returned value.
		string whole = new string(frequency.ToCharArray(0,3));
		string fraction = new string(frequency.ToCharArray(3,2));
		frequency = " " + whole.ToString() + "." + fraction.ToString();
		return frequency;
	}
	/// <summary>
	/// Overwrites each survivor's occupation entry in task.Knowledge, so survivors who share an
	/// occupation leave the value of the last one processed. The stored value is magnitude times
	/// effectiveness, clamped to the min/max range. With the defaults, an effectiveness of 0.5
	/// gives 1.5, which is raised to 2.0, and 2.5 gives 7.5, which is lowered to 6.0.
	/// </summary>
	public static void AdjustTaskKnowledge(SurvivorCollection ss, Task task, float magnitude = 3.0F, float min_knowledge = 2.0f, float max_knowledge = 6.0f)
	{
		foreach (Survivor s in ss)
		{
			if (!task.Knowledge.ContainsKey(s.Occupation.Name))
			{
				task.Knowledge[s.Occupation.Name] = 0.0F;
			}
			float values = 0.0F;
			float effectiveness = magnitude * TaskManager.CalculateSurvivorEffectivenessForTask(task, s, 1.0F);
			values = (float)effectiveness.Clamp(min_knowledge, max_knowledge);
			task.Knowledge[s.Occupation.Name] = values;
		}
	}
	public static void SetFuzzyImpromptuDeathCap()
	{
		// Next(1, 100) yields 1 to 99. So the cap is 2 for 75 of 99 rolls, 3 for 13 rolls (12 to
		// 24), 4 for 6 rolls (6 to 11) and 5 for 5 rolls (1 to 5). Higher caps are increasingly
		// rare.
		int roll = GameManager.Random.Next(1, 100);
		int cap = -1;
		if (roll >= 25)
		{
			cap = 2;
		}
		else if (roll >= 12)
		{
			cap = 3;
		}
		else if (roll >= 6)
		{
			cap = 4;
		}
		else
		{
			cap = 5;
		}
		// Only stores the cap; this method does not enforce it.
		BattleManager.SurvivorDeathCapForNextImpromptuBattle = cap;
	}
	/// <summary>
	/// Writes at most one shower diary entry per location for the whole game. Locations already
	/// reported are remembered in a list kept in GameState.Globals under "LocationShowerReports",
	/// which is created on first use.
	/// </summary>
	public static void OutputShowerCountEntry(Survivor s, Location loc)
	{
		if (!GameState.Globals.ContainsKey("LocationShowerReports"))
		{
			GameState.Globals["LocationShowerReports"] = new List<Location>();
		}
		List<Location> reported_locations;
		reported_locations = (List<Location>)GameState.Globals["LocationShowerReports"];
		if (!reported_locations.Contains(loc))
		{
			reported_locations.Add(loc);
			GameState.Globals["LocationShowerReports"] = reported_locations;
			int shower_count;
			// Only furniture that is Obvious and named exactly "Shower" is counted, so hidden
			// showers or differently named ones add nothing.
			shower_count = loc.GetAllItems().Where(furniture => furniture.CurrentVisibility == Item.ItemDistributionRule.GameItemVisibility.Obvious).Where(furniture => furniture.ItemTypes.Contains(Item.GameItemTypes.Furniture)).Where(furniture => furniture.Name == "Shower").ToList().Count;
			string shower_text = null;
			// Bands: more than 5 gives "plenty", 0 gives "no working", 1 gives "only one", and 2
			// to 5 gives the count in words from Utility.ToWord.
			if (shower_count > 5)
			{
				shower_text = "Are plenty of showers";
			}
			else
			{
				if (shower_count == 0)
				{
					shower_text = "Are no working showers";
				}
				else
				{
					if (shower_count == 1)
					{
						shower_text = "Is only one shower";
					}
					else
					{
						shower_text = "Are " + Utility.ToWord(shower_count) + " showers";
					}
				}
				;
			}
			// The phrase is lower-cased in full here, so the capital on each band's text above
			// only matters if that text is reused elsewhere.
			string entry = s.Name + " notes there " + shower_text.ToLower() + " at the " + loc.Name.ToLower() + ". ";
			DiaryManager.AddEntry(loc, entry);
		}
	}
	/// <summary>
	/// The combat routine must write its BattleResult into GameState.Globals under
	/// battle_result_global before it returns. This loop reads that key right after each call, so a
	/// routine that stores its result elsewhere would leave stale or missing data. Every run uses
	/// the survivors at the currently selected location, and passes true as the routine's third
	/// argument.
	/// </summary>
	public static void RunImpromptuSimulationWithCurrentSettings(Func<SurvivorCollection, Location, bool, string> combat_routine, string title, string battle_result_global)
	{
		Location location = GameState.Locations.SelectedLocation;
		// Stored as a float so the averages below use floating-point division. With 500 runs, 275
		// wins gives 0.55.
		float iterations = 500.0F;
		float killed = 0;
		float injured = 0;
		float infected = 0;
		float wins = 0;
		float enemies_killed = 0;
		for (int i = 0; i < iterations; i++)
		{
			combat_routine(location.Survivors,location,true);
			BattleResult result;
			result = (BattleResult)GameState.Globals[battle_result_global];
			BattleNarrativeParser parser;
			parser = new BattleNarrativeParser(result, location);
			wins += (result.SurvivorsWon) ? 1 : 0;
			// A parser is built for each result only so CombatHelpers can list the injuries from
			// that battle. The count of injured survivors, not of injuries, is added.
			injured += CombatHelpers.GetLatestSurvivorInjuriesAsDictionary(result, parser, result.SurvivorsAlive).Count;
			infected += result.SurvivorsInfected.Count;
			killed += result.SurvivorsKilled.Count;
			enemies_killed += result.EnemySurvivorsKilled.Count;
		}
		DebugHelper helper = new DebugHelper(title, 30);
		helper.Add("Survivors killed per fight",(killed / iterations));
		helper.Add("Injured survivors per fight", (injured / iterations));
		helper.Add("Infections per fight", (infected / iterations));
		helper.Add("Enemies killed per fight", (enemies_killed / iterations));
		// Only the win rate is formatted as a percentage; the other figures are raw averages per
		// fight.
		helper.Add("Survivor wins", (wins / iterations).ToString("#.#%"));
		helper.OutputToDebugger();
	}
	/// <summary>
	/// Whole days since the start date, truncated toward zero. If 2.9 days have passed,
	/// days_elapsed is 2, so day 3 is not yet open. After that the window stays open for good.
	/// </summary>
	public static bool AttackWindowOpen(int day)
	{
		int days_elapsed;
		days_elapsed = (int)(GameManager.CurrentDate - GameManager.StartDate).TotalDays;
		if (days_elapsed < day)
		{
			return false;
		}
		return true;
	}
	/// <summary>
	/// Same day check as the overload above, plus the current hour must equal hour exactly. Once
	/// the day is reached, this is true for only one hour in each day.
	/// </summary>
	public static bool AttackWindowOpen(int day, int hour)
	{
		int days_elapsed;
		days_elapsed = (int)(GameManager.CurrentDate - GameManager.StartDate).TotalDays;
		if (days_elapsed < day)
		{
			return false;
		}
		if (GameManager.CurrentDate.Hour != hour)
		{
			return false;
		}
		return true;
	}
	/// <summary>
	/// Builds the fire narrative and also carries out its effects. It may kill adjacent zombies,
	/// kill or injure a survivor, and change relationships. It then moves the survivors who escape,
	/// marks the location inaccessible, plays a sound and makes noise. text starts as null; C#
	/// string concatenation treats null as empty, so += works from the first line.
	/// </summary>
	public static string DoLocationDestroyAndScatter(Location loc, SurvivorCollection s_s, string aggressor, bool singular = false)
	{
		string text = null;
		if (loc.LocationType == LocationTypes.Bar)
		{
			text += "The bar burst into flames as the " + aggressor + " entered. ";
		}
		else
		{
			text += s_s.NameOrWe() + " set the gasoline alight. ";
		}
		;
		text += "The " + aggressor + " " + ((singular) ? "was" : "were") + " engulfed in the fire. ";
		ZombieCollection adjacent_zombies;
		adjacent_zombies = loc.GetAdjacentZombies(Location.ZombieFilters.All);
		// Adjacent zombies all die together, and only on a coin flip (NextDouble above 0.5).
		if (adjacent_zombies.Count > 0 && GameManager.Random.NextDouble() > 0.50F)
		{
			text += "The fire spread outside, taking out " + NounToPluralWithCount(adjacent_zombies.Count, "zombie", "zombies") + " before the flames died down. ";
			adjacent_zombies.ToList().ForEach(z => z.Kill());
		}
		SurvivorCollection escapees;
		// escapees starts as a copy of the whole group. Anyone who dies below is removed from it,
		// so only the living are evacuated at the end.
		escapees = new SurvivorCollection(s_s);
		Location.Room room;
		// The room and entrance are picked up front but only used in the clean-escape narrative. A
		// null entrance falls back to a generic "left the location" line.
		room = loc.GetRandomRoom(true);
		Location.Entrance entrance;
		entrance = room.GetRandomEntrance();
		var enemy_pair = s_s.GetEnemyPair(false, 3.0f);
		SurvivorCollection s_s_unhappy;
		
		string bonus_occupation;
		// A survivor whose occupation gives a bonus at this location becomes the guide. A guide
		// halves the base mishap chance and can save a group that has a mishap.
		bonus_occupation = CombatHelpers.CheckLocationOccupationCombatBonuses(loc, s_s);
		Survivor guide = null;
		if (bonus_occupation != null)
		{
			guide = s_s.GetRandom(bonus_occupation);
		}
		;
		float mishap_chance;
		mishap_chance = 25.0F;
		if (guide != null)
		{
			mishap_chance *= 0.5F;
		}
		;
		if (s_s.Count > 1)
		{
			// Poor relationships raise the chance. For example, with no guide and an average score
			// of 6, the chance is 25 + (1 - 0.6) * 50 = 45; with a guide it is 12.5 + 20 = 32.5.
			// The cap of 95 keeps some chance of a clean escape even at an average of 0.
			mishap_chance += (1.0F - s_s.GetAverageRelationshipScore() / 10.0F) * 50.0F;
			mishap_chance = Math.Min(95.0F, mishap_chance);
			if (GameManager.Random.Next(0,100) < mishap_chance)
			{
				text += "\n\nWe weren't as coordinated as we should have been. ";
				// Even with a guide, the rescue only happens on a coin flip; otherwise the mishap
				// goes ahead.
				if (guide != null && GameManager.Random.Next(0,2) == 0)
				{
					text += "Lucky for us, " + guide.Name + " knew " + guide.HisHer().ToLower() + " way around the place and we made it out alive. ";
				}
				else
				{
					if (enemy_pair != null)
					{
						text += "\n\nDuring the escape, " + enemy_pair[0].Name + " stumbled and fell. ";
						// With three or more survivors, the fallen survivor dies. The others split
						// into those upset by the death and those unmoved. The survivor who left
						// them behind is taken out of both groups so they are not narrated about
						// their own act.
						if (s_s.Count > 2)
						{
							text += enemy_pair[1].Name + " said " + enemy_pair[1].HeShe().ToLower() + " had no choice but to leave " + enemy_pair[0].HimHer().ToLower() + ". ";
							enemy_pair[0].Kill(Survivor.DeathCauses.ZombieInfection);
							escapees.Remove(enemy_pair[0]);
							List<SurvivorCollection> groups;
							groups = s_s.AdjustRelationshipsOnDeathAndGetGroups(enemy_pair[0]);
							SurvivorCollection s_s_happy;
							s_s_happy = groups[0];
							s_s_unhappy = groups[1];
							if (s_s_happy.Contains(enemy_pair[1]))
							{
								s_s_happy.Remove(enemy_pair[1]);
							}
							;
							if (s_s_unhappy.Contains(enemy_pair[1]))
							{
								s_s_unhappy.Remove(enemy_pair[1]);
							}
							;
							if (s_s_happy.Count > 0)
							{
								text += s_s_happy.ToString() + " " + s_s_happy.IsAre().ToLower() + " distraught. ";
								text += s_s_happy.HeSheThey() + ((s_s_happy.Count > 1) ? " suspect " : " suspects ") + enemy_pair[1].Name + " left " + enemy_pair[0].Name + " behind on purpose. ";
							}
							;
							if (s_s_unhappy.Count > 0)
							{
								text += s_s_unhappy.ToString() + " " + s_s_unhappy.IsAre().ToLower() + " unmoved by the loss. ";
							}
							;
						}
						else
						{
							// With exactly two survivors, only this narrative line is added on
							// this path.
							text += enemy_pair[1].Name + " left " + enemy_pair[0].HimHer().ToLower() + " behind. ";
						}
						;
					}
					else
					{
						var victim = s_s.GetRandom();
						// When there is no enemy pair, a random survivor is trapped and killed 1
						// time in 5. Otherwise that survivor is injured through CauseInjury, whose
						// description is placed in the sentence.
						if (GameManager.Random.Next(0,5) == 0)
						{
							text += victim.Name + " got trapped in the " + loc.GetRandomRoom().Name.ToLower() + " and didn't make it out alive. ";
							victim.Kill("Dilemma | Trapped while escaping the fire");
							escapees.Remove(victim);
							text += "\n\n" + s_s.AdjustRelationshipsOnDeathWithString(victim);
						}
						else
						{
							text += victim.Name + " was injured during the escape and ended up with " + CauseInjury(victim,null,"Dilemma | Setting the bar on fire").ToLower() + ". ";
						}
						;
					}
					;
				}
				;
			}
			else
			{
				if (entrance != null)
				{
					text += escapees.NameOrCoupleOrWe() + " slipped out a " + ((entrance.IsWindow) ? "window" : "door") + " leading outside from the " + room.Name.ToLower() + ". ";
				}
				else
				{
					text += escapees.NameOrCoupleOrWe() + " quickly left the " + loc.Name.ToLower() + " without injury. ";
				}
				;
			}
			;
		}
		else
		{
			// A lone survivor gets no relationship term, so the chance is the base 25, or 12.5
			// with a guide.
			if (GameManager.Random.Next(0,100) < mishap_chance)
			{
				text += s_s[0].Name + " became trapped in the " + loc.GetRandomRoom().Name.ToLower() + " and didn't make it alive. ";
				escapees.Remove(s_s[0]);
				s_s[0].Kill("Dilemma | Trapped while escaping the fire");
			}
			else
			{
				if (entrance != null)
				{
					text += s_s[0].Name + " slipped out a " + ((entrance.IsWindow) ? "window" : "door") + " leading outside from the " + room.Name.ToLower() + ". ";
				}
				else
				{
					text += s_s[0].Name + " quickly left the " + loc.Name.ToLower() + " without injury. ";
				}
				;
			}
			;
		}
		;
		// Evacuation comes after all deaths so that the dead are already out of escapees. The
		// location is then closed off, and the noise is made at the burned location.
		EvacuateSurvivors(escapees, loc);
		loc.Inaccessible = true;
		AudioManager.Play("amb_19_bonfire_distract");
		loc.MakeMassiveNoise(MapManager.Loudness.VeryHigh);
		return text;
	}
	public static Collections.ScoreCollection<Location> GetLocationsWeightedForVehiclesAndParts(List<Location> excluded_locations = null)
	{
		List<Location> locations;
		locations = GameState.Locations.AllLocations.GetAccessible();
		if (excluded_locations != null)
		{
			locations = locations.Where(loc => !excluded_locations.Contains(loc)).ToList();
		}
		;
		Dictionary<LocationTypes, float> type_weights;
		type_weights = new Dictionary<LocationTypes, float>();
		type_weights.Add(LocationTypes.House, 0.15f);
		type_weights.Add(LocationTypes.Factory, 0.25f);
		type_weights.Add(LocationTypes.Store, 0.25f);
		type_weights.Add(LocationTypes.Hospital, 0.10f);
		type_weights.Add(LocationTypes.School, 0.10f);
		type_weights.Add(LocationTypes.Bank, 0.05f);
		float garage_weight;
		garage_weight = 0.25f;
		Collections.ScoreCollection<Location> scores;
		scores = new Collections.ScoreCollection<Location>();
		// Locations are added to the score collection in shuffled order.
		foreach (Location location in locations.Shuffled())
		{
			float weight;
			// Each location starts at 0.01 so that none has a weight of zero. A factory with a
			// loading dock scores 0.01 + 0.25 + 0.25 = 0.51; a type not in the table with no
			// garage stays at 0.01.
			weight = 0.01f;
			if (type_weights.ContainsKey(location.LocationType))
			{
				weight += type_weights[location.LocationType];
			}
			;
			if (location.Rooms.Where(room => room.Name == "Garage" ||room.Name == "Loading dock").Count() > 0)
			{
				weight += garage_weight;
			}
			;
			scores.Add(location,weight);
		}
		return scores;
	}
	/// <summary>
	/// Returns a broader phrase for three known task gerunds. Any other gerund gives null, so
	/// callers must handle a missing alternative.
	/// </summary>
	public static string GetAlternativeToGerund(Task task)
	{
		Dictionary<string, string> alternatives;
		alternatives = new Dictionary<string, string>();
		alternatives.Add("Patrolling outside", "Patrolling outside locations");
		alternatives.Add("Searching the location", "Searching locations");
		alternatives.Add("Repairing a vehicle", "Vehicle repairs");
		if (alternatives.ContainsKey(task.Gerund))
		{
			return alternatives[task.Gerund];
		}
		return null;
	}
	public static bool DilemmaPass(float chance_per_hour, int checks_per_hour = 60)
	{
		// Turns an hourly chance into a per-check chance, so that checks_per_hour independent
		// checks together succeed with about the hourly chance. For 0.5 per hour and 60 checks, 1
		// - 0.5^(1/60) is about 0.0115 per check. Chances above 1 are capped at 1, which makes
		// every check pass.
		float chance_per_check = 1.0f - (float)Math.Pow(1.0f - (float)Math.Min(1.0f,chance_per_hour),1.0f / checks_per_hour);
		return chance_per_check > GameManager.Random.NextDouble();
	}
	/// <summary>
	/// Picks a descriptive name prefix for an upgraded item, based on which property was improved
	/// and how close the bonus is to its maximum. A non-beneficial change always gives "Dud". A
	/// property with no entry in the chosen table gives "Modified".
	/// </summary>
	public static string GetModifiedItemPrefix(Item item, string property, int bonus, int max_bonus, bool benefit = true)
	{
		EntryBuilder entry = new EntryBuilder();
		entry.AddString("GETTING ITEM PREFIX");
		entry.AddString("ITEM: " + item.Name);
		entry.AddString("PROPERTY: " + property);
		entry.AddString("BONUS: " + bonus);
		entry.AddString("MAX BONUS: " + max_bonus);
		entry.AddString("BENEFIT: " + benefit);
		entry.WriteToDebugger();
		// The builder is cleared after the input dump, so the second write below contains only the
		// classification and result lines.
		entry.ClearEntries();
		if (! benefit)
		{
			return "Dud";
		}
		;
		Dictionary<string, string[]> melee_prefixes;
		melee_prefixes = new Dictionary<string, string[]>();
		// Melee tables have no Far entries, so a melee item's AccuracyFar or DamageFar change
		// falls back to "Modified". Tools have a two-entry ConditionBonus list, unlike the
		// three-entry lists elsewhere.
		melee_prefixes.Add("AccuracyClose", new string[] {"Jagged","Sharpened","Spiked"});
		melee_prefixes.Add("DamageClose", new string[] {"Jagged","Sharpened","Spiked"});
		melee_prefixes.Add("AccuracyNear", new string[] {"Weighted","Reinforced","Hardened"});
		melee_prefixes.Add("DamageNear", new string[] {"Weighted","Reinforced","Hardened"});
		Dictionary<string, string[]> firearm_prefixes;
		firearm_prefixes = new Dictionary<string, string[]>();
		firearm_prefixes.Add("AccuracyClose", new string[] {"Shortened","Bladed","Double-barrelled"});
		firearm_prefixes.Add("DamageClose", new string[] {"Shortened","Bladed","Double-barrelled"});
		firearm_prefixes.Add("AccuracyNear", new string[] {"Balanced","Compact","Recoilless"});
		firearm_prefixes.Add("DamageNear", new string[] {"Balanced","Compact","Recoilless"});
		firearm_prefixes.Add("AccuracyFar", new string[] {"Extended","Steady","Scoped"});
		firearm_prefixes.Add("DamageFar", new string[] {"Extended","Steady","Scoped"});
		Dictionary<string, string[]> tool_prefixes;
		tool_prefixes = new Dictionary<string, string[]>();
		tool_prefixes.Add("SpotBonus", new string[] {"Adjustable","Focused","Intense"});
		tool_prefixes.Add("BuildingBonus", new string[] {"Nifty","Handy","Precision"});
		tool_prefixes.Add("DemolitionBonus", new string[] {"Serious","Angry","Furious"});
		tool_prefixes.Add("BarricadingBonus", new string[] {"Heavy","Compound","Powerful"});
		tool_prefixes.Add("SearchBonus", new string[] {"Bright","Luminous","Glowing"});
		tool_prefixes.Add("CookingBonus", new string[] {"Coated","Combination","Expert"});
		tool_prefixes.Add("CleaningBonus", new string[] {"Scented","Fresh","Sparkling"});
		tool_prefixes.Add("MusicBonus", new string[] {"Tuned","Enchanting","Haunting"});
		tool_prefixes.Add("ExerciseBonus", new string[] {"Training","Adjustable","Extreme"});
		tool_prefixes.Add("AccuracyClose", new string[] {"Pernicious","Vicious","Terrifying"});
		tool_prefixes.Add("DamageClose", new string[] {"Pernicious","Vicious","Terrifying"});
		tool_prefixes.Add("AccuracyNear", new string[] {"Dangerous","Deadly","Devastating"});
		tool_prefixes.Add("DamageNear", new string[] {"Dangerous","Deadly","Devastating"});
		tool_prefixes.Add("RangedProtectionBonus", new string[] {"Defensive","Layered","Toughened"});
		tool_prefixes.Add("MeleeProtectionBonus", new string[] {"Defensive","Layered","Toughened"});
		tool_prefixes.Add("ConditionBonus", new string[] {"Patched up","Reconditioned"});
		Dictionary<string, string[]> prefixes;
		prefixes = new Dictionary<string, string[]>();
		// Any item whose primary type is not Weapon uses the tool table, whatever its actual type.
		if (item.PrimaryItemType == Item.GameItemTypes.Weapon)
		{
			entry.AddString("ITEM IS PRIMARY WEAPON");
			Item.WeaponProperties weapon_properties;
			weapon_properties = item.GetProperty<Item.WeaponProperties>();
			entry.AddString("RATIO");
			if (weapon_properties.IsMelee == true)
			{
				entry.AddString("ITEM IS MELEE");
				prefixes = melee_prefixes;
			}
			else
			{
				entry.AddString("ITEM IS FIREARM");
				prefixes = firearm_prefixes;
			}
			;
		}
		else
		{
			entry.AddString("ITEM IS PRIMARY TOOL");
			prefixes = tool_prefixes;
		}
		;
		string prefix;
		prefix = "Modified";
		if (prefixes.ContainsKey(property))
		{
			int prefix_count;
			prefix_count = prefixes[property].Length;
			int index;
			// Index is ceil(bonus / max_bonus * count) - 1, clamped into the array. With 3
			// prefixes, bonus 1 of 2 gives ceil(1.5) - 1 = 1, which is the middle prefix. Bonus 2
			// of 2 gives 2, the last one, and bonus 0 gives -1, which is raised to 0.
			index = (int)Math.Ceiling((float)bonus / (float)max_bonus * prefix_count) - 1;
			index = Math.Min(prefixes[property].Length - 1,index);
			index = Math.Max(0,index);
			prefix = prefixes[property][index];
			entry.AddString("RATIO: " + index);
		}
		;
		entry.AddString("PREFIX: " + prefix);
		entry.WriteToDebugger();
		return prefix;
	}
	/// <summary>
	/// Gives focus_s one negative experience with each other member of s_s, always as a fresh
	/// two-person collection. Groups with fewer than two members are left unchanged.
	/// </summary>
	public static void ApplyNegativeExperienceOnSurvivor(SurvivorCollection s_s, Survivor focus_s, float adj = 1.0F, Task _t = null)
	{
		if (s_s.Count >= 2)
		{
			foreach (Survivor other in s_s)
			{
				if (other != focus_s)
				{
					var pair = new SurvivorCollection(){other,focus_s};
					pair.ApplyNegativeExperience(adj, _t);
				}
			}
		}
	}
	/// <summary>
	/// Schedules a move to a random location for each survivor who passes the roll, and returns
	/// those survivors. Next(0, 100) &gt; 0 fails only on 0, so 99 of 100 survivors are scattered
	/// on average.
	/// </summary>
	public static SurvivorCollection ScatterSurvivors(SurvivorCollection survivors, Location origin)
	{
		SurvivorCollection remaining;
		remaining = new SurvivorCollection(survivors);
		SurvivorCollection scattered;
		scattered = new SurvivorCollection();
		foreach (Survivor survivor in survivors.ToList())
		{
			if (GameManager.Random.Next(0,100) > 0)
			{
				scattered.Add(survivor);
				RandomLocationMove(survivor, origin);
				remaining.Remove(survivor);
			}
			;
		}
		return scattered;
	}
	/// <summary>
	/// Every survivor goes to the same destination: the safest accessible neighbour of origin. The
	/// move is only scheduled for the next turn.
	/// </summary>
	public static void EvacuateSurvivors(SurvivorCollection survivors, Location origin)
	{
		Location destination;
		destination = GameState.Locations.AllLocations.GetAccessible().GetSafestNeighbour(origin, true);
		survivors.ToList().ForEach(s => s.MoveSurvivorToLocationDuringNextTurn(destination, true));
	}
	/// <summary>
	/// A null location does nothing. Otherwise the destination is drawn from all locations that
	/// LocationManager returns for the given distance setting.
	/// </summary>
	public static void RandomLocationMove(Survivor s, Location loc)
	{
		if (loc != null)
		{
			List<Location> locations;
			locations = LocationManager.GetRandomLocationsFromLocationByDistance(loc, LocationManager.LocationSearchDistance.All).ToList();
			s.MoveSurvivorToLocationDuringNextTurn(locations[GameManager.Random.Next(0,locations.Count - 1)], true);
		}
		;
	}
	/// <summary>
	/// Collects zombies in rooms that have at least one window entrance. The rooms list is
	/// de-duplicated, so a room with several windows adds its zombies only once.
	/// </summary>
	public static ZombieCollection GetZombiesAtWindows(Location loc)
	{
		List<Room> rooms;
		rooms = new List<Room>();
		foreach (Room room in loc.Rooms)
		{
			foreach (Entrance entrance in loc.Entrances)
			{
				if (entrance.IsWindow && entrance.LeadsToRoom == room && !rooms.Contains(room))
				{
					rooms.Add(room);
				}
				;
			}
		}
		ZombieCollection zombies;
		zombies = new ZombieCollection();
		foreach (Room window_room in rooms)
		{
			zombies.AddRange(window_room.Zombies);
		}
		return zombies;
	}
	/// <summary>
	/// Summarises four item categories in rough words, not counts. Obvious items at the location
	/// are counted together with the current game mode's starting items.
	/// </summary>
	public static string GetBriefItemOverviewAtLocation(Location loc)
	{
		ItemCollection items;
		items = loc.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
		items.AddRange(ItemManager.GameModeStartingItems[GameManager.CurrentGameMode]);
		ItemCollection weapons;
		weapons = items.GetItemsOfType(Item.GameItemTypes.Weapon);
		ItemCollection tools;
		tools = items.GetItemsOfType(Item.GameItemTypes.Tool);
		ItemCollection food;
		food = items.GetItemsOfType(Item.GameItemTypes.Food);
		ItemCollection medical;
		medical = items.GetItemsOfType(Item.GameItemTypes.Medicine);
		List<string> descriptions;
		descriptions = new List<string>();
		// Weapon bands: 1 is "A weapon", 2 to 3 "A few", 4 to 9 "Some", 10 or more "Enough". Every
		// branch sets text, so each category adds exactly one phrase.
		if (weapons.Count > 0)
		{
			string weapon_text = null;
			if (weapons.Count == 1)
			{
				weapon_text += "A weapon";
			}
			else
			{
				if (weapons.Count < 4)
				{
					weapon_text += "A few weapons";
				}
				else
				{
					if (weapons.Count < 10)
					{
						weapon_text += "Some weapons";
					}
					else
					{
						if (weapons.Count >= 10)
						{
							weapon_text += "Enough weapons";
						}
					}
				}
			};
			if (weapon_text != null)
			{
				descriptions.Add(weapon_text);
			}
			;
		}
		else
		{
			descriptions.Add("No weapons");
		}
		;
		if (tools.Count > 0)
		{
			string tool_text = null;
			// Tools have only two bands: fewer than 5, and 5 or more.
			if (tools.Count < 5)
			{
				tool_text += "A few tools";
			}
			else
			{
				if (tools.Count >= 5)
				{
					tool_text += "Some tools";
				}
			}
			;
			if (tool_text != null)
			{
				descriptions.Add(tool_text);
			}
			;
		}
		else
		{
			descriptions.Add("No tools");
		}
		;
		if (food.Count > 0)
		{
			string food_text = null;
			// Food bands: 1 to 2, 3 to 14, 15 to 44, and 45 or more. The wording hints at how long
			// the food lasts.
			if (food.Count < 3)
			{
				food_text += "Barely enough food";
			}
			else
			{
				if (food.Count < 15)
				{
					food_text += "Some food";
				}
				else
				{
					if (food.Count < 45)
					{
						food_text += "Enough food to last a day or two";
					}
					else
					{
						if (food.Count >= 45)
						{
							food_text += "Enough food to last a few days, maybe more";
						}
					}
				}
			}
			;
			if (food_text != null)
			{
				descriptions.Add(food_text);
			}
			;
		}
		else
		{
			descriptions.Add("No food");
		}
		;
		if (medical.Count > 0)
		{
			string medical_text = null;
			// Medical supplies split at 10. The two ifs do not overlap, so only one phrase is
			// added.
			if (medical.Count < 10)
			{
				medical_text += "A few medical supplies";
			}
			if (medical.Count >= 10)
			{
				medical_text += "Some medical supplies";
			}
			;
			if (medical_text != null)
			{
				descriptions.Add(medical_text);
			}
			;
		}
		else
		{
			descriptions.Add("No medical supplies");
		}
		;
		if (descriptions.Count > 0)
		{
			// There are always four phrases at this point, so the result reads like "No weapons, A
			// few tools, Some food and No medical supplies", with the capitals of each phrase
			// kept.
			return GetStringSeq(descriptions);
		}
		;
		return null;
	}
	/// <summary>
	/// Sums the corpse counts of every room, which gives 0 for a location with no rooms.
	/// </summary>
	public static int TotalCorpsesAtLocation(Location loc)
	{
		int corpses;
		corpses = 0;
		foreach (Room room in loc.Rooms)
		{
			corpses += room.Corpses;
		}
		return corpses;
	}
	/// <summary>
	/// Prints a framed key/value table. Both rules are two characters wider than the title so they
	/// match the "|title|" line. Output goes to the debugger, or to a file when output_to_file is
	/// set.
	/// </summary>
	public static void PrettyPrintDictToDebugger(Dictionary<string, string> dict, string title = null, int max_key_length = 30, bool output_to_file = false)
	{
		if (title == null)
		{
			title = "NO TITLE";
		}
		;
		string double_line;
		double_line = "";
		string single_line;
		single_line = "";
		for (int i = 0; i < title.Length + 2; i++)
		{
			double_line += "=";
			single_line += "-";
		}
		EntryBuilder entry;
		entry = new EntryBuilder();
		entry.AddString(double_line);
		entry.AddString("|" + title + "|");
		entry.AddString(single_line);
		foreach (KeyValuePair<string, string> pair in dict)
		{
			string key;
			key = pair.Key;
			string value;
			value = pair.Value;
			if (pair.Key.Length > max_key_length)
			{
				key = key.Substring(0,max_key_length);
			}
			;
			int padding;
			// Padding uses the original key length. For a longer key it goes negative and the loop
			// adds nothing, so the truncated key gets only the "..". With max 10, "Wins" gets 6
			// dots plus "..", which lines up the values.
			padding = max_key_length - pair.Key.Length;
			for (int j = 0; j < padding; j++)
			{
				key += ".";
			}
			key += "..";
			entry.AddString(key + " " + value);
		}
		entry.AddString(double_line);
		if (! output_to_file)
		{
			entry.WriteToDebugger();
		}
		else
		{
			entry.WriteToFile();
		}
	}
	/// <summary>
	/// Same key alignment as PrettyPrintDictToDebugger, but with no title row or closing rule. The
	/// title only sets the width of the opening line, and the table is returned instead of written
	/// out.
	/// </summary>
	public static string PrettyPrintDictToString(Dictionary<string, string> dict, string title = null, int max_key_length = 30)
	{
		if (title == null)
		{
			title = "NO TITLE";
		}
		;
		string line;
		line = "";
		for (int i = 0; i < title.Length + 2; i++)
		{
			line += "-";
		}
		EntryBuilder entry;
		entry = new EntryBuilder();
		entry.AddString(line);
		foreach (KeyValuePair<string, string> pair in dict)
		{
			string key;
			key = pair.Key;
			string value;
			value = pair.Value;
			if (pair.Key.Length > max_key_length)
			{
				key = key.Substring(0,max_key_length);
			}
			;
			int padding;
			padding = max_key_length - pair.Key.Length;
			for (int j = 0; j < padding; j++)
			{
				key += ".";
			}
			key += "..";
			entry.AddString(key + " " + value);
		}
		return entry.GetCompleteEntryAsString();
	}
	public static void ApplyPositiveExperienceOnSurvivor(SurvivorCollection s_s, Survivor focus_s, float adj = 1.0F, Task _t = null)
	{
		if (s_s.Count >= 2)
		{
			foreach (Survivor other in s_s)
			{
				if (other != focus_s)
				{
					var pair = new SurvivorCollection(){other,focus_s};
					pair.ApplyPositiveExperience(adj, _t);
				}
			}
		}
	}
	/// <summary>
	/// Upper-cases only the first character and leaves the rest unchanged. The string needs at
	/// least one character, or the index throws.
	/// </summary>
	public static string LowerCaseToSentenceCase(string base_str)
	{
		char[] chars;
		chars = base_str.ToCharArray();
		chars[0] = Convert.ToChar(chars[0].ToString().ToUpper());
		string result;
		result = new string(chars);
		return result;
	}
	/// <summary>
	/// Inflicts a named injury, or a random one from the list when inj is null, and returns its
	/// description with any trailing periods removed so it can be placed mid-sentence. The name
	/// must be a key in InjuryDatabase. A dead survivor is not injured, but the description is
	/// still returned.
	/// </summary>
	public static string CauseInjury(Survivor s, string inj = null, string cause = "")
	{
		string[] injuries;
		injuries = new string[] {"Broken left arm","Broken right arm","Contusions","Concussion","Lacerations"};
		if (inj == null)
		{
			int index;
			index = GameManager.Random.Next(0,injuries.Length - 1);
			inj = injuries[index];
		}
		;
		if (! s.Dead)
		{
			s.Inflict(InjuryDatabase[inj], false, cause);
		}
		;
		string description;
		description = InjuryDatabase[inj].Description;
		return description.TrimEnd(new char[] {'.'});
	}
	/// <summary>
	/// The sound plays at full volume only when loc is the location the player has selected;
	/// elsewhere it plays at low volume. Weapons with no mapped sound stay silent.
	/// </summary>
	public static void PlayWeaponSound(Location loc, Item weapon)
	{
		string sound;
		sound = GetWeaponSound(weapon.Name);
		if (sound != null)
		{
			if (GameState.Locations.SelectedLocation == loc)
			{
				AudioManager.Play(sound);
			}
			else
			{
				AudioManager.Play(sound,AudioManager.VolumeLevels.Low);
			}
			;
		}
	}
	/// <summary>
	/// Maps firearm names to sound names, and the three rifle types share one sound. Any other
	/// name, including melee weapons, returns null.
	/// </summary>
	public static string GetWeaponSound(string weapon_name)
	{
		Dictionary<string, string> sounds;
		sounds = new Dictionary<string, string>();
		sounds.Add("Handgun", "pistol");
		sounds.Add("Shotgun", "shotgun");
		sounds.Add("Bolt action rifle", "rifle");
		sounds.Add("Semi-automatic rifle", "rifle");
		sounds.Add("Automatic rifle", "rifle");
		sounds.Add("Submachine gun", "smg");
		sounds.Add("Machine gun", "machinegun");
		if (sounds.ContainsKey(weapon_name))
		{
			return sounds[weapon_name];
		}
		;
		return null;
	}
	/// <summary>
	/// Joins strings as an English list, so ["a", "b", "c"] becomes "a, b and c" and two items
	/// become "a and b". max_num keeps only the first max_num entries, and GetRange throws if there
	/// are fewer than that. Returns null when nothing is appended.
	/// </summary>
	public static string GetStringSeq(List<string> strings, int max_num = 0)
	{
		List<string> items;
		items = new List<string>(strings);
		if (max_num > 0)
		{
			items = items.GetRange(0, max_num);
		}
		;
		for (int i = 0; i < items.Count; i++)
		{
			// Separators are attached before the blank-item filter below, so a blank item's own
			// separator is still written.
			if (i == items.Count - 2)
			{
				items[i] = items[i] + " and ";
			}
			else
			{
				if (i < items.Count - 2)
				{
					items[i] = items[i] + ", ";
				}
			}
		}
		StringBuilder builder;
		builder = new StringBuilder();
		foreach (string item in items)
		{
			if (item != null && item != "" && item != " ")
			{
				builder.Append(item);
			}
			;
		}
		if (builder.Length > 0)
		{
			return builder.ToString();
		}
		;
		return null;
	}
	/// <summary>
	/// Zero and counts above 1 take the plural form and 1 takes the singular. Negative counts
	/// return null.
	/// </summary>
	public static string NounToPlural(int i, string singular, string plural)
	{
		if (i == 0)
		{
			return plural;
		}
		;
		if (i == 1)
		{
			return singular;
		}
		;
		if (i > 1)
		{
			return plural;
		}
		;
		return null;
	}
	/// <summary>
	/// Same choice as NounToPlural, with the count spelled out by Utility.ToWord in front. Negative
	/// counts return null.
	/// </summary>
	public static string NounToPluralWithCount(int i, string singular, string plural)
	{
		if (i == 0)
		{
			return Utility.ToWord(i) + " " + plural;
		}
		;
		if (i == 1)
		{
			return Utility.ToWord(i) + " " + singular;
		}
		;
		if (i > 1)
		{
			return Utility.ToWord(i) + " " + plural;
		}
		;
		return null;
	}
	/// <summary>
	/// Checks only the first letter against a, e, i, o and u, ignoring case. The article is
	/// returned capitalised: "apple" gives "An". The string must not be empty.
	/// </summary>
	public static string AorAn(string str)
	{
		List<string> vowels;
		vowels = new List<string>();
		vowels.Add("a");
		vowels.Add("e");
		vowels.Add("i");
		vowels.Add("o");
		vowels.Add("u");
		if (vowels.Contains(str[0].ToString().ToLower()))
		{
			return "An";
		}
		;
		return "A";
	}
	public static string AorAnWithString(string str)
	{
		return AorAn(str) + " " + str;
	}
	/// <summary>
	/// Builds every unordered pair of survivors at the location, once each. A, B and C give AB, AC
	/// and BC, so n survivors give n(n-1)/2 pairs. Each candidate is checked against every pair
	/// found so far, so the cost grows quickly with group size.
	/// </summary>
	public static List<SurvivorCollection> GetAllPairs(Location loc)
	{
		List<SurvivorCollection> pairs;
		pairs = new List<SurvivorCollection>();
		foreach (Survivor first in loc.Survivors)
		{
			foreach (Survivor second in loc.Survivors)
			{
				if (first != second)
				{
					bool exists;
					exists = false;
					foreach (SurvivorCollection pair in pairs)
					{
						if (pair.Contains(first) && pair.Contains(second))
						{
							exists = true;
						}
						;
					}
					if (! exists)
					{
						var new_pair = new SurvivorCollection(){first,second};
						pairs.Add(new_pair);
					}
					;
				}
				;
			}
		}
		return pairs;
	}
	/// <summary>
	/// Same pairing as GetAllPairs, but over a given collection instead of a location's survivors.
	/// </summary>
	public static List<SurvivorCollection> GetAllPairsInCollection(SurvivorCollection s_s)
	{
		List<SurvivorCollection> pairs;
		pairs = new List<SurvivorCollection>();
		foreach (Survivor first in s_s)
		{
			foreach (Survivor second in s_s)
			{
				if (first != second)
				{
					bool exists;
					exists = false;
					foreach (SurvivorCollection pair in pairs)
					{
						if (pair.Contains(first) && pair.Contains(second))
						{
							exists = true;
						}
						;
					}
					if (! exists)
					{
						var new_pair = new SurvivorCollection(){first,second};
						pairs.Add(new_pair);
					}
					;
				}
				;
			}
		}
		return pairs;
	}
	/// <summary>
	/// Counts how many pairs each survivor appears in. The loved/hated check compares these counts
	/// with the number of pairs. Each pair must hold at least two survivors.
	/// </summary>
	public static Dictionary<Survivor, int> GetSurvivorAppearancesInPairs(List<SurvivorCollection> s_s_pairs)
	{
		Dictionary<Survivor, int> appearances;
		appearances = new Dictionary<Survivor, int>();
		foreach (SurvivorCollection pair in s_s_pairs)
		{
			Survivor first;
			first = pair[0];
			Survivor second;
			second = pair[1];
			if (! appearances.ContainsKey(first))
			{
				appearances.Add(first, 0);
			}
			;
			if (! appearances.ContainsKey(second))
			{
				appearances.Add(second, 0);
			}
			;
			appearances[first] = appearances[first] + 1;
			appearances[second] = appearances[second] + 1;
		}
		return appearances;
	}
	/// <summary>
	/// Scores every non-idle task by this survivor's effectiveness. It returns the gerunds of the
	/// first two tasks as the score collection enumerates them, joined as "x and y". GetStringSeq
	/// is called with 2, so there must be at least two non-idle tasks.
	/// </summary>
	public static string GetTaskPreferences(Survivor s)
	{
		Collections.ScoreCollection<Task> scores;
		scores = new Collections.ScoreCollection<Task>();
		foreach (KeyValuePair<string, Task> entry in TaskDatabase)
		{
			Task task;
			task = entry.Value;
			if (! task.IsIdleTask)
			{
				float effectiveness;
				effectiveness = TaskManager.CalculateSurvivorEffectivenessForTask(task, s);
				scores.Add(task,effectiveness);
			}
			;
		}
		List<string> gerunds;
		gerunds = new List<string>();
		foreach (Task ranked_task in scores)
		{
			gerunds.Add(ranked_task.Gerund.ToLower());
		}
		return GetStringSeq(gerunds, 2);
	}
	public static void AdjustRelationshipOnDeathFromCombat(SurvivorCollection s_s, Survivor dead_s, BattleResult br)
	{
		// Mourners are the group minus the dead survivor and anyone prejudiced against them.
		// Mourners get a strong negative experience of 3 with each battle survivor; the prejudiced
		// get a mild 0.5. Each group is only affected when it has more than one member.
		SurvivorCollection mourners = new SurvivorCollection(s_s);
		SurvivorCollection prejudiced;
		prejudiced = new SurvivorCollection();
		if (mourners.Contains(dead_s))
		{
			mourners.Remove(dead_s);
		}
		foreach (Survivor survivor in s_s.ToList())
		{
			if (SurvivorManager.PrejudicesExists(survivor,dead_s))
			{
				mourners.Remove(survivor);
				prejudiced.Add(survivor);
			}
			;
		}
		if (mourners.Count > 1)
		{
			foreach (Survivor mourner in mourners)
			{
				foreach (Survivor alive in br.SurvivorsAlive)
				{
					if (mourner != alive)
					{
						var pair = new SurvivorCollection(){mourner,alive};
						pair.ApplyNegativeExperience(3, br);
					}
				}
			}
		}
		if (prejudiced.Count > 1)
		{
			foreach (Survivor prejudiced_s in prejudiced)
			{
				foreach (Survivor alive in br.SurvivorsAlive)
				{
					if (prejudiced_s != alive)
					{
						var pair = new SurvivorCollection(){prejudiced_s,alive};
						pair.ApplyNegativeExperience(0.50F, br);
					}
				}
			}
		}
	}
	/// <summary>
	/// Applies the given negative magnitude between angry_s and every other survivor at the
	/// location, with the battle recorded as the origin.
	/// </summary>
	public static void HatesEveryoneAtLocationFromCombat(Location loc, Survivor angry_s, float magnitude, BattleResult br)
	{
		foreach (Survivor other in loc.Survivors)
		{
			if (other != angry_s)
			{
				var pair = new SurvivorCollection(){angry_s,other};
				pair.ApplyNegativeExperience(magnitude, br);
			}
		}
	}
	/// <summary>
	/// Picks one sentence for the relationship changes from this battle, trying in order: a list of
	/// pairs (one happy plus one unhappy, or a single pair in total), a survivor who is loved or
	/// hated by all, everyone happier or everyone frustrated, and finally a list of frustrated
	/// survivors. Returns null when no pair changed or no rule fits.
	/// </summary>
	public static string GetRelationshipChangesFromCombat(BattleResult br, Location loc)
	{
		Dictionary<string, List<SurvivorCollection>> change_pairs;
		change_pairs = GetRelationshipChangesFromCombatInPairs(br, loc);
		if (change_pairs == null)
		{
			return null;
		}
		;
		string result;
		result = null;
		GetAllPairs(loc);
		List<SurvivorCollection> happy;
		happy = change_pairs["Happy"];
		List<SurvivorCollection> unhappy;
		unhappy = change_pairs["Unhappy"];
		if ((happy.Count == 1 && unhappy.Count == 1) || happy.Count + unhappy.Count == 1)
		{
			return GetRelationshipChangesForHappyAndUnhappyPairsFromCombatAsString(br, change_pairs);
		}
		;
		string loved_or_hated;
		loved_or_hated = GetLovedOrHatedSurvivorFromCombatInRelationshipChanges(br, change_pairs);
		if (loved_or_hated != null)
		{
			return loved_or_hated;
		}
		;
		string everyone;
		everyone = EveryoneHappyOrSadFromCombatString(br, change_pairs, loc);
		if (everyone != null)
		{
			return everyone;
		}
		;
		// Gathers every survivor who appears in any unhappy pair. If that covers everyone at the
		// location, the sentence says so instead of listing names.
		if (unhappy.Count > 1)
		{
			SurvivorCollection frustrated;
			frustrated = new SurvivorCollection();
			foreach (SurvivorCollection pair in unhappy)
			{
				foreach (Survivor survivor in pair)
				{
					if (! frustrated.Contains(survivor))
					{
						frustrated.Add(survivor);
					}
					;
				}
			}
			if (frustrated.Count == loc.Survivors.Count)
			{
				result = "Everyone became frustrated after the fight. ";
			}
			else
			{
				result = "The fight left " + frustrated.ToString() + " feeling frustrated. ";
			}
			;
			return result;
		}
		;
		return null;
	}
	/// <summary>
	/// Sorts pairs at the location into Happy or Unhappy by the total change this battle caused.
	/// Only relationship events whose origin is a battle are summed, grouped by battle, and only
	/// br's total is used. A total above 1 is happy and below -1 unhappy, so +0.8 and +0.5 from br
	/// give 1.3, which is happy. Returns null when neither list has entries, which callers rely on.
	/// </summary>
	private static Dictionary<string, List<SurvivorCollection>> GetRelationshipChangesFromCombatInPairs(BattleResult br, Location loc)
	{
		List<SurvivorCollection> pairs;
		pairs = GetAllPairs(loc);
		List<SurvivorCollection> happy;
		happy = new List<SurvivorCollection>();
		List<SurvivorCollection> unhappy;
		unhappy = new List<SurvivorCollection>();
		foreach (SurvivorCollection pair in pairs)
		{
			Survivor first;
			first = pair[0];
			Survivor second;
			second = pair[1];
			List<Relationship.RelationshipEvent> changes;
			changes = SurvivorManager.Relationships[first, second].RelationshipChanges;
			Dictionary<BattleResult, float> battle_changes;
			battle_changes = new Dictionary<BattleResult, float>();
			foreach (Relationship.RelationshipEvent change in changes)
			{
				Relationship.RelationshipEvent.RelationshipChangeOrigins origin;
				origin = change.GetTypeOfOrigin();
				if (origin == Relationship.RelationshipEvent.RelationshipChangeOrigins.Battle)
				{
					BattleResult battle;
					battle = change.GetOrigin<BattleResult>();
					if (battle_changes.ContainsKey(battle))
					{
						battle_changes[battle] = battle_changes[battle] + change.Change;
					}
					else
					{
						battle_changes[battle] = change.Change;
					}
				}
				;
			}
			SurvivorCollection pair_collection;
			pair_collection = new SurvivorCollection();
			pair_collection.Add(first);
			pair_collection.Add(second);
			string log;
			log = "\n>> Relationship: " + first.Name + " / " + second.Name + " <<\n";
			foreach (KeyValuePair<BattleResult, float> battle_change in battle_changes)
			{
				// Each battle's key is written to the log, but values only for br, so the debug
				// line shows which battles touched this pair.
				log += battle_change.Key;
				if (battle_change.Key == br)
				{
					log += battle_change.Value;
					if (battle_change.Value > 1.0F)
					{
						if (! happy.Contains(pair_collection))
						{
							happy.Add(pair_collection);
						}
						;
					}
					else
					{
						if (battle_change.Value < -1.0F)
						{
							if (! unhappy.Contains(pair_collection))
							{
								unhappy.Add(pair_collection);
							}
						}
					}
					;
				}
				;
			}
			DebugManager.Log.Write(log, false);
		}
		if (unhappy.Count + happy.Count == 0)
		{
			return null;
		}
		;
		Dictionary<string, List<SurvivorCollection>> result;
		result = new Dictionary<string, List<SurvivorCollection>>();
		result.Add("Happy", happy);
		result.Add("Unhappy", unhappy);
		return result;
	}
	/// <summary>
	/// With more than one happy pair, a survivor who appears in every happy pair is "loved". Happy
	/// AB and AC give A two appearances, matching the count of 2. Hated uses the same rule on
	/// unhappy pairs. The two clauses are joined with ", but " when both exist. Returns null when
	/// neither applies.
	/// </summary>
	public static string GetLovedOrHatedSurvivorFromCombatInRelationshipChanges(BattleResult br, Dictionary<string, List<SurvivorCollection>> change_pairs)
	{
		List<SurvivorCollection> happy;
		happy = change_pairs["Happy"];
		List<SurvivorCollection> unhappy;
		unhappy = change_pairs["Unhappy"];
		string result;
		result = null;
		int happy_count;
		happy_count = happy.Count;
		int unhappy_count;
		unhappy_count = unhappy.Count;
		SurvivorCollection loved;
		loved = new SurvivorCollection();
		if (happy_count > 1)
		{
			Dictionary<Survivor, int> appearances;
			appearances = GetSurvivorAppearancesInPairs(happy);
			foreach (KeyValuePair<Survivor, int> appearance in appearances)
			{
				if (appearance.Value == happy_count)
				{
					loved.Add(appearance.Key);
				}
			}
		}
		SurvivorCollection hated;
		hated = new SurvivorCollection();
		if (unhappy_count > 1)
		{
			Dictionary<Survivor, int> appearances = GetSurvivorAppearancesInPairs(unhappy);
			foreach (KeyValuePair<Survivor, int> appearance in appearances)
			{
				if (appearance.Value == unhappy_count)
				{
					hated.Add(appearance.Key);
				}
			}
		}
		if (loved.Count > 0)
		{
			result += loved.ToString() + " " + loved.IsAre().ToLower() + " feeling closer to the group";
			if (hated.Count > 0)
			{
				result += ", but ";
			}
			else
			{
				result += " after the fight. ";
			}
		}
		;
		if (hated.Count > 0)
		{
			result += hated.ToString() + " became frustrated with everyone after the battle. ";
		}
		;
		return result;
	}
	/// <summary>
	/// Happy pairs are named as "A and B" and joined with GetStringSeq. Unhappy pairs use the
	/// collection's own ToString. The clauses are joined with ", but " when both lists have
	/// entries.
	/// </summary>
	public static string GetRelationshipChangesForHappyAndUnhappyPairsFromCombatAsString(BattleResult br, Dictionary<string, List<SurvivorCollection>> change_pairs)
	{
		List<SurvivorCollection> happy;
		happy = change_pairs["Happy"];
		List<SurvivorCollection> unhappy;
		unhappy = change_pairs["Unhappy"];
		string result;
		result = null;
		if (happy.Count > 0)
		{
			List<string> names;
			names = new List<string>();
			foreach (SurvivorCollection pair in happy)
			{
				names.Add(pair[0].Name + " and " + pair[1].Name);
			}
			result += GetStringSeq(names) + " are getting along better";
			if (unhappy.Count > 0)
			{
				result += ", but ";
			}
			else
			{
				result += " after the fight. ";
			}
		}
		;
		if (unhappy.Count > 0)
		{
			List<string> names;
			names = new List<string>();
			foreach (SurvivorCollection pair in unhappy)
			{
				names.Add(pair.ToString());
			}
			result += GetStringSeq(names) + " are keeping their distance from each other. ";
		}
		;
		return result;
	}
	/// <summary>
	/// Compares the count of happy or unhappy pairs with the count of all pairs at the location. A
	/// full match on either side gives the "everyone" sentence, with happy checked first. Otherwise
	/// it returns null.
	/// </summary>
	public static string EveryoneHappyOrSadFromCombatString(BattleResult br, Dictionary<string, List<SurvivorCollection>> change_pairs, Location loc)
	{
		List<SurvivorCollection> happy;
		happy = change_pairs["Happy"];
		List<SurvivorCollection> unhappy;
		unhappy = change_pairs["Unhappy"];
		List<SurvivorCollection> all_pairs = GetAllPairs(loc);
		string result;
		result = null;
		if (happy.Count == all_pairs.Count)
		{
			result += "Everyone is getting along better after the battle. ";
		}
		else
		{
			if (unhappy.Count == all_pairs.Count)
			{
				result += "The battle left everyone frustrated with each other. ";
			}
			;
		}
		;
		return result;
	}
}
