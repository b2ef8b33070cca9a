/*
 * Turns a task into one pass/fail roll against a running difficulty. The constructor sets that
 * difficulty to the base value; callers then apply any of the Add modifier methods, each of which
 * multiplies, divides or adds to it and records the result under a label in modifier_dict. Roll
 * clamps the difficulty to the bounds, copies the labels into output_lines, optionally logs them,
 * compares the random roll with the difficulty and passes the outcome to TrackTask. Modifiers have
 * to run before Roll, and a second Roll on the same instance throws because output_lines is filled
 * with Dictionary.Add.
 */
using System;
using System.Collections.Generic;
using Tortevik;


public class TaskCalculator
{
	private TaskManager.Task _t;
	private float base_difficulty;
	private LocationManager.Location loc;

	private float difficulty;
	private float min_difficulty;
	private float max_difficulty;
	private float final_difficulty;

	private bool debug_on = false;

	/// <summary>
	/// Labelled modifier results, each stored as "value (difficulty after it)"; applying the same
	/// label again overwrites its entry.
	/// </summary>
	private Dictionary<string, string> modifier_dict = new Dictionary<string, string>();
	private Dictionary<string, string> output_lines = new Dictionary<string, string>();
	/// <summary>
	/// Tools that contributed a positive value; TrackTask counts every entry, so a tool added by
	/// two AddSurvivorToolBonus calls is counted twice.
	/// </summary>
	private ItemManager.ItemCollection items_used = new ItemManager.ItemCollection();
	/// <summary>
	/// Survivors credited with success or failure by TrackTask; entries are kept unique.
	/// </summary>
	private SurvivorManager.SurvivorCollection survivors_in_roll = new SurvivorManager.SurvivorCollection();

	public string MoveTask = null; // if set, will search survivor's occupation for task effectiveness overrides

	/// <summary>
	/// A negative max_diff makes the base difficulty the cap; min_diff defaults to 1, so the
	/// difficulty used by Roll can't drop below 1.
	/// </summary>
	public TaskCalculator(TaskManager.Task task, float base_diff = 90, float max_diff = 95, float min_diff = 1)
	{
		_t = task;
		loc = _t.Location;

		base_difficulty = base_diff;
		difficulty = base_difficulty;
		min_difficulty = min_diff;

		if (max_diff < 0)
			max_difficulty = base_difficulty;
		else
			max_difficulty = max_diff;

	}

	public void OutputRollResultToDebugWindow(bool option = true)
	{
		if (option)
			debug_on = true;
		else
			debug_on = false;
	}

	public bool Roll() {
		bool result;
		int roll = Tortevik.GameManager.Random.Next(0, 100);

		// Clamp to bounds
		if (difficulty < min_difficulty) {
			difficulty = min_difficulty;
		} else if (difficulty > max_difficulty) {
			difficulty = max_difficulty;
		}
		
		// Keeps the clamped value; a difficulty driven to 90000 by a near-zero effectiveness is
		// stored as 95 with the default bounds.
		final_difficulty = difficulty;

		BuildChallengeResultDict(roll);
		if (debug_on)
			OutputChallengeResult(roll);

		// Success needs the roll strictly above the difficulty: at difficulty 60 a roll of 60
		// fails and 61 passes.
		result = roll > difficulty;
		TrackTask(result);
		return result;
	}

	public bool RollAndAdjustRelationships(float positive_rel_mod = -1, float negative_rel_mod = -1)
	{
		bool result = Roll();

		// With fewer than two assigned survivors the roll is still made and tracked, but no
		// relationship changes.
		if (_t.AssignedSurvivors.Count < 2)
			return result;

		// Divide by zero? unmodded gives 0.0666666
		if (positive_rel_mod < 0)
			positive_rel_mod = 2.0f / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count;

		// Negative arguments select the default 2 / (60 / TickInterval) / survivor count, the same
		// for both; with TickInterval 10 and three survivors that is 2 / 6 / 3 ≈ 0.111.
		if (negative_rel_mod < 0)
			negative_rel_mod = 2.0f / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count;

		// A pass applies positive experience across all assigned survivors and a fail applies
		// negative experience; the roll result is returned unchanged.
		if (result)
		{
			_t.AssignedSurvivors.ApplyPositiveExperience(positive_rel_mod, _t);
			return true;
		}
		
		else
		{
			_t.AssignedSurvivors.ApplyNegativeExperience(negative_rel_mod, _t);
			return false;
		}
	}

    // 0.666 if task has 10 ticks, with two survivors, who cares about their teammates a lot (rel = 2). Picking up rel for over an hour is a little generous
    public bool RollAndAdjustRelationshipsOnSurvivor(SurvivorManager.Survivor s, float positive_rel_mod = -1, float negative_rel_mod = -1)
    {
        // Same roll and default modifiers as RollAndAdjustRelationships, but the experience goes
        // through HelperFunctions with survivor s as its focus rather than across the whole group.
        bool result = Roll();

        if (_t.AssignedSurvivors.Count < 2)
            return result;

        // Divide by zero? unmodded gives 0.0666666
        if (positive_rel_mod < 0)
            positive_rel_mod = 2.0f / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count;

        if (negative_rel_mod < 0)
            negative_rel_mod = 2.0f / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count;

        if (result)
        {
            HelperFunctions.ApplyPositiveExperienceOnSurvivor(_t.AssignedSurvivors, s, positive_rel_mod, _t);
            return true;
        }

        else
        {
            HelperFunctions.ApplyNegativeExperienceOnSurvivor(_t.AssignedSurvivors, s, negative_rel_mod, _t);
            return false;
        }
    }

	/// <summary>
	/// Applies the effectiveness bonus once per assigned survivor, so the divisions compound: two
	/// survivors at 1.5 turn 90 into 90 / 1.5 / 1.5 = 40.
	/// </summary>
	public void AddAllAssignedSurvivorsEffectivenessBonus(float baseline = 0f) {
		foreach (SurvivorManager.Survivor s in _t.AssignedSurvivors) {
			AddSurvivorEffectivenessBonus(s, baseline);
			if (!survivors_in_roll.Contains(s))
				survivors_in_roll.Add(s);
		}
	}

	/// <summary>
	/// Divides the difficulty by the survivor's effectiveness, so 2.0 halves it and 0.5 doubles it.
	/// The value comes from TaskManager, is replaced by the occupation's override when MoveTask is
	/// set and listed, and is halved for the weather-sensitive tasks in rain or storm before the
	/// floor checks below.
	/// </summary>
	public void AddSurvivorEffectivenessBonus(SurvivorManager.Survivor s, float baseline = 0f) {
		float eff = TaskManager.CalculateSurvivorEffectivenessForTask (_t, s, 1f);

        if (MoveTask != null && s.Occupation.TaskOverrides.ContainsKey(MoveTask))
        {
            eff = s.Occupation.TaskOverrides[MoveTask];
            InternalExtensions.StringToConsole("Overriding " + _t.Name + " effectiveness: " + s.Name + " - " + eff);
        }
		
		// Semi-hardcoded weather effect
		List<string> weather_penalised_tasks = new List<string> { "Spot", "Patrol", "Snipe" };
		if (weather_penalised_tasks.Contains(_t.Name))
		{
			if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Raining || 
				GameState.Environment.Weather == GameState.Environment.WeatherStates.Storming)
			{
				eff *= 0.5f;
				InternalExtensions.StringToConsole("Poor weather for " + _t.Name + ": " + s.Name + " - " + eff);
			}
		}

		// Zero becomes 0.001 so the division stays finite; 90 / 0.001 = 90000, which Roll later
		// clamps to max_difficulty.
		if (eff == 0) {
			eff = 0.001f;
		}
		// baseline is a floor, so with baseline 1 a survivor can only lower or keep the
		// difficulty.
		if (eff <= baseline) {
			eff = baseline;
		}

		difficulty /= eff;

		// Keyed by survivor name, so a repeat call for the same survivor overwrites the entry but
		// still divides again.
		string key = s.Name + " effectiveness";
		string value = (eff.ToString() + " (" + difficulty + ")");
		
		if (!modifier_dict.ContainsKey(key))
			modifier_dict.Add(key, null);
		modifier_dict[key] = value;

		if (!survivors_in_roll.Contains(s))
			survivors_in_roll.Add(s);
	}

	/// <summary>
	/// Raises difficulty by rel_mod times itself, where rel_mod = (1 - average relationship / 10) *
	/// max_impact. An average of 4 with max_impact 0.5 gives 0.3, turning 90 into 117; with fewer
	/// than two assigned survivors rel_mod stays 0 and only the entry is recorded.
	/// </summary>
	public void AddRelationshipPenalty(float max_impact = 0.5f) {
		SurvivorManager.SurvivorCollection all_s = _t.AssignedSurvivors;
		float rel_mod = 0f;
		if (all_s.Count > 1) {
			rel_mod = (1f - (all_s.GetAverageRelationshipScore () / 10f)) * max_impact;
		}
		difficulty += (rel_mod * difficulty);

		if (!modifier_dict.ContainsKey("Relationship penalty"))
			modifier_dict.Add("Relationship penalty", null);
		modifier_dict["Relationship penalty"] = (rel_mod.ToString() + " (" + difficulty + ")");
	}

	/// <summary>
	/// Sums the named property over every tool the survivor carries, a flashlight counting double
	/// at night, and scales difficulty by 1 - bonus / 100 * max_impact: a total of 30 at impact 1
	/// turns 90 into 63. A product above 100 makes the factor negative, and the min clamp below
	/// then lifts the result.
	/// </summary>
	public void AddSurvivorToolBonus(SurvivorManager.Survivor s, string tool_property, float max_impact = 1f) {
		// Max bonus from all items
		int bonus = 0;
		foreach (ItemManager.Item i in s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Tool, false))
		{
			int multiplier = 1;
			if (i.Name == "Flashlight" && GameState.Time.IsDay == false) {
				multiplier = 2;
			}
			bonus += i.GetPropertyValue(ItemManager.Item.GameItemTypes.Tool, tool_property) * multiplier;

			// Only tools with a positive value for this property count as used for tracking.
			if (i.GetPropertyValue(ItemManager.Item.GameItemTypes.Tool, tool_property) > 0)
				items_used.Add(i);
		}
		difficulty *= (1.0f - (((float)bonus / 100.0f) * max_impact));
		if (difficulty < min_difficulty) {
			difficulty = min_difficulty;
		}

		if (!modifier_dict.ContainsKey("Tool bonus"))
			modifier_dict.Add("Tool bonus", null);
		modifier_dict["Tool bonus"] = (bonus.ToString() + " (" + difficulty + ")");
	}

	public void AddCorpseToRoomRatioModifier(float exponent = 2.5f)
	{
		// Adds floor(ratio ^ exponent): a corpse-to-room ratio of 2 with exponent 2.5 gives
		// floor(5.66) = 5, and any ratio from 0 up to just below 1 adds 0.
		int bonus = (int)Math.Floor (Math.Pow (_t.Location.GetCorpseToRoomRatio(), exponent));
		difficulty += bonus;

		if (!modifier_dict.ContainsKey("Corpse ratio penalty"))
			modifier_dict.Add("Corpse ratio penalty", null);
		modifier_dict["Corpse ratio penalty"] = (bonus.ToString() + " (" + difficulty + ")");
	}
	
	public void AddSurvivorWeaponBonus(SurvivorManager.Survivor s, string weapon_property, float max_impact = 1f) {
		// The property string picks the range and whether damage or accuracy is measured; an
		// unrecognised string falls back to close-range accuracy.
		BattleManager.SurvivorBattleResult.CombatDistances combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Close;
		bool damage_check = false;
		if (weapon_property == "AccuracyFar") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Far;
		} else if (weapon_property == "AccuracyNear") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Near;
		} else if (weapon_property == "AccuracyClose") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Close;
		} else if (weapon_property == "DamageFar") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Far;
			damage_check = true;
		} else if (weapon_property == "DamageNear") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Near;
			damage_check = true;
		} else if (weapon_property == "DamageClose") {
			combat_dist = BattleManager.SurvivorBattleResult.CombatDistances.Close;
			damage_check = true;
		}

		int max_bonus = 0;
		// Uses the best weapon for that range, or the survivor's assigned weapon when none is
		// found.
		ItemManager.Item best_weapon = BattleManager.GetBestWeapon(s, s.Items, combat_dist);
		if (best_weapon == null) {
			best_weapon = s.BattleProperties.AssignedWeapon;
		}
		if (damage_check)
			max_bonus = BattleManager.CalculateSurvivorDamageWithWeapon(s, best_weapon, combat_dist);
		else
			max_bonus = BattleManager.CalculateSurvivorAccuracyWithWeapon(s, best_weapon, combat_dist);
		
		// Same scaling as the tool bonus: 40 at impact 0.5 turns 90 into 72. There is no min clamp
		// here, so only Roll's clamp bounds it.
		difficulty *= (1.0f - (((float)max_bonus / 100.0f) * max_impact));

		if (!modifier_dict.ContainsKey("Weapon bonus"))
			modifier_dict.Add("Weapon bonus", null);
		modifier_dict["Weapon bonus"] = (max_bonus.ToString() + " (" + difficulty + ")");
	}

	public void AddCustomModifier(string modifier_name, float value)
	{
		// Plain multiplier: 0.8 lowers the difficulty by a fifth and 1.2 raises it by a fifth.
		difficulty = value * difficulty;

		if (!modifier_dict.ContainsKey(modifier_name))
			modifier_dict.Add(modifier_name, null);
		modifier_dict[modifier_name] = (value.ToString() + " (" + difficulty + ")");
	}

	private void BuildChallengeResultDict(int roll = -1)
	{
		// Every label goes in with Dictionary.Add, so a custom modifier name must differ from the
		// fixed labels such as "Location" or "Difficulty".
		output_lines.Add("Task challenge", _t.Name);
        if (_t.Location != null)
            output_lines.Add("Location", _t.Location.Name);
		output_lines.Add("Base difficulty", base_difficulty.ToString());
		foreach (KeyValuePair<string, string> kv in modifier_dict)
		{
			output_lines.Add(kv.Key, kv.Value);
		}
		output_lines.Add("Final bonuses", GetFinalBonuses().ToString());
		output_lines.Add("Difficulty", difficulty.ToString());

		// The default -1 leaves out the Roll entry.
		if (roll >= 0)
			output_lines.Add("Roll", roll.ToString());
	}

	private string OutputChallengeResult(int roll = -1)
	{
		// Joins each entry as "key:value" on its own line and writes it to the debug log without
		// an alert; Roll ignores the returned string.
		string output = "\n";
		foreach(KeyValuePair<string, string> kv in output_lines)
		{
			output += (kv.Key + ":" + kv.Value + "\n");
		}

		DebugManager.Log.Write(output, generateAlert: false);
		return output;
	}

	public int GetFinalBonuses()
	{
		// Percentage reduction from the base, rounded up: 45 against base 90 gives ceil(0.5 * 100)
		// = 50, and a raised difficulty gives a negative value.
		return (int)(Math.Ceiling((1f - (difficulty / base_difficulty)) * 100f));
	}

	public Dictionary<string, string> GetChallengeResultSummary()
	{
		// Returns the live dictionary, which stays empty until Roll has run.
		return output_lines;
	}

	public void TrackTask(bool success)
	{
		// Roll calls this itself, so a separate call records the outcome again. Each survivor in
		// the roll gets a success or a fail, the location gets one activity, and each used-tool
		// entry gets one usage.
		TaskTracker tt = Trackers.GetTaskTracker(_t);

		foreach(SurvivorManager.Survivor s in survivors_in_roll)
		{
			if (success)
				tt.SurvivorSuccess(s);
			else
				tt.SurvivorFail(s);
		}
		tt.IncrementLocationActivity(loc);

		foreach(ItemManager.Item i in items_used)
		{
			tt.IncrementItemUsage(i);
		}
	}
}
