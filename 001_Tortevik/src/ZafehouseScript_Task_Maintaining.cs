/*
 * Runs an idle survivor task that repairs and upgrades barricades on a location's entrances, one
 * barricade item per simulation tick. The conditions let it start only at an investigated,
 * unsecured location that has survivors, barricade items and a partly barricaded entrance. Each
 * simulation tick reuses or builds a ranked list of entrances and a current target, and both are
 * kept in the location's CustomValues under two keys. It picks the barricade item whose bonus best
 * matches the target's shortfall, scales that item's bonuses by the group's effectiveness and
 * applies it. The turn tick deletes both keys, so ranking starts over each turn.
 */
using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.TaskManager;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.MapManager;

public class ZafehouseScript_Task_Maintaining
{
    /// <summary>
    /// The first key holds a List&lt;SortableEntrance&gt; sorted best-first, and the second holds
    /// the Entrance being worked on or null; both persist across simulation ticks of one location
    /// until OnTurnTick removes them.
    /// </summary>
    private static string maintenanceKey = "entrances_to_maintain";
    private static string maintenanceWorkedOnKey = "entrances_being_maintained";

    public static void Task_Maintaining_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 30;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.None);
        statisticsRequirements = new Survivor.SurvivorStatistics(3, 2, 1, 0, null);
        isIdleTask = true;
        // These use Dictionary.Add, which throws if extraParameters already holds either key.
        extraParameters.Add("Gerund", "Maintaining barricades");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Moderate);
    }

    /// <summary>
    /// All five checks must pass. IncompleteEntranceAvailable only counts strength strictly between
    /// 0 and the maximum, so a location whose entrances are all bare or all at full strength never
    /// starts this task.
    /// </summary>
    public static bool Task_Maintaining_Conditions(ref Task _t)
    {
        if (_t.Location.DiscoveryState == DiscoveryStates.Investigated && _t.Location.Survivors.Count > 0 && _t.Location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Barricade, false).Count > 0 && IncompleteEntranceAvailable(_t.Location) && _t.Location.GetFortificationLevel() == Location.FortificationLevels.Unsecured)
        {
            return true;
        }
        return false;
    }

    public static string Task_Maintaining_Status(ref Task _t)
    {
        return "Maintain barricades";
    }

    public static void Task_Maintaining_OnTurnTick(ref Task _t)
    {
        // With both keys gone, the next OnSimulationTick finds a null target and ranks the
        // entrances afresh.
        Location location = _t.Location;

        // Forget the maintenance plan at the end of each turn.
        if (location.CustomValues.ContainsKey(maintenanceKey))
        {
            location.CustomValues.Remove(maintenanceKey);
        }
        if (location.CustomValues.ContainsKey(maintenanceWorkedOnKey))
        {
            location.CustomValues.Remove(maintenanceWorkedOnKey);
        }
    }

    public static bool Task_Maintaining_OnSimulationTick(ref Task _t)
    {
        Location location = _t.Location;

        // On the first tick the keys are created; the target key is stored as null so the cast
        // below yields null and triggers ranking.
        if (!location.CustomValues.ContainsKey(maintenanceKey))
        {
            location.CustomValues.Add(maintenanceKey, new List<SortableEntrance>());
        }
        if (!location.CustomValues.ContainsKey(maintenanceWorkedOnKey))
        {
            location.CustomValues.Add(maintenanceWorkedOnKey, null);
        }

        List<SortableEntrance> candidates = (List<SortableEntrance>)location.CustomValues[maintenanceKey];
        Location.Entrance target = (Location.Entrance)location.CustomValues[maintenanceWorkedOnKey];

        // Ranking happens only when no target carried over; otherwise the candidate list saved on
        // the previous tick is reused unchanged.
        if (target == null)
        {
            // Rank every entrance that still has work left on it.
            foreach (Location.Entrance entrance in location.Entrances)
            {
                // Entrances that are fully barricaded are skipped, as is any entrance with zero
                // strength whose quality is already Fortified.
                if (!entrance.IsFullyBarricaded)
                {
                    if (entrance.BarricadeStrength > 0 || entrance.BarricadeQuality != Location.Entry.EntryBarricadeQualities.Fortified)
                    {
                        SortableEntrance candidate = new SortableEntrance();
                        candidate.Entry = entrance;

                        // Below full strength, each step from VeryEasy down to Hard is worth at
                        // least 90 points, more than the spread of at most 26 from the other
                        // terms, so accessibility decides the order down to Hard. Example: a
                        // VeryEasy door at 40% strength with Light quality scores 10000 + 10 + 5 +
                        // 5 = 10020.
                        switch (entrance.Accessibility)
                        {
                            case Location.Entry.EntryAccessibilities.VeryEasy:
                                candidate.Score += 10000;
                                break;
                            case Location.Entry.EntryAccessibilities.Easy:
                                candidate.Score += 1000;
                                break;
                            case Location.Entry.EntryAccessibilities.Moderate:
                                candidate.Score += 100;
                                break;
                            case Location.Entry.EntryAccessibilities.Hard:
                                candidate.Score += 10;
                                break;
                            case Location.Entry.EntryAccessibilities.VeryHard:
                                candidate.Score += 5;
                                break;
                        }

                        // A zero maximum gives NaN or Infinity here; NaN falls in no band and adds
                        // nothing, and a ratio from 0.75 up to just below 1 also adds nothing.
                        float strengthRatio = (float)entrance.BarricadeStrength / entrance.MaxBarricadeStrength;
                        if (strengthRatio != 1f)
                        {
                            if (strengthRatio < 0.25f)
                            {
                                candidate.Score += 15;
                            }
                            else if (strengthRatio < 0.5f)
                            {
                                candidate.Score += 10;
                            }
                            else if (strengthRatio < 0.75f)
                            {
                                candidate.Score += 5;
                            }
                        }
                        else
                        {
                            // At full strength the score is reset to 1, discarding the
                            // accessibility points, so entrances needing only a quality upgrade
                            // usually rank below those still missing strength.
                            candidate.Score = 1;
                        }

                        if (!entrance.IsWindow)
                        {
                            candidate.Score += 5;
                        }

                        switch (entrance.BarricadeQuality)
                        {
                            case Location.Entry.EntryBarricadeQualities.None:
                                candidate.Score += 7;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Weak:
                                candidate.Score += 6;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Light:
                                candidate.Score += 5;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Moderate:
                                candidate.Score += 4;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Heavy:
                                candidate.Score += 3;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Reinforced:
                                candidate.Score += 2;
                                break;
                            case Location.Entry.EntryBarricadeQualities.Fortified:
                                candidate.Score += 1;
                                break;
                        }

                        candidates.Add(candidate);
                    }
                }
            }

            // CompareTo compares the other score against this one, so the sort is descending and
            // index 0 holds the highest score; List.Sort is not stable, so ties end up in no fixed
            // order.
            candidates.Sort();
            if (candidates.Count > 0)
            {
                target = candidates[0].Entry;
            }
        }

        if (target != null)
        {
            // A carried-over target was always taken from candidates[0], so removing index 0 drops
            // it and moves on to the next-ranked entrance; if none is left, the task stops.
            if (target.IsFullyBarricaded && candidates.Count > 0)
            {
                candidates.RemoveAt(0);
                if (candidates.Count > 0)
                {
                    target = candidates[0].Entry;
                }
                else
                {
                    _t.AssignedSurvivors.Clear();
                    return false;
                }
            }
            else if ((target.IsFullyBarricaded && candidates.Count == 0) || !IncompleteEntranceAvailable(location))
            {
                _t.AssignedSurvivors.Clear();
                DebugManager.Log.Write("No entrances available for maintenance.", false);
                return false;
            }

            // Only barricade items of Obvious visibility are used; when there are none, the
            // assigned survivors are cleared.
            ItemCollection barricades = location.GetAllItems().GetItemsOfType(Item.GameItemTypes.Barricade, false).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
            if (barricades.Count > 0)
            {
                // Strength is restored first; quality is raised only once strength is full and
                // quality is still below Fortified.
                if (target.BarricadeStrength < target.MaxBarricadeStrength)
                {
                    if (target.MaxBarricadeStrength == 0)
                    {
                        DebugManager.HaltExecution();
                    }

                    // Pick the piece whose strength bonus best fills the gap.
                    int missingStrength = target.MaxBarricadeStrength - target.BarricadeStrength;
                    Item bestPiece = null;
                    int bestDifference = 0;
                    foreach (Item piece in barricades)
                    {
                        int bonus = piece.GetProperty<Item.BarricadeProperties>().StrengthBonus;
                        int difference = Math.Abs(missingStrength - bonus);
                        if (bestPiece == null || difference < bestDifference)
                        {
                            bestPiece = piece;
                            bestDifference = difference;
                        }
                    }

                    // The bonuses on bestPiece are rewritten through GetProperty before
                    // ApplyBarricade is called on it.
                    AdjustBarricadeBonuses(_t, ref bestPiece);
                    target.ApplyBarricade(bestPiece);
                }
                else if (target.BarricadeQuality != Location.Entry.EntryBarricadeQualities.Fortified)
                {
                    if (target.MaxBarricadeStrength == 0)
                    {
                        DebugManager.HaltExecution();
                    }

                    // Pick the piece whose quality bonus best fills the gap.
                    int missingQuality = target.BarricadeQualityUpgradeRequirement - target.BarricadeQualityUpgradeLevel;
                    Item bestPiece = null;
                    int bestDifference = 0;
                    foreach (Item piece in barricades)
                    {
                        int bonus = piece.GetProperty<Item.BarricadeProperties>().QualityBonus;
                        int difference = Math.Abs(missingQuality - bonus);
                        if (bestPiece == null || difference < bestDifference)
                        {
                            bestPiece = piece;
                            bestDifference = difference;
                        }
                    }

                    AdjustBarricadeBonuses(_t, ref bestPiece);
                    target.ApplyBarricade(bestPiece);
                }
            }
            else
            {
                _t.AssignedSurvivors.Clear();
                DebugManager.Log.Write("No barricades available, maintenance not possible.", false);
                return false;
            }

            // Noise is made when 10 exceeds the draw; if draws run from 0 to 99, that happens on
            // the ten values 0 to 9.
            MakeIncidentalNoise(_t, 10);
            // Saving the list and target lets the next tick resume on the same entrance without
            // re-ranking until the turn tick clears them.
            location.CustomValues[maintenanceKey] = candidates;
            location.CustomValues[maintenanceWorkedOnKey] = target;
        }

        // Every path in this method returns false.
        return false;
    }

    public static void Task_Maintaining_OnFirstRun(ref Task _t)
    {
    }

    /// <summary>
    /// Example: effectiveness 1.0 with two survivors whose average relationship score is 6 becomes
    /// 1.0 − (1 − 0.6) = 0.6, so a StrengthBonus of 25 becomes (int)15.0 = 15. An average above 10
    /// raises effectiveness, and an effectiveness of 0 or less gives bonuses of 0 or below.
    /// </summary>
    private static void AdjustBarricadeBonuses(Task _t, ref Item barricade_piece)
    {
        float effectiveness = _t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(_t);
        Item.BarricadeProperties properties = barricade_piece.GetProperty<Item.BarricadeProperties>();

        // Groups that don't get along work less well together.
        if (_t.AssignedSurvivors.Count > 1)
        {
            effectiveness -= 1f - _t.AssignedSurvivors.GetAverageRelationshipScore() / 10f;
        }

        // The int cast truncates toward zero, so small bonuses scaled below 1 become 0.
        properties.StrengthBonus = (int)(properties.StrengthBonus * effectiveness);
        properties.QualityBonus = (int)(properties.QualityBonus * effectiveness);
    }

    private static void MakeIncidentalNoise(Task _t, int frequency)
    {
        if (frequency > GameManager.Random.Next(0, 100))
        {
            _t.Location.MakeNoise(Loudness.Medium, true);
        }
    }

    /// <summary>
    /// Only a strength strictly between 0 and the maximum counts, so bare and fully repaired
    /// entrances are both ignored.
    /// </summary>
    private static bool IncompleteEntranceAvailable(Location loc)
    {
        foreach (Location.Entrance entrance in loc.Entrances)
        {
            if (entrance.BarricadeStrength > 0 && entrance.BarricadeStrength < entrance.MaxBarricadeStrength)
            {
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// Wraps an entrance with its ranking score so the candidate list can be sorted by List.Sort.
    /// </summary>
    private class SortableEntrance : IComparable<SortableEntrance>
    {
        private int _score;
        private Location.Entrance _entry;

        public int Score
        {
            get { return _score; }
            set { _score = value; }
        }

        public Location.Entrance Entry
        {
            get { return _entry; }
            set { _entry = value; }
        }

        /// <summary>
        /// The reversed comparison orders the highest score first; other must not be null, since
        /// its Score is read directly.
        /// </summary>
        public int CompareTo(SortableEntrance other)
        {
            return other.Score.CompareTo(_score);
        }
    }
}
