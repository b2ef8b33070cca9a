/*
 * Runs a rumour in which a survivor and another living survivor turn out to be distant cousins,
 * split either by a feud or by their families moving apart. Conditions and Description both call
 * PotentialCousins, which drops the survivor and anyone already recorded as their cousin, and
 * Description turns the remaining names into a {a|b} option list. Apply hands the other living
 * survivors to GetImpact, which finds the chosen cousin by name, stores it in the static cousin
 * field, records the pair in GameState.Globals and sorts onlookers into three groups. Apply then
 * builds diary text from those groups, so GetImpact must run before cousin.Name is read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
 
 public class ZafehouseScript_Rumour_Connection
 {
	 #region external variables
 	 //add variable declarations for use outside of this file here
	 //these are specific to _this_ rumour's scripts, and shouldn't be used outside of these
	 //unless you want to risk breaking stuff
	 private static Survivor cousin;

	 #endregion
   
	 #region conditions
	 //this is the function that defines the conditions under which this rumour can occur
	 public static bool Rumour_Connection_Conditions(Survivor s)
     {
		 // Returns true as soon as at least one living survivor other than s is not already
		 // recorded as s's cousin.
		 SurvivorCollection cs = ZafehouseScript_Rumour_Connection.PotentialCousins(s, GameState.Survivors.LivingSurvivors);
         if (cs.Count >= 1)
         {
			 return true;
         }
         return false;
     }
	 
	 //this is the function that defines the rumour string, a short description that appears on the main screen
     public static string Rumour_Connection_Description(Survivor s)
     {
		 //DO NOT APPEND NEWLINE CHARACTERS
         //THAT WILL BREAK EVERYTHING
		 string desc = s.Name + " and [cousin]" + ZafehouseScript_Rumour_Connection.GetSurvivorString(ZafehouseScript_Rumour_Connection.PotentialCousins(s, GameState.Survivors.LivingSurvivors), s) + " are distant cousins. They lost contact many years ago because [split]{of a family feud|their families moved apart}. ";
		 // The [cousin] and [split] tags are each followed by a {a|b} option list, and the picked
		 // texts come back to Apply as choices["cousin"] and choices["split"]. With candidates Ann
		 // and Bob, the cousin part reads [cousin]{Ann|Bob}.
		 return desc;
     }
	 
	 
	 //this is the function that's called when the rumour is accepted (committed by the player)
	 public static void Rumour_Connection_Apply(Survivor s, Dictionary<string, string> choices)
     {
		 //the string choices includes the choices that the player made in this rumour dialog, for example 
		 //choices["split"]
		 //if there are no choices in this rumour, the dictionary will still be initialised, but will be empty
		 
		 SurvivorCollection others = new SurvivorCollection();
		 // The copy excludes s, and GetImpact also removes the cousin from it, so neither member
		 // of the pair is ever sorted into an onlooker group.
		 others.AddRange(GameState.Survivors.LivingSurvivors);
		 others.Remove(s);

		List<SurvivorCollection> impact = ZafehouseScript_Rumour_Connection.GetImpact(others, s, choices) ;

		SurvivorCollection neutral = new SurvivorCollection();
		// GetImpact returns three collections in both of its branches, so neutral is taken from
		// index 2 here.
		if (impact.Count == 3) {
			neutral = impact[2];
		}

		// The entry collects the intro sentence and then the result sentence, and it is only
		// written to the diary at the very end of the method.
		EntryBuilder eb = new EntryBuilder(s.Location);
		string tempString = "A rumour spread around the group. ";
		tempString += ZafehouseScript_Rumour_Connection.RetrieveFinalRumourString(s, choices);
		eb.AddString(tempString);

		string resultString = null;

		// Only the exact text "of a family feud" selects this branch; any other choice gets the
		// fond-memories text.
		if (choices["split"] == "of a family feud") {
			resultString = "Both remember the feud that came between them and they're not getting along. ";
			SurvivorCollection rumouredSupportives = impact[0];
			SurvivorCollection cousinSupportives = impact[1];

			// The lead-in is added only when some group has members. For example, with A in group
			// 0 and B in group 1 this yields "On hearing about the feud, A felt closer to S but B
			// … supportive of C.", where S is the rumoured survivor and C is the cousin.
			if (rumouredSupportives.Count > 0 || cousinSupportives.Count > 0 || neutral.Count > 0) {
				resultString += "On hearing about the feud, ";
			}
			
			if (rumouredSupportives.Count > 0)
			{
				resultString += rumouredSupportives.ToString() + " felt closer to " + s.Name;
				if (cousinSupportives.Count > 0)
				{
					resultString += " but ";
				} else {
					resultString += ". ";
				}
			}

			if (cousinSupportives.Count > 0)
			{
				resultString += cousinSupportives.ToString() + " " + cousinSupportives.IsAre().ToLower() + " supportive of " + cousin.Name + ". ";
			}

			if (neutral.Count > 0) {
				resultString += neutral.ToString() + " " + neutral.WasWere().ToLower() + " profoundly disinterested. ";
			}
			eb.AddString (resultString);
		} else {

			SurvivorCollection hatesRumouredHatesCousin = impact[0];
			SurvivorCollection hatesCousinSupportsRumoured = impact[1];

			resultString = "They both have fond memories of the past. ";
			// A non-zero sum means at least one of the two prejudice groups has a member.
			if (hatesCousinSupportsRumoured.Count + hatesRumouredHatesCousin.Count >= 1)
			{
				resultString += "But not everyone is getting along. ";
			}
			
			if (hatesRumouredHatesCousin.Count > 0 || hatesCousinSupportsRumoured.Count > 0 || neutral.Count > 0) {
				resultString += "On hearing the news, ";
			}

			// The pronoun becomes "his" or "her" only when the group has exactly one survivor with
			// that gender; otherwise it stays "their".
			string his_her = "their";
			if (hatesRumouredHatesCousin.Count == 1 && hatesRumouredHatesCousin[0].Gender == Gender.Male) {
				his_her = "his";
			} else if (hatesRumouredHatesCousin.Count == 1 && hatesRumouredHatesCousin[0].Gender == Gender.Female) {
				his_her = "her";
			}

			if (hatesRumouredHatesCousin.Count > 0)
			{
				resultString += hatesRumouredHatesCousin.ToString() + " " + hatesRumouredHatesCousin.HasHave().ToLower() + " let " + his_her + " prejudices against " + cousin.Name + " affect " + his_her + " relationship with " + s.Name;
				if (hatesCousinSupportsRumoured.Count > 0)
				{
					resultString += " and ";
				} else {
					resultString += ". ";
				}
			}

			
			// The pronoun is reset before the second group so that the first group's choice does
			// not carry over.
			his_her = "their";
			if (hatesCousinSupportsRumoured.Count == 1 && hatesCousinSupportsRumoured[0].Gender == Gender.Male) {
				his_her = "his";
			} else if (hatesCousinSupportsRumoured.Count == 1 && hatesCousinSupportsRumoured[0].Gender == Gender.Female) {
				his_her = "her";
			}

			
			if (hatesCousinSupportsRumoured.Count > 0)
			{
				
				resultString += hatesCousinSupportsRumoured.ToString() + " " + hatesCousinSupportsRumoured.HasHave().ToLower() + " let " + his_her + " prejudices against " + s.Name + " affect " + his_her + " relationship with " + cousin.Name + ". ";
			}

			if (neutral.Count > 0) {
				resultString += neutral.ToString() + " " + neutral.WasWere().ToLower() + " profoundly disinterested. ";
			}
			
			eb.AddString (resultString);
		}


		DebugHelper dh = new DebugHelper("CONNECTION RUMOUR", 30);

		dh.Add("Type of split",choices["split"]);
		if (choices["split"] == "of a family feud") {
			dh.Add("Supports rumoured, now hates cousin", impact[0]);
			dh.Add("Supports cousin, now hates rumoured", impact[1]);
		} else {
			dh.Add("Hates rumoured so hates cousin", impact[0]);
		}
		dh.Add("Hates cousin so supports rumoured", impact[1]);
		dh.Add("Neutral", impact[2]);
		dh.Add("Intro string", tempString);
		dh.Add("Result string", resultString);

		dh.OutputToDebugger ();

		eb.WriteToDiary ();
     }

	#endregion
	#region private methods
	/// <summary>
	/// Rebuilds the sentence from the player's picks, using the chosen cousin name and the split
	/// text verbatim.
	/// </summary>
	private static string RetrieveFinalRumourString (Survivor s, Dictionary<string, string> choices) {
		string finalString = s.Name + " and " + choices["cousin"] + " just found out they're distant cousins. " +
			"They lost contact many years ago because " + choices["split"] + ". ";
		return finalString;
	}

	//choices include: cousin, split ("of a family feud"|"their families moved apart")
	private static List<SurvivorCollection> GetImpact(SurvivorCollection s_s, Survivor rumoured_s, Dictionary<string, string> choices) {
		// Matches the cousin by display name. If several living survivors share that name, the
		// last match wins, and each match is removed from the onlooker list.
		foreach (Survivor s in GameState.Survivors.LivingSurvivors) {
			if (s.Name == choices["cousin"]) {
				cousin = s;
				if (s_s.Contains(cousin)) {
					s_s.Remove(cousin);
				}
			}
		}

		// Records the pair as "rumouredKey|cousinKey" so that PotentialCousins later excludes the
		// two from each other's options.
		ZafehouseScript_Rumour_Connection.SetCousin(new SurvivorCollection(){rumoured_s, cousin});

		bool feud = false;
		if (choices["split"] == "of a family feud") {
			feud = true;
		}

		Dictionary<Survivor, float> player_opinions = new Dictionary<Survivor, float>();
		foreach (Survivor s in s_s) {
			player_opinions[s] = 0;
		}

		List<SurvivorCollection> impact = new List<SurvivorCollection>();
		SurvivorCollection neutral = new SurvivorCollection();

		SurvivorCollection ps = new SurvivorCollection(){cousin, rumoured_s};

		if (feud) {

			SurvivorCollection sups1 = new SurvivorCollection();
			SurvivorCollection sups2 = new SurvivorCollection();

			// In a feud, the pair take a negative experience of 5, and each onlooker who sides
			// with one of them takes a positive experience of 2 with that one.
			ps.ApplyNegativeExperience(5);

			foreach (Survivor s in s_s) {
				// An onlooker whose direction toward the cousin is FirstToSecond, but not toward
				// the rumoured survivor, goes to group 0; the mirror case goes to group 1.
				// FirstToSecond toward both or neither lands in neutral. For example, A prejudiced
				// only against the cousin goes to group 0, while B prejudiced against both goes to
				// neutral.
				if (GetPrejudiceDirection(s, cousin) == PrejudiceDirection.FirstToSecond && GetPrejudiceDirection(s, rumoured_s) != PrejudiceDirection.FirstToSecond) {
					SurvivorCollection r1 = new SurvivorCollection(){s, rumoured_s};
					r1.ApplyPositiveExperience(2);
					sups1.Add(s);
				} else if (GetPrejudiceDirection(s, rumoured_s) == PrejudiceDirection.FirstToSecond && GetPrejudiceDirection(s, cousin) != PrejudiceDirection.FirstToSecond) {
					SurvivorCollection r1 = new SurvivorCollection(){s, cousin};
					r1.ApplyPositiveExperience(2);
					sups2.Add(s);
				} else {
					neutral.Add(s);
				}
			}

			impact.Add(sups1);
			impact.Add(sups2);
			impact.Add(neutral);


		} else {

			// Without a feud, the pair gain a positive experience of 5. Onlookers prejudiced
			// against one of them take a negative experience of 2 with the other.
			ps.ApplyPositiveExperience(5);

			SurvivorCollection nsups1 = new SurvivorCollection();
			SurvivorCollection nsups2 = new SurvivorCollection();

			foreach (Survivor s in s_s) {
				if (GetPrejudiceDirection(s, cousin) == PrejudiceDirection.FirstToSecond && GetPrejudiceDirection(s, rumoured_s) != PrejudiceDirection.FirstToSecond) {
					SurvivorCollection r1 = new SurvivorCollection(){s, rumoured_s};
					r1.ApplyNegativeExperience(2);
					nsups1.Add(s);
				} else if (GetPrejudiceDirection(s, rumoured_s) == PrejudiceDirection.FirstToSecond && GetPrejudiceDirection(s, cousin) != PrejudiceDirection.FirstToSecond) {
					SurvivorCollection r1 = new SurvivorCollection(){s, cousin};
					r1.ApplyNegativeExperience(2);
					nsups2.Add(s);
				} else {
					neutral.Add(s);
				}
			}

			// The group order matches the feud branch, which Apply relies on when it reads indexes
			// 0, 1 and 2.
			impact.Add(nsups1);
			impact.Add(nsups2);
			impact.Add(neutral);



		}

		return impact;
	}

	/// <summary>
	/// Collects every name in s_s except focus_s's and formats them as an option list.
	/// </summary>
	private static string GetSurvivorString(SurvivorCollection s_s, Survivor focus_s) {
		List<string> options = new List<string>();
		foreach (Survivor s in s_s) {
			if (s != focus_s) {
				options.Add(s.Name);
			}
		}
		return ZafehouseScript_Rumour_Connection.GetFormattedOptions(options);
	}

	/// <summary>
	/// Joins names into a brace option list: ["Ann","Bob"] gives "{Ann|Bob}", a single name gives
	/// "{Ann}", and an empty list gives just "{".
	/// </summary>
	private static string GetFormattedOptions(List<string> options) {
		string fo = "{";
		for(int i = 0; i < options.Count; i++) {
			fo += options[i];
			if (i != options.Count - 1) {
				fo += "|";
			} else {
				fo += "}";
			}
		}
		return fo;
	}

	private static void SetCousin (SurvivorCollection pair) {
		// Creates the pair list on first use, or when the entry is present but null.
		if (!GameState.Globals.ContainsKey(("Rumour_Connection_Cousins")) || GameState.Globals["Rumour_Connection_Cousins"] == null) {
			GameState.Globals["Rumour_Connection_Cousins"] = new List<string>();
		}

		List<string> cs = (List<string>)GameState.Globals["Rumour_Connection_Cousins"];
		// Each applied rumour appends one pair entry; existing pairs are not checked for
		// duplicates.
		cs.Add(pair[0].UniqueKey + "|" + pair[1].UniqueKey);

		GameState.Globals["Rumour_Connection_Cousins"] = cs;		
	}

	/// <summary>
	/// Works in place on the collection it is given. It removes s, then every survivor who shares a
	/// recorded pair with s, and returns that same collection.
	/// </summary>
	private static SurvivorCollection PotentialCousins (Survivor s, SurvivorCollection potentials) {
		if (potentials.Contains(s)) {
			potentials.Remove(s);
		}

		List<SurvivorCollection> cs = new List<SurvivorCollection>();
		List<string> ss = (List<string>)GameState.Globals["Rumour_Connection_Cousins"];

		if (ss != null) {
			foreach (string x in ss) {
				// Splits each stored entry on "|" into the two unique keys written by SetCousin,
				// and resolves each key back to a survivor.
				string[] sss = x.Split (new char[] {'|'});
				if (sss.Length > 0) {	
					SurvivorCollection c1 = new SurvivorCollection();
					c1.Add(SurvivorManager.GetSurvivorByUniqueKey(sss[0]));
					c1.Add(SurvivorManager.GetSurvivorByUniqueKey(sss[1]));

					cs.Add(c1);
				}
			}
		}

		if (cs != null && cs.Count > 0) {
			foreach (SurvivorCollection s1 in cs) {
				if (s1.Contains(s)) {
					// ToList takes a snapshot so that members can be removed from potentials while
					// looping.
					foreach (Survivor s2 in potentials.ToList()) {
						if(s1.Contains(s2)) {
							potentials.Remove(s2);
						}
					}
				}
			}
		}

		return potentials;
	}
	 #endregion

 }
