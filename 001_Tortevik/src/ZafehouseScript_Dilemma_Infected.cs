/*
 * Runs a dilemma about a survivor whose infection has just been noticed, using static methods that
 * share state in the static fields below. Dilemma_Infected_Conditions picks the infected survivor
 * and the location, and looks for someone who could amputate. Dilemma_Infected_LongDescription
 * then sorts the other survivors at the location into four attitude groups and writes the prompt.
 * One of three OnClick methods then kills the survivor, spares them, or rolls an amputation; it
 * adjusts relationships by group and writes a diary entry. The answers rely on Conditions and
 * LongDescription having run first, since they read infected_survivor, d_location and the groups
 * without null checks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Reflection;
using Tortevik;
using static Tortevik.GameManager;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using static Tortevik.TaskManager;
using static Tortevik.ItemManager;
using static Tortevik.EventsManager;

public class ZafehouseScript_Dilemma_Infected {

	/// <summary>
	/// Set by Conditions when the dilemma fires and read by every later step. It is never cleared
	/// here, so it holds the last infected survivor until the next firing.
	/// </summary>
	static Survivor infected_survivor = null;
	/// <summary>
	/// Assigned in LongDescription from the first injury in the magnitude-ordered list; the
	/// messages mention it only when it is non-null.
	/// </summary>
	static Injury infected_injury = null;
	/// <summary>
	/// saviour, saviour_tool and amputation_injury are either assigned together at the end of
	/// SetSaviourAndTool or all left null, so a non-null saviour means the other two are usable.
	/// </summary>
	static Survivor saviour = null;
	static Item saviour_tool = null;
	static Injury amputation_injury = null;
	/// <summary>
	/// Attitude groups of the other survivors at the location toward the infected one, filled by
	/// BuildSurvivorCollections so that each survivor lands in exactly one. The want groups hold
	/// strong views and the ok groups mild ones.
	/// </summary>
	static SurvivorCollection survivors_want_death = new SurvivorCollection();
	static SurvivorCollection survivors_want_live = new SurvivorCollection();
	static SurvivorCollection survivors_ok_live = new SurvivorCollection();
	static SurvivorCollection survivors_ok_death = new SurvivorCollection();

	/// <summary>
	/// Location of the infected survivor; the answers read its survivor list at click time, not a
	/// snapshot.
	/// </summary>
	static Location d_location = null;
	/// <summary>
	/// Fetched in Initialise by the dilemma's short description, initialised with the location in
	/// LongDescription, and given the chosen answer's label by each OnClick.
	/// </summary>
	static DilemmaTracker tracker;

	/// <summary>
	/// Game modes in which Conditions may fire the dilemma; any other mode returns false before
	/// survivors are checked.
	/// </summary>
	static List<GameModes> gameModes = new List<GameModes>() {
		GameModes.Rescue,
		GameModes.Repair,
		GameModes.Survive
	};

	/// <summary>
	/// Returns three choice names that match the prefixes of the answer methods below, and sets the
	/// dilemma to be evaluated only at the end of a turn.
	/// </summary>
	public static List<string> Dilemma_Infected_Initialise(ref Dilemma _d) {
		tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

		List<string> choices = new List<string>();

		choices.Add("InfectedAnswer");
		choices.Add("InfectedAnswer2");
		choices.Add("InfectedAnswer3");

		_d.RunAtEndOfTurnOnly = true;
		_d.FrequencyLimit = Dilemma.DilemmaFrequencyLimits.None;

		return choices;
	}

	public static bool Dilemma_Infected_Conditions(ref Dilemma _d) {

		if (!gameModes.Contains(GameState.GameMode)) {
			return false;
		}

		// check if any survivors are infected
		foreach (Survivor s in GameState.Survivors.AllSurvivors) {
			// set up the location now, for both checks
			Location l = s.Location;

			// A survivor qualifies only while their infection is unnoticed, at least two survivors
			// share the location and no zombies are there. Example: two survivors and zero zombies
			// qualifies; a lone survivor, or a location with one zombie, does not.
			if (s.InfectionNoticedState == Survivor.InfectionNoticedStates.UnnoticedInfection && l != null && l.Survivors.Count > 1 && l.GetZombieCount() == 0) {

				// Marking the infection as noticed stops the same survivor from qualifying again
				// on later turns. Only the first qualifying survivor is used, because the method
				// returns inside the loop.
				s.InfectionNoticedState = Survivor.InfectionNoticedStates.NoticedInfection;

				// store the choices
				infected_survivor = s;

				// set the location of the disease
				_d.Location = l;
				d_location = l;

				// copy the survivor's portrait
				_d.PhotoTexture = DX9Renderer.SlowCopyTexture(s.RenderedSurvivorPortrait);

				// find a saviour, or fail
				SetSaviourAndTool(infected_survivor, d_location);

				// fire the dilemma
				return true;
			}
		}

		return false;
	}

	public static string Dilemma_Infected_ShortDescription(ref Dilemma _d) {
		return "Infected";
	}


	public static string Dilemma_Infected_LongDescription(ref Dilemma _d) {

		// The groups are rebuilt when the prompt is shown, because the answers' texts and
		// relationship changes read them afterwards.
		BuildSurvivorCollections();

		// The first entry of the magnitude-ordered injuries is presented as the source of the
		// infection.
		List<Injury> injuries = infected_survivor.GetInjuriesOrderedByMagnitude(true);
		if (injuries.Count > 0) {
			infected_injury = injuries[0];
		}

		string msg = infected_survivor.Name + " is infected. ";
		if (infected_injury != null) {
			msg += "Turns out those " + infected_injury.Name.ToLower() + " weren't so benign. ";
		}

		string word;
		// The verb agrees with group size: one member gives "wants", two or more give "want". The
		// group is concatenated directly, so its string form supplies the names.
		if (survivors_want_death.Count > 0) {
			word = "wants";
			if (survivors_want_death.Count > 1) {
				word = "want";
			}
			msg += survivors_want_death + " " + word + " to kill " + infected_survivor.HimHer().ToLower();
		} else {
			msg += "We could kill " + infected_survivor.HimHer().ToLower() + " now";
		}
		if (survivors_want_live.Count > 0) {
			msg += ", but this would have a dramatic effect on " + survivors_want_live;
		}
		msg += ". ";

		msg += "\n\nIf we let " + infected_survivor.HimHer().ToLower() + " live, " + infected_survivor.HeShe().ToLower() + "'ll drain our medical supplies - not to mention " + infected_survivor.HeShe().ToLower() + " could turn on us. ";

		// amputation_injury and saviour_tool are always set when saviour is. Replace strips the
		// "Amputated " prefix, so an injury named "Amputated Arm" would read "arm".
		if (saviour != null) {
			msg += "\n\n" + saviour.Name + " thinks " + saviour.HeShe().ToLower() + " can stop the infection by amputating ";
			msg += infected_survivor.Name + "'s " + amputation_injury.Name.Replace("Amputated ", "").ToLower() + " with a " + saviour_tool.Name.ToLower() + ". ";
		}

		tracker.Initialise(d_location);

		return msg;
	}

	public static string Dilemma_Infected_OnClick(ref Dilemma _d) {
		return null;
	}

	public static string Dilemma_InfectedAnswer_ShortDescription(ref Dilemma _d) {
		return "Kill " + infected_survivor.Name + ". ";
	}

	/// <summary>
	/// Kills the infected survivor after writing the outcome, and applies relationship changes
	/// between the attitude groups when at least two other survivors are present.
	/// </summary>
	public static string Dilemma_InfectedAnswer_OnClick(ref Dilemma _d) {

		string msg = infected_survivor.Name + " got infected. ";
		if (infected_injury != null) {
			msg += "Turned out those " + infected_injury.Name.ToLower() + " weren't so benign. ";
		}

		// Collects everyone else at the location. With exactly one, that survivor is named as the
		// one who acted; otherwise the text says "We".
		SurvivorCollection otherSurvivors = new SurvivorCollection();
		foreach (Survivor s in d_location.Survivors) {
			if (s != infected_survivor) {
				otherSurvivors.Add(s);
			}
		}

		if (otherSurvivors.Count == 1) {
			msg += "\n\n" + otherSurvivors[0].Name + " ";
		} else {
			msg += "\n\nWe ";
		}

		msg += "killed " + infected_survivor.HimHer().ToLower() + ". ";

		// Group reactions and relationship changes apply only with two or more bystanders, so a
		// lone bystander's relationships are unchanged.
		if (otherSurvivors.Count > 1) {
			if (survivors_want_death.Count > 0) {
				msg += survivors_want_death + " supported the decision, saying it was too risky and " + infected_survivor.HeShe().ToLower() + " would have been a drain on our supplies";
				if (survivors_want_live.Count > 0) {
					msg += ", but ";
				}
			}
			if (survivors_want_live.Count > 0) {
				msg += survivors_want_live + " " + survivors_want_live.WasWere().ToLower() + " distraught. " + survivors_want_live.HeSheThey() + " said we can't afford to lose anyone right now. ";
			}
			if (survivors_ok_death.Count > 0) {
				msg += survivors_ok_death + " " + survivors_ok_death.WasWere().ToLower() + " generally happy with the decision";
				if (survivors_ok_live.Count > 0) {
					msg += "but, ";
				} else {
					msg += ". ";
				}
			}
			if (survivors_ok_live.Count > 0) {
				msg += survivors_ok_live + " preferred to let " + infected_survivor.HimHer().ToLower() + " live. ";
			}

			// apply relationship changes
			if (survivors_want_death.Count > 0) {
				// if clique large enough, give cliquemates mutual positive relationship
				if (survivors_want_death.Count > 1) {
					survivors_want_death.ApplyPositiveExperience(2);
				}
				// give other happy survivors a mutual mild positive relationship
				if (survivors_ok_death.Count > 1) {
					// This block runs only when ok_death has two or more members, while the
					// neighbouring blocks need just one.
					foreach (Survivor x in survivors_want_death) {
						foreach (Survivor y in survivors_ok_death) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyPositiveExperience(0.5f);
						}
					}
				}
				// give people who wanted differing outcomes a negative mutual relationship
				if (survivors_want_live.Count > 0) {
					// Each want-death/want-live pair is penalised here by 3, and again by 5 in the
					// want-live block below.
					foreach (Survivor x in survivors_want_death) {
						foreach (Survivor y in survivors_want_live) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(3);
						}
					}
				}
			}
			if (survivors_want_live.Count > 0) {
				// give people who wanted differing outcomes a negative mutual relationship
				if (survivors_want_death.Count > 0) {
					foreach (Survivor x in survivors_want_live) {
						foreach (Survivor y in survivors_want_death) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(5);
						}
					}
				}
				if (survivors_ok_death.Count > 0) {
					foreach (Survivor x in survivors_want_live) {
						foreach (Survivor y in survivors_ok_death) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(4);
						}
					}
				}
			}
			if (survivors_ok_death.Count > 0) {
				// give other happy survivors a mutual mild positive relationship
				foreach (Survivor x in survivors_ok_death) {
					// Pairs each mildly approving survivor with everyone else at the location.
					// This can include the infected survivor, because Kill runs only after these
					// changes.
					foreach (Survivor y in d_location.Survivors) {
						if (x != y) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyPositiveExperience(1);
						}
					}
				}
			}
			if (survivors_ok_live.Count > 0) {
				// give survivors who wanted differing outcomes a negative mutual relationship
				foreach (Survivor x in survivors_ok_live) {
					foreach (Survivor y in d_location.Survivors) {
						if (x != y) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(1);
						}
					}
				}
			}
		}


		// The infection is removed and the survivor killed only after all relationship changes, so
		// the loops above still see them at the location.
		infected_survivor.RemoveInfection();
		infected_survivor.Kill("Dilemma | Group killed infected survivor");

		// Replaces the groups with empty ones; msg already holds their names, so the diary entry
		// built from it is unaffected.
		CleanUpSurvivorCollections();

		DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(msg, d_location));

		tracker.StoreChoice("Kill infected");

		return null;
	}



	public static string Dilemma_InfectedAnswer2_ShortDescription(ref Dilemma _d) {
		return "Let " + infected_survivor.Name + " live. ";
	}

	/// <summary>
	/// Spares the infected survivor. The text and relationship changes mirror the kill answer with
	/// the approving and disapproving groups swapped; the survivor's state is left unchanged.
	/// </summary>
	public static string Dilemma_InfectedAnswer2_OnClick(ref Dilemma _d) {
		string msg = infected_survivor.Name + " got infected. ";
		if (infected_injury != null) {
			msg += "Turned out those " + infected_injury.Name.ToLower() + " weren't so benign. ";
		}


		SurvivorCollection otherSurvivors = new SurvivorCollection();
		foreach (Survivor s in d_location.Survivors) {
			if (s != infected_survivor) {
				otherSurvivors.Add(s);
			}
		}
		if (otherSurvivors.Count == 1) {
			msg += "\n\n" + otherSurvivors[0].Name + " ";
		} else {
			msg += "\n\nWe ";
		}

		msg += "let " + infected_survivor.HimHer().ToLower() + " live. ";

		if (otherSurvivors.Count > 1) {
			if (survivors_want_live.Count > 0) {
				msg += survivors_want_live + " supported the decision, saying we needed all the help we could get right now";
				if (survivors_want_death.Count > 0) {
					msg += ", but ";
				} else {
					msg += ". ";
				}
			}
			if (survivors_want_death.Count > 0) {
				msg += survivors_want_death + " " + survivors_want_death.WasWere().ToLower() + " furious. ";
				msg += survivors_want_death.HeSheThey() + " said it's risky and will drain our medical supplies. ";
			}
			if (survivors_ok_live.Count > 0) {
				msg += survivors_ok_live + " " + survivors_ok_live.WasWere().ToLower() + " generally happy with the decision";
				if (survivors_ok_death.Count > 0) {
					msg += "but, ";
				} else {
					msg += ". ";
				}
			}
			if (survivors_ok_death.Count > 0) {
				msg += survivors_ok_death + " preferred to kill " + infected_survivor.HimHer().ToLower() + ". ";
			}

			// apply relationship changes
			if (survivors_want_death.Count > 0) {
				// give survivors who wanted differing outcomes a negative mutual relationship
				if (survivors_want_live.Count > 0) {
					// Each want-death/want-live pair gets this penalty of 5, and another of 2 in
					// the want-live block below.
					foreach (Survivor x in survivors_want_death) {
						foreach (Survivor y in survivors_want_live) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(5);
						}
					}
				}
				// give survivors who wanted differing outcomes a mutual negative relationship
				if (survivors_ok_live.Count > 0) {
					foreach (Survivor x in survivors_want_death) {
						foreach (Survivor y in survivors_ok_live) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(3);
						}
					}
				}
			}
			if (survivors_want_live.Count > 0) {
				// if clique large enough, give cliquemates mutual positive relationship
				if (survivors_want_live.Count > 1) {
					survivors_want_live.ApplyPositiveExperience(2);
				}
				// give people who wanted differing outcomes a negative mutual relationship
				if (survivors_want_death.Count > 0) {
					foreach (Survivor x in survivors_want_death) {
						foreach (Survivor y in survivors_want_live) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(2);
						}
					}
				}
				// give other happy survivors a mutual mild positive relationship
				if (survivors_ok_live.Count > 0) {
					foreach (Survivor x in survivors_want_live) {
						foreach (Survivor y in survivors_ok_live) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyPositiveExperience(0.5f);
						}
					}
				}
			}
			if (survivors_ok_death.Count > 0) {
				// give survivors who preferred the other outcome a mild negative relationship with the group
				foreach (Survivor x in survivors_ok_death) {
					foreach (Survivor y in d_location.Survivors) {
						if (x != y) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyNegativeExperience(1);
						}
					}
				}
			}
			if (survivors_ok_live.Count > 0) {
				// give survivors who preferred this outcome a mild positive relationship with the group
				foreach (Survivor x in survivors_ok_live) {
					foreach (Survivor y in d_location.Survivors) {
						if (x != y) {
							SurvivorCollection c = new SurvivorCollection(){ x, y };
							c.ApplyPositiveExperience(1);
						}
					}
				}
			}
		}


		DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(msg, d_location));
		// The groups are reset after the diary entry here; the order does not matter, because msg
		// is already built.
		CleanUpSurvivorCollections();

		tracker.StoreChoice("Let infected live");

		return null;
	}





	/// <summary>
	/// Returns null when SetSaviourAndTool found no saviour, tool or amputation target.
	/// </summary>
	public static string Dilemma_InfectedAnswer3_ShortDescription(ref Dilemma _d) {
		if (saviour != null) {
			return "Try amputating " + infected_survivor.Name + "'s " + amputation_injury.Name.Replace("Amputated ", "").ToLower() + ".";
		} else {
			return null;
		}
	}

	/// <summary>
	/// Rolls a treatment check for the saviour. Either way the limb is lost and the infection
	/// removed, but a failed roll adds more injuries and a chance of death; the outcome updates the
	/// records, the diary and possibly an achievement.
	/// </summary>
	public static string Dilemma_InfectedAnswer3_OnClick(ref Dilemma _d) {
		string msg = infected_survivor.Name + " got infected. ";
		if (infected_injury != null) {
			msg += "Turned out those " + infected_injury.Name.ToLower() + " weren't so benign. ";
		}

		SurvivorCollection otherSurvivors = new SurvivorCollection();
		foreach (Survivor s in d_location.Survivors) {
			// The saviour is left out too, because the bystanders are the ones assigned to the
			// treatment task below.
			if (s != infected_survivor && s != saviour) {
				otherSurvivors.Add(s);
			}
		}

		msg += "\n\n" + saviour.Name + " thought " + saviour.HeShe().ToLower() + " could save " + infected_survivor.HimHer().ToLower();
		msg += " by amputating " + infected_survivor.HisHer().ToLower() + " " + amputation_injury.Name.Replace("Amputated ", "").ToLower() + ". ";


		if (otherSurvivors.Count == 1) {
			msg += otherSurvivors[0].Name + " ";
		} else {
			msg += "We ";
		}

		msg += "let " + saviour.HimHer().ToLower() + " try. ";

		// play sound effect
		string soundFileName = CombatHelpers.GetSurvivorStrikeAudio(saviour_tool);
		if (soundFileName != null) {
			AudioManager.Play(soundFileName, AudioManager.VolumeLevels.Full);
		}

		// Cloning leaves the database's Treat task untouched while the bystanders are assigned to
		// the copy.
		Task treat_task = TaskManager.TaskDatabase["Treat"].Clone();
		treat_task.AssignedSurvivors.AddRange(otherSurvivors);
		TaskCalculator treatCalc = new TaskCalculator(treat_task, 100f, 95, 1);
		// The modifier falls as near damage rises: a tool with DamageNear 40 gives 1 - 0.4 = 0.6,
		// and one with 100 gives 0.
		treatCalc.AddCustomModifier("Tool effectiveness", 1 - (saviour_tool.GetProperty<Item.WeaponProperties>().DamageNear / 100f));
		treatCalc.AddSurvivorEffectivenessBonus(saviour, 0);
		treatCalc.AddRelationshipPenalty(0.5f);
		treatCalc.OutputRollResultToDebugWindow(true);
		// The roll only decides between a clean and a botched amputation; it also adjusts
		// relationships around the saviour.
		bool amputationSuccessful = treatCalc.RollAndAdjustRelationshipsOnSurvivor(saviour);

		if (amputationSuccessful) {
			HelperFunctions.CauseInjury(infected_survivor, amputation_injury.Name, "Dilemma | Failed amputation of infected survivor");

			infected_survivor.RemoveInfection();

			msg += "\n\n" + saviour.Name + " grabbed the " + saviour_tool.Name.ToLower() + " and acted quickly, cleanly slicing through the limb. ";

			// The added injury can kill the survivor. A death here counts as an amputation
			// failure; survival counts as a success and a cure.
			if (infected_survivor.Dead) {
				msg += "But " + infected_survivor.Name + " couldn't stand the shock and died shortly after. ";

				// arrange all the cliques
				List<SurvivorCollection> cliques = d_location.Survivors.AdjustRelationshipsOnDeathAndGetGroups(infected_survivor);

				if (cliques != null && cliques.Count > 1) {
					// assume most prejudiced clique is the biggest
					SurvivorCollection prejudicedClique = cliques[1];
					if (prejudicedClique.Contains(saviour)) {
						prejudicedClique.Remove(saviour);
					}
					if (prejudicedClique.Count > 0) {
						msg += "\n\n" + prejudicedClique + " " + prejudicedClique.IsAre().ToLower() + " saddened by the loss. ";

						msg += prejudicedClique.HeSheThey() + " are upset at " + saviour.Name + ". ";

						// the undead one wasn't saved
						saviour.ApplyNegativeExperienceTowardGroup(prejudicedClique, 3);
					}
				}

				RecordKeeper.IncrementValue("AmputationFailures");

			} else {
				msg += "It looks like the infection didn't spread, but " + infected_survivor.Name + " will be a liability. ";

				RecordKeeper.IncrementValue("AmputationSuccesses");
				RecordKeeper.IncrementValue("SurvivorsCured");
			}
		} else {
			// A botched attempt adds two Lacerations and one Contusions on top of the amputation.
			HelperFunctions.CauseInjury(infected_survivor, amputation_injury.Name, "Dilemma | Failed amputation of infected survivor");
			HelperFunctions.CauseInjury(infected_survivor, "Lacerations", "Failed amputation of infected survivor");
			HelperFunctions.CauseInjury(infected_survivor, "Lacerations", "Failed amputation of infected survivor");
			HelperFunctions.CauseInjury(infected_survivor, "Contusions", "Failed amputation of infected survivor");

			msg += "\n\n" + saviour.Name + " scrambled around for the " + saviour_tool.Name.ToLower() + " and hacked away at the limb, fumbling several times. ";
			msg += "Eventually " + infected_survivor.Name + "'s " + amputation_injury.Name.Replace("Amputated ", "").ToLower() + " was removed ";
			msg += "but " + saviour.Name + "'s clumsy attempt caused even more injuries. ";

			infected_survivor.RemoveInfection();

			// grevious injuries cause a 50% chance of death, but still count as a success if the survivor lives
			if (!infected_survivor.Dead && Tortevik.GameManager.Random.Next(0, 2) == 0) {
				infected_survivor.Kill("Dilemma | Failed amputation of infected survivor");
			}

			if (infected_survivor.Dead) {
				msg += "\n\n" + infected_survivor.Name + " finally succumbed to " + infected_survivor.HisHer().ToLower() + " new injuries and died shortly after. ";

				// arrange all the cliques
				List<SurvivorCollection> cliques = d_location.Survivors.AdjustRelationshipsOnDeathAndGetGroups(infected_survivor);

				if (cliques != null && cliques.Count > 1) {
					// assume most prejudiced clique is the biggest
					SurvivorCollection prejudicedClique = cliques[1];
					if (prejudicedClique.Contains(saviour)) {
						prejudicedClique.Remove(saviour);
					}
					if (prejudicedClique.Count > 0) {
						msg += "\n\n" + prejudicedClique + " " + prejudicedClique.IsAre().ToLower() + " still stunned by the grisly episode. ";

						msg += prejudicedClique.HeSheThey() + " can't even look at " + saviour.Name + ". ";

						// the undead one wasn't saved
						saviour.ApplyNegativeExperienceTowardGroup(prejudicedClique, 5);
					}
				}

				RecordKeeper.IncrementValue("AmputationFailures");
			} else {
				msg += "\n\nDespite the horror show, " + infected_survivor.Name + " survived, though " + infected_survivor.HeShe().ToLower() + " will be a liability. ";

				RecordKeeper.IncrementValue("AmputationSuccesses");
				RecordKeeper.IncrementValue("SurvivorsCured");
			}
		}

		// A surviving patient ends with no stamina, whichever branch ran.
		if (!infected_survivor.Dead) {
			infected_survivor.Stamina = 0f;
		}

		DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(msg, d_location));

		// The achievement needs the patient alive, with infection progression at None after
		// RemoveInfection.
		if (!infected_survivor.Dead && infected_survivor.ZombieInfectionProgression == Survivor.ZombieInfectionLevels.None) {
			SteamManager.FastCompleteAchievement("ZD_DILEMMA_AMPUTATEWIN");
		}

		tracker.StoreChoice("Amputate");

		return null;
	}



	/// <summary>
	/// Puts every survivor at the location except the infected one into exactly one group. A
	/// prejudice with an average pair score of at most 0.3 gives want_death; no prejudice with at
	/// least 0.7 gives want_live; otherwise the prejudice alone decides between ok_death and
	/// ok_live. Example: a prejudiced survivor at 0.5 lands in ok_death, and an unprejudiced one at
	/// 0.5 in ok_live.
	/// </summary>
	public static void BuildSurvivorCollections() {
		// Resetting first keeps survivors from an earlier firing or a repeated call out of the
		// groups.
		CleanUpSurvivorCollections();

		foreach (Survivor s in d_location.Survivors) {
			if (s != infected_survivor) {
				// decide if group would rather have the infected survivor Alive or Dead
				SurvivorCollection pair = new SurvivorCollection(){ s, infected_survivor };
				if (SurvivorManager.PrejudicesExists(s, infected_survivor) && pair.GetAverageRelationshipScore() <= 0.3f) {
					survivors_want_death.Add(s);
				} else if (!SurvivorManager.PrejudicesExists(s, infected_survivor) && pair.GetAverageRelationshipScore() >= 0.7f) {
					survivors_want_live.Add(s);
				} else if (SurvivorManager.PrejudicesExists(s, infected_survivor)) {
					survivors_ok_death.Add(s);
				} else if (!SurvivorManager.PrejudicesExists(s, infected_survivor)) {
					survivors_ok_live.Add(s);
				}
			}
		}
	}

	/// <summary>
	/// Assigns new collections instead of clearing the old ones, so a reference taken earlier keeps
	/// its members.
	/// </summary>
	public static void CleanUpSurvivorCollections() {
		survivors_want_death = new SurvivorCollection();
		survivors_want_live = new SurvivorCollection();
		survivors_ok_live = new SurvivorCollection();
		survivors_ok_death = new SurvivorCollection();
	}



	/// <summary>
	/// Chooses an amputation injury, a slashing weapon and a carer for survivor s at loc. All three
	/// are assigned only when each is available; if any is missing, the method logs to the console
	/// and leaves all three null.
	/// </summary>
	static void SetSaviourAndTool(Survivor s, Location loc) {
		saviour = null;
		saviour_tool = null;
		amputation_injury = null;

		List<string> current_injs = s.Injuries.Select(inj => inj.Name).ToList<string>();

		// Candidates are injuries whose names start with "Amputated" that s does not already have,
		// shuffled by a random sort key. The query is deferred, so Count and First each re-run it,
		// and First draws its own random order.
		IOrderedEnumerable<Injury> amputations = SurvivorManager.InjuryDatabase.Values.Where(i => i.Name.StartsWith("Amputated") && !current_injs.Contains(i.Name)).OrderBy(i => GameManager.Random.NextDouble());
		if (amputations.Count<Injury>() == 0) {
			
			"No amputations possible".StringToConsole();
			
			return;
		}

		// best melee weapons
		IEnumerable<Item> items = loc.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Item.GameItemTypes.Weapon).Select(item => new {
			item = item,
			props = item.GetProperty<Item.WeaponProperties>()
		}).Where(c => c.props.MeleeDamageType == Item.WeaponProperties.MeleeDamageTypes.Slashing && c.props.DamageNear.Value > 0).OrderByDescending(c => c.props.DamageNear.Value)
			.Select(c => c.item);

		// Items are obvious weapons at the location that slash and have positive near damage,
		// ordered highest near damage first, so First picks the strongest.
		if (items.Count<Item>() == 0) {
			"No items available".StringToConsole();
			return;
		}

		// best carer (try to pick the same person regardless of call order)
		Task treat_task = TaskManager.TaskDatabase["Treat"].Clone();
		// Candidates exclude s, and anyone with a prejudice involving s unless their relationship
		// score with s is above 7. They are ranked by effectiveness at the cloned Treat task.
		IOrderedEnumerable<Survivor> carers = loc.Survivors.Where(survivor => survivor != s && (!SurvivorManager.PrejudicesExists(survivor, s) || SurvivorManager.Relationships[survivor, s].Score > 7)).OrderByDescending(survivor => TaskManager.CalculateSurvivorEffectivenessForTask(treat_task, survivor));

		if (carers.Count<Survivor>() == 0) {
			"No saviour candidates".StringToConsole();
			return;
		}

		// store them for later
		saviour = carers.First<Survivor>();
		amputation_injury = amputations.First<Injury>();
		saviour_tool = items.First<Item>();
	}

}
