/*
 * Runs a one-off dilemma in which a survivor on a search or exploration task is accused of hiding
 * painkillers by the survivor they get on worst with. Initialise resets three entries in
 * GameState.Globals. Conditions picks the pair and marks the dilemma complete. LongDescription
 * stores the pair in globals and the accuser's location in a static field. Each answer's OnClick
 * reads these back to write a diary entry and apply consequences. The static fields worst_pair and
 * d_location carry state between calls, so LongDescription has to run after Conditions and before
 * any OnClick.
 */
using System;
using System.Collections.Generic;

using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.GameManager;

public class ZafehouseScript_Dilemma_Painkiller {
  /// <summary>
  /// Accuser's location, set in LongDescription and read by the answer handlers and
  /// ChooseSurvivorToHurt.
  /// </summary>
  private static Tortevik.LocationManager.Location d_location = null;
  /// <summary>
  /// Searcher and other-survivor pair picked in Conditions; index 0 becomes the addicted survivor
  /// and index 1 the accuser.
  /// </summary>
  private static Tortevik.SurvivorManager.SurvivorCollection worst_pair = null;
  private static DilemmaTracker tracker;
  /// <summary>
  /// Game modes in which Conditions lets the dilemma appear; any other mode rejects it at the first
  /// check.
  /// </summary>
  private static List<Tortevik.GameManager.GameModes> gameModes = new List<GameModes>() {
    GameManager.GameModes.Survive,
    GameManager.GameModes.Rescue
  };

  /// <summary>
  /// Writes the completion flag and the addicted survivor's name to the debugger; the bool cast
  /// expects Initialise to have stored PainkillerComplete first.
  /// </summary>
  public static void OutputDilemmaStatus() {
    EntryBuilder eb = new EntryBuilder();
    eb.AddString("--- Painkiller Status ---");
    eb.AddString("Complete: " + ((bool)GameState.Globals["PainkillerComplete"]).ToString());
    Survivor s_addicted = (Survivor)GameState.Globals["AddictedSurvivor"];
    string addicted = "None";
    if (s_addicted != null) {
      addicted = s_addicted.Name;
    }
    eb.AddString("Addicted survivor: " + addicted);
    eb.WriteToDebugger();
  }

  /// <summary>
  /// Fetches this dilemma's tracker, clears the three globals that Conditions, the answer handlers
  /// and OutputDilemmaStatus read, sets the photo and returns the answer keys. The first two keys
  /// match the Dilemma_PainkillerAnswer and Dilemma_PainkillerAnswer2 handlers below.
  /// </summary>
  public static List<string> Dilemma_Painkiller_Initialise(ref Tortevik.EventsManager.Dilemma _d) {
    tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);
    List<string> answer_list = new List<string>();
    answer_list.Add("PainkillerAnswer");
    answer_list.Add("PainkillerAnswer2");
    answer_list.Add("PainkillerAnswer3");
    answer_list.Add("PainkillerAnswer4");
    GameState.Globals["PainkillerComplete"] = false;
    GameState.Globals["AddictedSurvivor"] = null;
    GameState.Globals["AddictedSurvivorAccuser"] = null;
    _d.PhotoTexture = InterfaceManager.TextureAssets["painkiller_2_jar.jpg"];
    return answer_list;
  }

  /// <summary>
  /// Checks run cheapest first: mode, completion flag, elapsed time, the DilemmaPass roll, and only
  /// then the scan over every location.
  /// </summary>
  public static bool Dilemma_Painkiller_Conditions(ref Tortevik.EventsManager.Dilemma _d)
  {
    if (gameModes.Contains(GameState.GameMode) == false) {
      return false;
    } else if ((bool)GameState.Globals["PainkillerComplete"]) {
      return false;
    } else if ((GameManager.CurrentDate - GameManager.StartDate).Hours < 6) {
      return false;
    } else if (!HelperFunctions.DilemmaPass(0.25f, 60)) {
      return false;
    } else {
      // Threshold 3 means a pair qualifies only if its average relationship score is below 3.
      worst_pair = GetWorstRelationshipWithSearcher(3);
      if (worst_pair == null) {
        return false;
      } else {
        // Marking complete at selection makes every later Conditions call return false, so the
        // dilemma fires once.
        SetComplete();
        return true;
      }
    }
  }

  public static string Dilemma_Painkiller_ShortDescription(ref Tortevik.EventsManager.Dilemma _d) { return "Painkiller"; }

  /// <summary>
  /// Builds the prompt text and fixes the survivor pair and location; if no pair is stored, it
  /// rescans with the looser threshold 10.
  /// </summary>
  public static string Dilemma_Painkiller_LongDescription(ref Tortevik.EventsManager.Dilemma _d)
  {
    if (worst_pair == null) {
      worst_pair = GetWorstRelationshipWithSearcher(10);
    }
    SurvivorCollection pair = worst_pair;
    Tortevik.SurvivorManager.Survivor addicted = pair[0];
    Tortevik.SurvivorManager.Survivor accuser = pair[1];
    // Stores the pair in globals so the answer handlers can read them back through GetAddicted and
    // GetAccuser.
    SetSurvivorPair(addicted, accuser);
    var loc = accuser.Location;

    // The accuser's location is used for the dilemma, for both diary entries and for the pool of
    // possible injury victims.
    _d.Location = loc;
    d_location = loc;

    string result = (
      accuser.Name + " says " + HeShe(accuser).ToLower() + " saw " + addicted.Name +" steal and hide some painkillers while searching the " + loc.Name.ToLower() + ". \n\n" +
      addicted.Name + " says they help " + HimHer(addicted).ToLower() + " cope with chronic pain. " +
      "We could demand that " + HeShe(addicted).ToLower() + " hand over the pills, but that might lead to severe withdrawal symptoms. "
    );
    tracker.Initialise(d_location);
    return result;
  }

  public static string Dilemma_Painkiller_OnClick(ref Tortevik.EventsManager.Dilemma _d)
  {
    return null;
  }

  public static string Dilemma_PainkillerAnswer_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
  {
    return "Take the pills.";
  }

  public static string Dilemma_PainkillerAnswer_OnClick(ref Tortevik.EventsManager.Dilemma _d)
  {
    // This isn't a very good outcome.
    var addicted = GetAddicted();
    var accuser = GetAccuser();
    // The victim is drawn from survivors at d_location other than the addicted one, so the accuser
    // can be the one struck.
    var victim = ChooseSurvivorToHurt();
    var injury = CauseInjury(victim);

    var loc = d_location;
    string desc = accuser.Name + " said " + HeShe(accuser).ToLower() + " saw " + addicted.Name +" steal and hide some painkillers while searching the " + loc.Name.ToLower() + ". " +
      "\n\n" + "We confronted " + HimHer(addicted).ToLower() + " about it and " + HeShe(addicted).ToLower() + " said " + HeShe(addicted).ToLower() +
      "'d been using them to cope with chronic pain. " +
      "\n\n" + "We didn't believe " + HimHer(addicted).ToLower() + ". " +
      "\n\n" + "We took the pills from " + HimHer(addicted).ToLower() + " and " + HeShe(addicted).ToLower() + " lashed out and struck " + victim.Name + ", " +
      "giving " + HimHer(victim).ToLower()  + " " + injury.ToLower();
    desc += "\n\n" + "But it's doubtful the injury would be worse than the withdrawal symptoms. ";

    // Each stat gets a modifier with argument 2000 and a negative value of its base scaled by
    // Next(50, 100)/100. For example, base 10 and a draw of 75 give 10 × 0.75 × -1 = -7.5, which
    // Math.Ceiling rounds toward zero to -7.
    addicted.Statistics.Wits.AddModifier("Withdrawal - dull",     2000, (int)Math.Ceiling(addicted.Statistics.Wits.BaseValue  * ((float)GameManager.Random.Next(50, 100) / 100.0f) * -1.0f));
    addicted.Statistics.Grit.AddModifier("Withdrawal - fragile",  2000, (int)Math.Ceiling(addicted.Statistics.Grit.BaseValue  * ((float)GameManager.Random.Next(50, 100) / 100.0f) * -1.0f));
    addicted.Statistics.Acumen.AddModifier("Withdrawal - unaware",2000, (int)Math.Ceiling(addicted.Statistics.Acumen.BaseValue * ((float)GameManager.Random.Next(50, 100) / 100.0f) * -1.0f));
    addicted.Statistics.Vigour.AddModifier("Withdrawal - weak",   2000, (int)Math.Ceiling(addicted.Statistics.Vigour.BaseValue * ((float)GameManager.Random.Next(50, 100) / 100.0f) * -1.0f));

    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(
      desc,
      loc,
      DiaryManager.DiaryEntry.DiaryEntryPriorities.Low
    ));

    // Setting the globals should happen last to prevent another survivor from taking this event.
    GameState.Globals["AddictedSurvivor"] = null;
    SetComplete();
    tracker.StoreChoice(_d.ShortDescription);
    return null;
  }

  public static string Dilemma_PainkillerAnswer2_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
  {
    return "Leave it be.";
  }

  public static string Dilemma_PainkillerAnswer2_OnClick(ref Tortevik.EventsManager.Dilemma _d)
  {
    // Don't worry about removing the pills.
    var addicted = GetAddicted();
    var accuser = GetAccuser();
    var loc = d_location;

    string desc = accuser.Name + " said " + HeShe(accuser).ToLower() + " saw " + addicted.Name +" steal and hide some painkillers while searching the " + loc.Name.ToLower() + ". " +
      "\n\n" + "We confronted " + HimHer(addicted).ToLower() + " about it and " + HeShe(addicted).ToLower() + " said " + HeShe(addicted).ToLower() +
      "'d been using them to cope with chronic pain. " +
      "\n\n" + "We don't know if " + HeShe(addicted).ToLower() + " was telling the truth, but we can't have " + HimHer(addicted).ToLower() + " going through withdrawals right now. ";
    desc += accuser.Name + " wasn't happy with the decision. " + HeShe(accuser) + " warned us to keep an eye on our painkillers. ";
    // Only this answer harms the accuser's relationships with the others at the location.
    HatesEveryoneAtLocation(loc, accuser);

    DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(
      desc,
      loc,
      DiaryManager.DiaryEntry.DiaryEntryPriorities.Low
    ));

    SetComplete();
    tracker.StoreChoice(_d.ShortDescription);
    return null;
  }

  /// <summary>
  /// Setting the flag makes Conditions return false from then on.
  /// </summary>
  public static void SetComplete()
  {
    GameState.Globals["PainkillerComplete"] = true;
  }

  public static void SetSurvivorPair(Survivor addicted, Survivor accuser)
  {
    GameState.Globals["AddictedSurvivor"] = addicted;
    GameState.Globals["AddictedSurvivorAccuser"] = accuser;
  }

  public static Survivor GetAddicted()
  {
    return (Survivor)GameState.Globals["AddictedSurvivor"];
  }

  public static Survivor GetAccuser()
  {
    return (Survivor)GameState.Globals["AddictedSurvivorAccuser"];
  }

  /// <summary>
  /// Copies the location's survivors into a new collection, so removing the addicted survivor
  /// leaves the location's own list unchanged.
  /// </summary>
  public static Survivor ChooseSurvivorToHurt()
  {
    SurvivorCollection sc = new SurvivorCollection();
    sc.AddRange(d_location.Survivors);
    sc.Remove(GetAddicted());
    return sc[GameManager.Random.Next(0, sc.Count - 1)];
  }

  /// <summary>
  /// Picks an injury name, inflicts the matching InjuryDatabase entry on the survivor with the
  /// given cause text, and returns its Description for the diary text.
  /// </summary>
  private static string CauseInjury(Survivor s)
  {
    var injuries = new string[] {
      "Broken left arm",
      "Broken right arm",
      "Lacerations",
      "Contusions",
      "Broken left leg",
      "Broken right leg",
      "Concussion"
    };

    var index = GameManager.Random.Next(0, injuries.Length - 1);
    s.Inflict(InjuryDatabase[injuries[index]], false, "Dilemma | Killed fighting over painkillers");
    return InjuryDatabase[injuries[index]].Description;
  }

  /// <summary>
  /// Scans for the lowest average relationship between a survivor assigned to a SearchRooms or
  /// ExploreLocation task and another survivor at the same location. The threshold starts at
  /// min_rel and drops to each better match, so only pairs strictly below min_rel can win. The
  /// searcher is always at index 0.
  /// </summary>
  private static SurvivorCollection GetWorstRelationshipWithSearcher(float min_rel = 3f) {
    float rel = min_rel;
    SurvivorCollection worst_pair = new SurvivorCollection();
    foreach (var loc in GameState.Locations.AllLocations) {
      // Only zombie-free locations with an active task and at least three survivors are scanned,
      // which leaves at least two others besides the searcher.
      if (loc.ActiveTasks.Count > 0 && loc.Survivors.Count >= 3 && loc.GetZombieCount() == 0) {
        // Check if any of the location's tasks are "SearchRooms" or "ExploreLocation".
        foreach (var task in loc.ActiveTasks) {
          if (task.Name == "SearchRooms" || task.Name == "ExploreLocation") {
            // Get the worst relationship of any of those surivors to the other survivors at the location.
            foreach (var s1 in task.AssignedSurvivors)
            foreach (var s2 in loc.Survivors) {
              if (s1 == s2) {
                continue;
              }
              SurvivorCollection pair = new SurvivorCollection();
              pair.Add(s1);
              pair.Add(s2);
              // Example: with threshold 3, scores of 2.5 then 1.0 leave the 1.0 pair, and a pair
              // scoring exactly 3 never qualifies because the comparison is strict.
              float avg = pair.GetAverageRelationshipScore();
              if (avg < rel) {
                rel = avg;
                worst_pair = pair;
              }
            }
          }
        }
      }
    }
    // An empty collection means no pair beat the threshold, and that is reported as null.
    if (worst_pair.Count == 2) {
      return worst_pair;
    } else {
      return null;
    }
  }

  /// <summary>
  /// Pronoun helpers: Female gets the feminine form and every other value the masculine,
  /// capitalised so callers lowercase them mid-sentence.
  /// </summary>
  public static string HeShe(Survivor s)    { return s.Gender == Gender.Female ? "She"  : "He"; }
  public static string HimHer(Survivor s)   { return s.Gender == Gender.Female ? "Her"  : "Him"; }
  public static string HisHer(Survivor s)   { return s.Gender == Gender.Female ? "Her"  : "His"; }
  public static string HisHers(Survivor s)  { return s.Gender == Gender.Female ? "Hers" : "His"; }

  /// <summary>
  /// Pairs the accuser with each other survivor at the location and applies a negative experience
  /// of 2.0 to every pair.
  /// </summary>
  private static void HatesEveryoneAtLocation(Location loc, Survivor angry_s) {
    foreach (var s in loc.Survivors) {
      if (s == angry_s || GameManager.Random.Next(1, 1) != 1) {
        continue;
      }
      var sC = new SurvivorCollection(){ angry_s, s };
      sC.ApplyNegativeExperience(2.0f);
    }
  }
}
