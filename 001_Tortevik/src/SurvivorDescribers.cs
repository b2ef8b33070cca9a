/*
 * Turns a survivor's stats, personality, background and prejudices into English text for bios, and
 * prepares the injury and items that come with a newcomer. GetBio is the hub: it calls the smaller
 * string builders below and stitches their phrases into sentences, so each builder returns a
 * fragment shaped to fit its slot. The newcomer text reads the shared GameState survivor lists to
 * describe how the group reacts. It may also call CauseStartingInjury, which changes the survivor
 * rather than only describing it. GetNewSurvivorItemOffer stands apart and draws cloned copies
 * from the item database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;
using static Tortevik.GameManager.Collections;

public class SurvivorDescribers
{
	/// <summary>
	/// Item types a newcomer may carry, each paired with how many items the offer holds: a Tool
	/// offer yields 10 items, Food 6 and Weapon 4.
	/// </summary>
	static Dictionary<Item.GameItemTypes, int> carriedItemTypes = new Dictionary<Item.GameItemTypes, int>()
	{
		{ Item.GameItemTypes.Tool, 10 },
		{ Item.GameItemTypes.Food, 6 },
		{ Item.GameItemTypes.Weapon, 4 },
	};

	/// <summary>
	/// Probability, compared against NextDouble in the newcomer bio, that the arrival comes
	/// injured; 0.25 means roughly one in four.
	/// </summary>
	static float chanceOfInjury = 0.25f;

	/// <summary>
	/// Each name is used as a key into InjuryDatabase, so an entry must match a database key
	/// exactly.
	/// </summary>
	static string[] typesOfInjuries = new string[]
	{
		"Broken left arm",
		"Broken right arm",
		"Contusions", "Concussion",
		"Lacerations",
	};
	
	/// <summary>
	/// With mainBio true, builds the full profile of a survivor; with false, builds the arrival
	/// message for a newcomer, which also weighs the current group's reactions and can inflict an
	/// injury as a side effect.
	/// </summary>
	public static string GetBio(Survivor s, bool mainBio = true)
	{
		if (mainBio)
		{
			string name = s.Name;
			string occupation = s.Occupation.Name.ToLower();
			string strongestStat = GetBestVAWGStat(s);
			string topMotivation = GetTopMotivation(s);
			string mostUsefulStat = GetTaskChampionString(s);
			string education = GetEducationString(s);
			string age = s.Age.ToString();
			string sexuality = GetSexualityString(s);
			string wealth = GetWealthString(s);
			string prejudices = GetPrejudiceAsString(s);
			
			// Joins fragments into text such as "Sam was a nurse. She is 34, straight, has a high
			// school education and comes from a poor background.", so each helper's return must
			// read naturally in this list.
			string s_bio = s.Name + " was " + HelperFunctions.AorAnWithString(occupation).ToLower() + ". ";
			s_bio += s.HeShe() + " is " + age + ", " + sexuality + ", " + education + " and " + wealth + ". ";
			s_bio += "\n\n" + s.HeShe() + " is " + strongestStat + ", " + topMotivation;
			// GetTaskChampionString returns null when the survivor ranks top-two at nothing; empty
			// and single-space strings are handled the same way.
			if (mostUsefulStat != null && mostUsefulStat != "" && mostUsefulStat != " ")
				s_bio += ", and is most useful " + mostUsefulStat + ". ";
			else
				s_bio += ", but is not especially useful at anything. ";
				
			// GetPrejudiceAsString returns null when no prejudice matched any of its tables, and
			// the paragraph is then skipped.
			if (prejudices != null)
				s_bio += "\n\n" + s.HeShe() + " " + prejudices + ". ";
			
			return s_bio;
		}
		else
		{
			string name = s.Name;
			string occupation = s.Occupation.Name.ToLower();
			string mostUsefulStat = GetTaskChampionString(s);
			string education = GetEducationString(s);
			string age = s.Age.ToString();
			string sexuality = GetSexualityString(s);
			string wealth = GetWealthString(s);
			string prejudices = GetPrejudiceAsString(s);
			string topMotivation = GetTopMotivation(s);				
			
			string strongestStat = GetBestVAWGStat(s);
			
			// Starts null; with no living survivors neither opening applies, and the later +=
			// treats null as empty, so the text begins with the health sentence.
			string s_bio = null;
				
			if (GameState.Survivors.LivingSurvivors.Count > 1)
				s_bio = "Another survivor has approached the group. ";
			else if (GameState.Survivors.LivingSurvivors.Count == 1)
				s_bio = "Another survivor has approached " + GameState.Survivors.LivingSurvivors.First() + ". " ;
			
			// A roll below chanceOfInjury inflicts a real injury through CauseStartingInjury
			// before the sentence is written.
			if (GameManager.Random.NextDouble() < chanceOfInjury)
			{
				s_bio += s.HeShe() + " has " + CauseStartingInjury(s).ToLower() + ". Despite that, " + s.HeShe().ToLower() + " looks " + strongestStat + ". ";
			}
			else
			{
				s_bio += s.HeShe() + " looks healthy, " + strongestStat + " but that's all we know. ";
			}
			
			// Splits the living survivors into two disjoint sets by PrejudicesExists(otherS, s):
			// those where it holds go into acceptingSurvivors and are later worded as not wanting
			// the newcomer, and the rest go into repellingSurvivors and are worded as having no
			// objection.
			SurvivorCollection acceptingSurvivors = new SurvivorCollection(GameState.Survivors.LivingSurvivors.ToList().Where(delegate(Survivor otherS)	{ return PrejudicesExists(otherS, s); }));
			SurvivorCollection repellingSurvivors = new SurvivorCollection(GameState.Survivors.LivingSurvivors.ToList().Where(delegate(Survivor otherS)	{ return !PrejudicesExists(otherS, s); }));
			
			// Ranked over AllSurvivors rather than only LivingSurvivors; the first entry is the
			// one named as leaving when the group is full.
			Survivor mostPopular = GameState.Survivors.AllSurvivors.GetSurvivorsRankedByPopularity().First();
			
			// Five living survivors counts as a full group. In that case the most popular survivor
			// is moved out of the no-objection list into the objecting list, without being added
			// there twice.
			if (GameState.Survivors.LivingSurvivors.Count == 5 && repellingSurvivors.Contains(mostPopular))
			{
				repellingSurvivors.Remove(mostPopular);
				if (!acceptingSurvivors.Contains(mostPopular))
					acceptingSurvivors.Add(mostPopular);
			}

			if (repellingSurvivors.Count() > 0)
			{
				// With a lone survivor the wording is about partnering rather than joining a
				// group, and only that survivor's name is used.
				if (GameState.Survivors.LivingSurvivors.Count == 1)
					s_bio += "\n\n" + repellingSurvivors.First().Name + " can't see a reason not to partner up with " + s.HimHer().ToLower() + ". ";
				else
					s_bio += "\n\n" + repellingSurvivors.ToString() + " can't see a reason why " + s.HeShe().ToLower() + " shouldn't join the group. ";
			}
			
			if (acceptingSurvivors.Count() > 0)
			{
				if (GameState.Survivors.LivingSurvivors.Count == 1)
					s_bio += "\n\n" + acceptingSurvivors.First().Name + " doesn't want to partner up with " + s.HimHer().ToLower() + ". ";
				else
					s_bio += "\n\n" + acceptingSurvivors.ToString() + " " + (acceptingSurvivors.Count == 1 ? "doesn't" : "don't") + " want " + s.HimHer().ToLower() + " to join the group. ";
			}
			
			if (GameState.Survivors.LivingSurvivors.Count == 5)
				s_bio += "\n\nThe group is full. If " + s.Name + " joins, then " + mostPopular.Name + " will leave. ";	
			
			return s_bio;
		}
	}
	
	/// <summary>
	/// Maps each key in s.Prejudices to a clause meant to follow "he/she " and appends the clauses
	/// in order. Keys found in no table add nothing, and if none match the result stays null.
	/// Clauses are appended back to back, so any separators come only from the clause text itself.
	/// </summary>
	public static string GetPrejudiceAsString(Survivor s)
	{
		Dictionary<string, string> ageRanges = new Dictionary<string, string>()
		{
			{ "MiddleAgedPeople", "the middle-aged" },
			{ "OlderPeople", "the elderly" },
			{ "YoungerPeople", "young people" },
		};
		
		Dictionary<string, string> ancestries = new Dictionary<string, string>()
		{
			{ "African", "racist" },
			{ "CentralAndSouthAsian", "racist" },
			{ "EastAsian", "racist" },
			{ "European", "racist" },
			{ "MiddleEastern", "racist" },
			{ "NativeAmerican", "racist" },
			{ "Oceanian", "racist" },
		};
		
		// Values here only classify the key: HighSchool, PrimarySchool and Uneducated yield "is
		// dismissive of the uneducated", while Tertiary and University yield "is suspicious of
		// intellectuals".
		Dictionary<string, string> educationLevels = new Dictionary<string, string>()
		{
			{ "HighSchool", "uneducated" },
			{ "PrimarySchool", "uneducated" },
			{ "Uneducated", "uneducated" },
			{ "Tertiary", "educated" },
			{ "University", "educated" },
		};
		
		Dictionary<string, string> sexualities = new Dictionary<string, string>()
		{
			{ "Gay", "gay people" },
			{ "Straight", "straight people" },
		};		
		
		Dictionary<string, string> genders = new Dictionary<string, string>()
		{
			{ "Female", "women" },
			{ "Male", "men" },
		};
		
		Dictionary<string, string> wealths = new Dictionary<string, string>()
		{
			{ "MiddleClass", "the middle-class" },
			{ "Poor", "the poor" },
			{ "Rich", "the wealthy" },
		};

		string complete = null;
		
		foreach (string prejudice in s.Prejudices)
		{
			if (ageRanges.ContainsKey(prejudice))
			{
				complete += "distrusts " + ageRanges[prejudice];
			}

			else if (ancestries.ContainsKey(prejudice))
			{
				// Ancestry keys go through GetSurvivorsOfAncestry, which names the living
				// survivors of that ancestry or falls back to "some people". Oceanian is listed
				// here but not in that method's table, so it always gets the fallback.
				complete += "claims " + s.HeShe().ToLower() + " isn't racist, " + s.HeShe().ToLower() + " just doesn't like the look of " + GetSurvivorsOfAncestry(prejudice).ToString();
			}
			
			else if (educationLevels.ContainsKey(prejudice))
			{
				string myEducation = educationLevels[prejudice];
				if (myEducation == "uneducated")
					complete += "is dismissive of the uneducated. ";
				else if (myEducation == "educated")
					complete += "is suspicious of intellectuals. ";
			}
			
			else if (sexualities.ContainsKey(prejudice))
			{
				complete += "doesn't accept " + sexualities[prejudice];
			}
			
			else if (genders.ContainsKey(prejudice))
			{
				complete += "is uncomfortable around " + genders[prejudice];
			}

			else if (wealths.ContainsKey(prejudice))
			{
				complete += "has a lingering prejudice toward " + wealths[prejudice];
			}
		}
		
		return complete;
	}
	
	/// <summary>
	/// Returns the string form of the living survivors with the given ancestry, or "some people"
	/// when the key is null, unmapped, or matches nobody alive.
	/// </summary>
	public static string GetSurvivorsOfAncestry(string ancestry)
	{
		Dictionary<string, Tortevik.SurvivorManager.Ancestries> ancestries = new Dictionary<string, Tortevik.SurvivorManager.Ancestries>()
		{
			{ "African", Tortevik.SurvivorManager.Ancestries.African },
			{ "CentralAndSouthAsian", Tortevik.SurvivorManager.Ancestries.CentralAndSouthAsian },
			{ "EastAsian", Tortevik.SurvivorManager.Ancestries.EastAsian },
			{ "European", Tortevik.SurvivorManager.Ancestries.European },
			{ "MiddleEastern", Tortevik.SurvivorManager.Ancestries.MiddleEastern },
			{ "NativeAmerican", Tortevik.SurvivorManager.Ancestries.NativeAmerican },
		};

		if (ancestry == null || !ancestries.ContainsKey(ancestry))
			return "some people";

		SurvivorCollection survivorsOfAncestry = new SurvivorCollection();
		
		foreach (Survivor s1 in GameState.Survivors.LivingSurvivors)
			if (s1.Ancestry == ancestries[ancestry]) survivorsOfAncestry.Add(s1);
		
		if (survivorsOfAncestry.Count == 0)
			return "some people";
		else
			return survivorsOfAncestry.ToString();
	}
	
	/// <summary>
	/// Only Gay and Straight are mapped; any other orientation value makes the dictionary indexer
	/// throw KeyNotFoundException.
	/// </summary>
	public static string GetSexualityString(Survivor s)
	{
		Dictionary<SexualOrientations, string> sexualities = new Dictionary<SexualOrientations, string>()
		{
			{ SexualOrientations.Gay, "gay" },
			{ SexualOrientations.Straight, "straight" },
		};
			
		return sexualities[s.SexualOrientation];
	}
	
	public static string GetWealthString(Survivor s)
	{
		Dictionary<WealthLevels, string> wealths = new Dictionary<WealthLevels, string>()
		{
			{ WealthLevels.Poor, "poor background" },
			{ WealthLevels.MiddleClass, "middle-class background" },
			{ WealthLevels.Rich, "wealthy background" },
		};
		
		string wealth = wealths[s.Wealth];

		return "comes from a " + wealth;
	}
		
	/// <summary>
	/// University and Tertiary read the same. Every level except Uneducated gets "has a " in front,
	/// giving for example "has a high school education"; Uneducated returns the bare adjective so
	/// it still fits the bio's list.
	/// </summary>
	public static string GetEducationString(Survivor s)
	{
		Dictionary<EducationLevels, string> educations = new Dictionary<EducationLevels, string>()
		{
			{ EducationLevels.University, "university education" },
			{ EducationLevels.Tertiary, "university education" },
			{ EducationLevels.HighSchool, "high school education" },
			{ EducationLevels.PrimarySchool, "primary school education" },
			{ EducationLevels.Uneducated, "uneducated" },
		};
		
		string education = educations[s.Education];

		if (s.Education != EducationLevels.Uneducated)
			education = "has a " + education;
		
		return education;
	}
  
	/// <summary>
	/// Pairs each of the four stats with a phrase, scores each phrase by that stat's BaseValue, and
	/// returns the phrase at index 0 of the resulting ScoreCollection.
	/// </summary>
	public static string GetBestVAWGStat(Survivor s)
	{
		Dictionary<Survivor.SurvivorStatistics.Stat, string> survivorAttributes = new Dictionary<Survivor.SurvivorStatistics.Stat, string>();
		
		survivorAttributes.Add(s.Statistics.Vigour, "fit and strong");
		survivorAttributes.Add(s.Statistics.Acumen, "perceptive and focused");
		survivorAttributes.Add(s.Statistics.Wits, "smart and knowledgable");
		survivorAttributes.Add(s.Statistics.Grit, "experienced and stable");

		ScoreCollection<string> values = new ScoreCollection<string>();
		
		foreach (Survivor.SurvivorStatistics.Stat stat in survivorAttributes.Keys)
			values.Add(survivorAttributes[stat], stat.BaseValue);
		
		return values[0];
	}
	
	/// <summary>
	/// Uses the same pattern over the six personality scores and returns the phrase at index 0 of
	/// the ScoreCollection.
	/// </summary>
	public static string GetTopMotivation(Survivor s)
	{
		Dictionary<string, int> motivations = new Dictionary<string, int>();
		
		motivations.Add("practical and realistic", s.Personality.Realistic);
		motivations.Add("investigative and inquisitive", s.Personality.Investigative);
		motivations.Add("artistic and creative", s.Personality.Artistic);
		motivations.Add("socially oriented", s.Personality.Social);
		motivations.Add("independent and persuasive", s.Personality.Enterprising);
		motivations.Add("conventional and orderly", s.Personality.Conventional);

		ScoreCollection<string> values = new ScoreCollection<string>();
		
		foreach (KeyValuePair<string, int> motive in motivations)
			values.Add(motive.Key, motive.Value);
		
		return values[0];
	}
	
	/// <summary>
	/// Joins, as a sequence of lowercase gerunds, the tasks for which s places first or second
	/// among survivors scoring at least 2.0 effectiveness; returns null if there are none.
	/// </summary>
	public static string GetTaskChampionString(Survivor s)
	{
		List<Survivor> applicableSurvivors = GameState.Survivors.LivingSurvivors.ToList();
		
		// A newcomer is not yet among the living, so it is added here to be ranked against the
		// current group.
		if (!applicableSurvivors.Contains(s))
			applicableSurvivors.Add(s);
		
		var tasksDictionary = new Dictionary<Survivor, List<string>>();
		
		foreach (KeyValuePair<string, Tortevik.TaskManager.Task> task in Tortevik.TaskManager.TaskDatabase)
		{
			// Leaves out idle and rest tasks, Feasting, tasks with an empty gerund, and LeaveTown.
			if (!task.Value.IsIdleTask && !task.Value.IsRestTask && task.Value.Gerund != "Feasting" && task.Value.Gerund != "" && task.Value.Name != "LeaveTown")
			{		
				var survivorScores = new ScoreCollection<Survivor>();
				
				foreach (Survivor applicableSurvivor in applicableSurvivors)
				{
					float survivorEffectiveness = Tortevik.TaskManager.CalculateSurvivorEffectivenessForTask(task.Value, applicableSurvivor, 1.0f);
					// Survivors below 2.0 are not ranked at all, so s can fail to qualify even
					// when it is the only candidate.
					if (survivorEffectiveness >= 2.0f)
						survivorScores.Add(applicableSurvivor, survivorEffectiveness);
				}
				
				// Top-two check: with entries ordered A, s, B, the task counts for s. The Count
				// guards keep both indexes in range.
				if ((survivorScores.Count > 0 && survivorScores[0] == s) || (survivorScores.Count > 1 && survivorScores[1] == s))
				{
					if (!tasksDictionary.ContainsKey(s)) tasksDictionary.Add(s, new List<string>());
					tasksDictionary[s].Add(task.Value.Gerund.ToLower());				
				}
			}
		}			
		if (tasksDictionary.ContainsKey(s))
			return HelperFunctions.GetStringSeq(tasksDictionary[s], 0);
		else
			return null;
	}
	
	/// <summary>
	/// Picks a name from typesOfInjuries with GameManager.Random.Next(0, Length - 1) and applies
	/// that injury to s without a report. It records the description under the "starting_injury"
	/// custom value and returns it with trailing periods removed, so the bio can add its own.
	/// </summary>
	public static string CauseStartingInjury(Survivor s)
	{
		string randomInjuryName = typesOfInjuries[GameManager.Random.Next(0, typesOfInjuries.Length - 1)];
		s.InflictNoReport(Tortevik.SurvivorManager.InjuryDatabase[randomInjuryName]);
		
		string injuryDescription = Tortevik.SurvivorManager.InjuryDatabase[randomInjuryName].Description.TrimEnd('.');
		
		s.CustomValues.Add("starting_injury", injuryDescription);
		
		return injuryDescription.TrimEnd('.');
	}
	
	/// <summary>
	/// Chooses one carried item type at random, then draws that type's quantity of items. Each item
	/// is an independent random pick among the non-special, unmodified, non-temporary database
	/// items of that type, cloned with Clone(true), so the same item can appear more than once.
	/// </summary>
	public static ItemCollection GetNewSurvivorItemOffer()
	{
		var chosenType = carriedItemTypes.Keys.Random();
		int quantity = carriedItemTypes[chosenType];
		
		var masterItemsOfType = ItemDatabase.Where(item => item.PrimaryItemType.Equals(chosenType) && !item.IsSpecial && !item.Modified && !item.Temporary);
		
		return new ItemCollection(Enumerable.Range(0, quantity).Select(n => (masterItemsOfType.Random().Clone(true))));
	}
}
