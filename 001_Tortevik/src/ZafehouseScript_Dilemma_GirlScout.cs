/*
 * Runs a one-off dilemma in which a girl asks to be let into a survivor-held location, in Rescue
 * and Repair modes only. Initialise resets the GirlScout_* globals and names three answers.
 * Conditions picks a location and checks the start delay, and LongDescription builds the prompt
 * and decides whether she looks bitten. Each answer's OnClick writes the diary, may infect a
 * survivor, may hand out a rescue item and closes the dilemma through CompleteDilemma. The chosen
 * location is held in the static d_location and read by every later step, and outcomes go to the
 * dilemma tracker; LPHelpers, also here, builds a star-rating report of survivors per task and
 * move order, prints it and copies it to the clipboard.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Windows;
using Tortevik;

public class ZafehouseScript_Dilemma_GirlScout
{
	/// <summary>
	/// Location where the current run plays out; set by Conditions or else by LongDescription, then
	/// read by every OnClick and by ReceiveVictoryItem without a null check.
	/// </summary>
	static Tortevik.LocationManager.Location d_location = (Tortevik.LocationManager.Location)null;
	/// <summary>
	/// Fetched in Initialise by the dilemma's short description; every answer stores its choice and
	/// result variables on it.
	/// </summary>
	private static DilemmaTracker tracker;
	/// <summary>
	/// Conditions returns false in any mode not listed here, and ReceiveVictoryItem only has an
	/// item for these two modes.
	/// </summary>
	private static List<Tortevik.GameManager.GameModes> gameModes = new List<Tortevik.GameManager.GameModes>()
	{
		Tortevik.GameManager.GameModes.Rescue, 
		Tortevik.GameManager.GameModes.Repair
	};
	/// <summary>
	/// Reads the globals that Initialise sets, so it expects Initialise to have run.
	/// </summary>
	public static void OutputDilemmaStatus()
	{
		new EntryBuilder(null).AddString("--- GirlScout status ---").AddString("Start delay: " + GameState.Globals["GirlScout_Delay"].ToString()).AddString("Bite noticed: " + GameState.Globals["GirlScout_Bitten"].ToString()).AddString("Turned away: " + GameState.Globals["GirlScout_TurnedAway"].ToString()).AddString("Killed by survivors: " + GameState.Globals["GirlScout_GirlKilled"].ToString()).AddString("Dilemma completed: " + GameState.Globals["GirlScout_Completed"].ToString()).AddString("Date completed: " + ((DateTime)GameState.Globals["GirlScout_Completed_Date"]).ToString()).AddString("Radio received: " + GameState.Globals["GirlScout_RadioReceived"].ToString()).WriteToDebugger();
	}
	/// <summary>
	/// Each returned answer name is the prefix of a ShortDescription and OnClick pair below.
	/// </summary>
	public static List<string> Dilemma_GirlScout_Initialise(ref Tortevik.EventsManager.Dilemma _d)
	{
		tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);

		List<string> t = new List<string>();
		t.Add("GirlScoutAnswer");
		t.Add("GirlScoutAnswer2");
		t.Add("GirlScoutAnswer3");
		GameState.Globals["GirlScout_Bitten"] = false;
		GameState.Globals["GirlScout_TurnedAway"] = false;
		GameState.Globals["GirlScout_Completed"] = false;
		GameState.Globals["GirlScout_Completed_Date"] = new DateTime();
		// Whole days that must pass before Conditions can fire: 1 or 2 if GameManager.Random
		// follows System.Random, whose upper bound is exclusive.
		GameState.Globals["GirlScout_Delay"] = GameManager.Random.Next(1, 3);
		GameState.Globals["GirlScout_RadioReceived"] = false;
		GameState.Globals["GirlScout_GirlKilled"] = false;
		_d.PhotoTexture = InterfaceManager.TextureAssets["girlscout_7_shadow.jpg"];
		return t;
	}
	public static bool Dilemma_GirlScout_Conditions(ref Tortevik.EventsManager.Dilemma _d)
	{
		if (!gameModes.Contains(GameState.GameMode)) {
			return false;
		}

		// Cleared on every check; when the check fails, LongDescription falls back to the selected
		// location.
		d_location = null;
		TimeSpan elapsed = (GameManager.CurrentDate - GameManager.StartDate);
		int days_passed = elapsed.Days;
		Tortevik.LocationManager.Location target_location = null;
		// Takes the first living survivor standing in a location with at least one other survivor,
		// no zombies and no breach in progress.
		foreach (var survivor in GameState.Survivors.LivingSurvivors) {
			if (survivor.Location != null && !survivor.BreachingCombatMode && survivor.Location.Survivors.Count > 1 && survivor.Location.GetZombieCount() == 0) {
				target_location = survivor.Location;
				break;
			}
		}
		// Fires only while Completed is false and only after more whole days than the delay: with
		// a delay of 2 the earliest is three full days after the start.
		if (target_location != null && GameState.Globals["GirlScout_Completed"].Equals(false) && days_passed > (int)GameState.Globals["GirlScout_Delay"]) {
			d_location = target_location;
			_d.Location = target_location;
			// Family visit delay is the day-of-month difference plus a random 1 to 4.
			GameState.Globals["GirlScoutFamily_VisitDayDelay"] = (GameManager.CurrentDate.Day - GameManager.StartDate.Day) + GameManager.Random.Next(1, 5);
			return true;
		}
		return false;
	}
	public static string Dilemma_GirlScout_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
	{
		return "GirlScout";
	}
	public static string Dilemma_GirlScout_LongDescription(ref Tortevik.EventsManager.Dilemma _d)
	{
		// Reached when Conditions did not set a location; the selected location is used and the
		// family visit delay is rolled the same way.
		if (d_location == null) {
			d_location = GameState.Locations.SelectedLocation;
			_d.Location = d_location;
			GameState.Globals["GirlScoutFamily_VisitDayDelay"] = (GameManager.CurrentDate.Day - GameManager.StartDate.Day) + GameManager.Random.Next(1, 5);
		}
		string t = "A young girl has arrived at the " + d_location.Name.ToLower() + ". She says she can help us, but we have to let her in. ";
		// The first survivor here with Acumen or Wits above 8 (9 or more) spots the blood; this is
		// the only place GirlScout_Bitten becomes true, and the answer texts read it, so they
		// reflect the check only after this has run.
		foreach (Tortevik.SurvivorManager.Survivor survivorInLocation in d_location.Survivors)
		{
			if (survivorInLocation.Statistics.Acumen.Full > 8 || survivorInLocation.Statistics.Wits.Full > 8)
			{
				t = t + survivorInLocation.Name + " noticed some blood under her shirt. She may have been bitten. ";
				GameState.Globals["GirlScout_Bitten"] = true;
				break;
			}
		}
		// Binds the tracker to the location before any answer stores results on it.
		tracker.Initialise(d_location);
		return t;
	}
	public static string Dilemma_GirlScout_OnClick(ref Tortevik.EventsManager.Dilemma _d)
	{
		return null;
	}
	public static string Dilemma_GirlScoutAnswer_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
	{
		string t = "Turn her away.";
		return t;
	}
	/// <summary>
	/// No random outcome: it writes a diary line whose reason follows the bitten flag, then closes
	/// the dilemma without a kill.
	/// </summary>
	public static string Dilemma_GirlScoutAnswer_OnClick(ref Tortevik.EventsManager.Dilemma _d)
	{
		string t = "";
		if ((bool)GameState.Globals["GirlScout_Bitten"])
		{
			t = " she looked like she'd been bitten. ";
		}
		else
		{
			t = " it didn't feel right. ";
		}
		string text = "A young girl arrived at the " + d_location.Name.ToLower() + ". She said she could help us, but" + t + "We turned her away.";
		// Passing false also marks GirlScoutFamily_Completed.
		CompleteDilemma(false);
		DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(text, d_location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
		tracker.StoreChoice(_d.ShortDescription);
		tracker.StoreResultVariables("Looked bitten", GameState.Globals["GirlScout_Bitten"].ToString());
		return null;
	}
	/// <summary>
	/// Shows the restrain-and-search wording only when LongDescription found the bite.
	/// </summary>
	public static string Dilemma_GirlScoutAnswer2_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
	{
		string t = null;
		if ((bool)GameState.Globals["GirlScout_Bitten"])
		{
			t = "Take her in, restrain her and search her belongings.";
		}
		else
		{
			t = "Let her in and find out what she knows.";
		}
		return t;
	}
	/// <summary>
	/// In every branch she turns; only whether a survivor is infected is random. Odds: one in five
	/// if she looked bitten (Next(0,5) &gt; 3 passes only for 4), one in three otherwise (Next(0,3)
	/// &gt; 1 passes only for 2).
	/// </summary>
	public static string Dilemma_GirlScoutAnswer2_OnClick(ref Tortevik.EventsManager.Dilemma _d)
	{
		EntryBuilder entryBuilder = new EntryBuilder(d_location);
		string firstString = "A young girl arrived at the " + d_location.Name.ToLower() + ". ";
		string reference = null;
		bool bitten = false;
		Tortevik.SurvivorManager.Survivor survivor;
		if ((bool)GameState.Globals["GirlScout_Bitten"])
		{
			firstString += "She looked like she'd been bitten, but we took her in anyway. ";
			if (GameManager.Random.Next(0, 5) > 3)
			{
				survivor = d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)];
				survivor.Infect();
				bitten = true;
				reference = reference + "We were careful, but not careful enough - she managed to bite " + survivor.Name + " before we could stop her. ";
			}
			else
			{
				reference = reference + "We were lucky. In a few moments the girl turned and tried to bite " + d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)].Name + ", but we stopped her. ";
			}
		}
		else if (GameManager.Random.Next(0, 3) > 1)
		{
			survivor = d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)];
			survivor.Infect();
			bitten = true;
			reference = reference + "We were reckless - the girl had been bitten and turned on us. We killed her but " + survivor.Name + " was bitten. ";
		}
		else
		{
			reference += "We were reckless - the girl had been bitten and turned on us. We killed her before anyone else was bitten. ";
		}
		entryBuilder.AddString(firstString);
		entryBuilder.AddString(reference);
		// The returned text starts with a space so it follows "found" directly.
		string item = ReceiveVictoryItem();
		if (item != null) {
			entryBuilder.AddString("We searched her bag and found" + item);
		} else {
			entryBuilder.AddString("We searched her bag but found nothing of value. ");
		}
		entryBuilder.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
		// Counts as a kill, like answer three.
		CompleteDilemma(true);
		tracker.StoreChoice(_d.ShortDescription);
		tracker.StoreResultVariables("Received special item", item != null ? "True" : "False");
		tracker.StoreResultVariables("Looked bitten", GameState.Globals["GirlScout_Bitten"].ToString());
		tracker.StoreResultVariables("Girl bit survivor", bitten.ToString());
		return null;
	}
	public static string Dilemma_GirlScoutAnswer3_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
	{
		return "Kill her.";
	}
	/// <summary>
	/// Always makes a very loud noise at the location; infection odds are one in ten if she looked
	/// bitten (only 9 passes Next(0,10) &gt; 8) and one in three otherwise.
	/// </summary>
	public static string Dilemma_GirlScoutAnswer3_OnClick(ref Tortevik.EventsManager.Dilemma _d)
	{
		EntryBuilder entryBuilder = new EntryBuilder(d_location);
		string firstString = "A young girl arrived at the " + d_location.Name.ToLower() + ". ";
		string reference = null;
		bool bitten = false;
		Tortevik.SurvivorManager.Survivor survivor;
		if ((bool)GameState.Globals["GirlScout_Bitten"])
		{
			firstString += "She looked like she'd been bitten and we weren't taking any chances. But she knew what we were about to do and started screaming for help. ";
			if (GameManager.Random.Next(0, 10) > 8)
			{
				survivor = d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)];
				survivor.Infect();
				bitten = true;
				reference = reference + "In just a few moments she turned. She managed to bite " + survivor.Name + " before we could stop her. ";
			}
			else
			{
				reference = reference + "In a few moments the girl turned and tried to bite " + d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)].Name + ", but we stopped her. ";
			}
		}
		else
		{
			firstString += "Something didn't feel right about her - we decided to kill her. She knew what we were planning and started screaming for help. ";
			if (GameManager.Random.Next(0, 3) > 1)
			{
				survivor = d_location.Survivors[GameManager.Random.Next(0, d_location.Survivors.Count - 1)];
				survivor.Infect();
				bitten = true;
				reference = reference + "Her screams quickly turned to groans - it turned out she was bitten. She came at us and managed to bite " + survivor.Name + " before we could stop her. ";
			}
			else
			{
				reference += "Her screams quickly turned to groans - it turned out she was bitten. She came at us, but we killed her before she could infect anyone. ";
			}
		}
		entryBuilder.AddString(firstString);
		entryBuilder.AddString(reference);
		string item = ReceiveVictoryItem();
		if (item != null) {
			entryBuilder.AddString("We searched her bag and found" + item);
			tracker.StoreResultVariables("Received special item", "True");
		} else {
			entryBuilder.AddString("We searched her bag but found nothing of value. ");
			tracker.StoreResultVariables("Received special item", "False");
		}
		entryBuilder.AddString("Her screams will no doubt attract zombies from all over town.");
		// Loudness VeryHigh, matching the diary line about attracting zombies.
		d_location.MakeMassiveNoise(Tortevik.MapManager.Loudness.VeryHigh);
		entryBuilder.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
		CompleteDilemma(true);
		tracker.StoreChoice(_d.ShortDescription);
		tracker.StoreResultVariables("Received special item", item != null ? "True" : "False");
		tracker.StoreResultVariables("Looked bitten", GameState.Globals["GirlScout_Bitten"].ToString());
		tracker.StoreResultVariables("Girl bit survivor", bitten.ToString());
		return null;
	}
	/// <summary>
	/// Setting Completed stops Conditions from firing again, and today's date is recorded; true
	/// sets GirlKilled, false sets TurnedAway and GirlScoutFamily_Completed.
	/// </summary>
	public static void CompleteDilemma(bool killed)
	{
		if (killed)
		{
			GameState.Globals["GirlScout_GirlKilled"] = true;
		}
		else
		{
			GameState.Globals["GirlScout_TurnedAway"] = true;
			GameState.Globals["GirlScoutFamily_Completed"] = true;
		}
		GameState.Globals["GirlScout_Completed"] = true;
		GameState.Globals["GirlScout_Completed_Date"] = GameManager.CurrentDate;
	}
	/// <summary>
	/// Half the time returns null at once, since only 1 passes Next(0,2) &gt; 0. Otherwise gives
	/// the mode's key item if it has not been discovered, setting GirlScout_RadioReceived even for
	/// the Repair map; if already found, tries a random item and returns the note text only when
	/// one turns up.
	/// </summary>
	public static string ReceiveVictoryItem()
	{
		if (GameManager.Random.Next(0, 2) > 0)
		{
			return null;
		}
		string reference_text = null;
		string item_id = null;
		string again_string = null;
		switch (GameState.GameMode)
		{
			case Tortevik.GameManager.GameModes.Rescue:
				reference_text = " a walkie talkie. We can use this to contact the rescue chopper when it arrives. ";
				item_id = "Radio";
				again_string = " a note. It contains details about the rescue operation. ";
				break;
			case Tortevik.GameManager.GameModes.Repair:
				reference_text = " a map. We can use this to safely leave the town once we find a vehicle. ";
				item_id = "RepairMap";
				again_string = " a note. It contains details about recent scavenging operation. ";
				break;
		}
		Tortevik.RescueItemManager.RescueItem item = Tortevik.RescueItemManager.RescueItemDatabase[item_id];
		if (!Tortevik.RescueItemManager.DiscoveredRescueItems.Contains(item))
		{
			RescueItemHelpers.DiscoverItemAndAddDiaryEntry(null, item, d_location);
			GameState.Globals["GirlScout_RadioReceived"] = true;
			return reference_text;
		}
		Tortevik.RescueItemManager.RescueItem recovered_item = RescueItemHelpers.DiscoverRandomItemAndAddDiaryEntry(null, d_location);
		if (recovered_item != null)
		{
			return again_string;
		}

		return null;
	}
}
/// <summary>
/// Debug report of star counts for each living survivor at each task and move order.
/// </summary>
public class LPHelpers
{
    /// <summary>
    /// Task names dropped from the report on top of all rest and idle tasks.
    /// </summary>
    private static List<string> excluded_tasks = new List<string>{"DinnerParty", "CreateDistraction", "Rest", "IdleRest", "Drink", "LeaveTown"};

    /// <summary>
    /// Report label to raid action; the same labels are looked up in occupation TaskOverrides.
    /// </summary>
    private static Dictionary<string, Tortevik.LocationManager.RaidActions> move_orders = new Dictionary<string, Tortevik.LocationManager.RaidActions> {{"Assault", Tortevik.LocationManager.RaidActions.Assault}, {"Investigate", Tortevik.LocationManager.RaidActions.Investigate}, {"Breach", Tortevik.LocationManager.RaidActions.Breach}};

    /// <summary>
    /// Rows of label and value, where a null value marks a header. Nothing here clears it, so each
    /// call adds to the rows of earlier calls.
    /// </summary>
    private static List<string[]> lines = new List<string[]>();

    /// <summary>
    /// Headers get a blank line before them except the very first row; valued rows print as "label:
    /// value". The clipboard copy uses CRLF line breaks.
    /// </summary>
    public static void OutputSurvivorStats()
    {
        BuildStats();
        string output = null;
        foreach (string[] line in lines) {
            // Equals on arrays compares references, so only the actual first row object skips the
            // blank line.
            if (line.Length > 1 && line[1] == null && !line.Equals(lines.First())) {
                output += "\n";
            }
            output += line[0];
            if (line[1] != null) {
                output += ": " + line[1];
            }
            output += "\n";
        }
        output.StringToConsole();
        Clipboard.SetText(output.Replace("\n", "\r\n"));
    }

    private static void BuildStats()
    {
        // Lazy query, evaluated again each time it is enumerated below.
        var relevant_tasks = Tortevik.TaskManager.TaskDatabase.Where(task => !task.Value.IsRestTask && !task.Value.IsIdleTask && !excluded_tasks.Contains(task.Value.Name));

        AddLine("== Survivor effectiveness ==");
        foreach (Tortevik.SurvivorManager.Survivor survivor in GameState.Survivors.LivingSurvivors)
        {
            var scores = new Dictionary<string, int>();
            AddLine(survivor.Name + " " + survivor.LastName + " effectiveness");
            AddLine("Tasks");
            foreach (var item in relevant_tasks) {
                Tortevik.TaskManager.Task task = Tortevik.TaskManager.TaskDatabase[item.Value.Name].Clone();
                int task_score = Tortevik.TaskManager.GetStarCountForTaskForSurvivor(survivor, task);
                // Keyed by gerund; Dictionary.Add throws if two relevant tasks share one.
                scores.Add(task.Gerund, task_score);
            }
            foreach(var item in scores.OrderByDescending(score => score.Value))
            {
                AddLine(item.Key, item.Value.ToString());
            }
            var order_scores = new Dictionary<string, int>();
            // Visited alphabetically (Assault, Breach, Investigate); an occupation override for
            // the label replaces the computed star count.
            foreach (string order in move_orders.Keys.OrderBy(order => order)) {
                int order_score = Tortevik.TaskManager.GetStarCountForMoveActionForSurvivor(survivor, move_orders[order]);
                if (survivor.Occupation.TaskOverrides.ContainsKey(order)) {
                    order_score = survivor.Occupation.TaskOverrides[order];
                }
                order_scores.Add(order, order_score);
            }
            AddLine("Move orders");
            foreach(var item in order_scores.OrderByDescending(score => score.Value))
            {
                AddLine(item.Key, item.Value.ToString());
            }
        }

        // Same data pivoted: per task, survivors sorted by stars descending; per move order,
        // survivors in list order.
        AddLine("== Task effectiveness ==");
        foreach (var item in relevant_tasks) {
            Tortevik.TaskManager.Task temp_task = Tortevik.TaskManager.TaskDatabase[item.Value.Name].Clone();
            AddLine(temp_task.Gerund);
            var scores_by_survivor = from s in GameState.Survivors.LivingSurvivors select new { s, star_rating = Tortevik.TaskManager.GetStarCountForTaskForSurvivor(s, temp_task) };
            var scores_by_survivor_sorted = from c in scores_by_survivor orderby c.star_rating descending select new { name = c.s.Name + " " + c.s.LastName, eff = c.star_rating };
            foreach(var score in scores_by_survivor_sorted) {
                AddLine(score.name, score.eff.ToString());
            }
        }
        foreach (string order in move_orders.Keys.OrderBy(order => order)) {
            AddLine(order);
            foreach (Tortevik.SurvivorManager.Survivor survivor in GameState.Survivors.LivingSurvivors) {
                string name = survivor.Name + " " + survivor.LastName;
                int order_score = Tortevik.TaskManager.GetStarCountForMoveActionForSurvivor(survivor, move_orders[order]);
                if (survivor.Occupation.TaskOverrides.ContainsKey(order)) {
                    order_score = survivor.Occupation.TaskOverrides[order];
                }
                AddLine(name, order_score.ToString());
            }
        }
    }

    private static void AddLine(string label, string value)
    {
        // Both arguments must be non-null since ToString is called on them; headers use the
        // one-argument overload.
        lines.Add(new string[] {label.ToString(), value.ToString()});
    }

    private static void AddLine(string label)
    {
        lines.Add(new string[] {label, null});
    }
}
