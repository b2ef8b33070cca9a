/*
 * Runs a music-playing idle task in which a musician with a guitar-like tool plays for the other
 * survivors at a location. Initialise fills in the task's settings and extra parameters.
 * Conditions gates on cooldown, audience size, the absence of zombies, the assigned survivor's
 * occupation and a visible tool with a MusicBonus. OnSimulationTick makes one roll, applies either
 * a grit boost or a failure outcome, then clears the assignment. SetDelay and MusicCooldownPassed
 * share two location CustomValues keys, "!music_delay" and "!last_music_session", so each session
 * blocks the next until the delay has passed.
 */
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.MapManager;
using System.Linq;

using System;
using System.Collections.Generic;

class ZafehouseScript_Task_PlayMusic
{

    public static void Task_PlayMusic_Initialise(ref int tickInterval, ref SurvivorPersonality personalityRequirements, ref Survivor.SurvivorStatistics statisticsRequirements, ref bool isIdleTask, ref Dictionary<string, object> extraParameters)
    {
        tickInterval = 45;
        personalityRequirements = new SurvivorPersonality(SurvivorPersonality.RIASECPriority.High, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.None, SurvivorPersonality.RIASECPriority.Medium, SurvivorPersonality.RIASECPriority.Low, SurvivorPersonality.RIASECPriority.Medium);
        statisticsRequirements = new Survivor.SurvivorStatistics(2, 3, 0, 1);
        isIdleTask = true;

        extraParameters.Add("Gerund", "Playing music");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Small);
        extraParameters.Add("ConditionsText", "Requires a musician, a guitar and an audience of at least two others.");
        extraParameters.Add("Knowledge", new Dictionary<string, float>() { { "Musician", 5f } });
    }

    public static bool Task_PlayMusic_Conditions(ref Task _t)
    {
        if (!MusicCooldownPassed(_t))
            return false;

        // The count includes the musician when present, so two survivors here may still be too few
        // for OnSimulationTick, which needs three.
        if (_t.Location.Survivors.Count < 2 || _t.Location.GetZombieCount() > 0)
            return false;

        // Only the first assigned survivor is checked, and with nobody assigned this check passes.
        if (_t.AssignedSurvivors.Count > 0 && _t.AssignedSurvivors[0].Occupation.Name != "Musician")
            return false;

        // Only tools of Obvious visibility count; one with MusicBonus above zero is enough.
        foreach (Item item in _t.Location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Item.GameItemTypes.Tool))
        {
            if (item.GetProperty<Item.ToolProperties>().MusicBonus > 0)
                return true;

        }
        return false;
    }

    public static string Task_PlayMusic_Status(ref Task _t)
    {
        return "Play music.";
    }

    public static void Task_PlayMusic_OnTurnTick(ref Task _t)
    {
       
    }

    public static bool Task_PlayMusic_OnSimulationTick(ref Task _t)
    {
        // Runs before the count check, so a non-musician, or one who could not be given a
        // MusicBonus tool, ends the tick here with nothing played.
        AssignInstrument(_t, _t.AssignedSurvivors);

        if (_t.AssignedSurvivors.Count == 0)
            return false;

        // Three means the performer plus at least two listeners; clearing the assignment stops the
        // task.
        if (_t.Location.Survivors.Count < 3)
        {
            _t.AssignedSurvivors.Clear();
            return false;
        }

        Survivor player = _t.AssignedSurvivors[0];

        SurvivorCollection audience = new SurvivorCollection();
        audience.AddRange(_t.Location.Survivors);
        // The performer is taken out so the relationship loop only scores listeners, and the
        // division below never sees an empty audience.
        if (audience.Contains(player))
            audience.Remove(player);

        float avgMood = 0; // average mood for the listeners.

        // Starting at 11 lets the first score of 3 or less be taken. leastTolerant ends as the
        // lowest-scoring listener at or below 3, with ties keeping the earliest, or null if none
        // qualify.
        float maxAnnoyedness = 11;
        Survivor leastTolerant = null;
        foreach (Survivor s in audience)
        {
            float mood = SurvivorManager.Relationships[s, player].Score;
            avgMood += mood;
            if (mood < maxAnnoyedness && mood <= 3)
            {
                maxAnnoyedness = mood;
                leastTolerant = s;
            }
        }

        float averageMood = avgMood / audience.Count;
        // For example, an average of 6 gives 0.4 and a Relationships modifier of 1 + 1.2 = 2.2; an
        // average of 10 gives 1.0, and an average of 0 gives 4.0.
        float moodModifier = 1 - (averageMood / 10);

        TaskCalculator tc = new TaskCalculator(_t, 95, 95, 1);
        tc.AddSurvivorEffectivenessBonus(player);
        tc.AddSurvivorToolBonus(player, "MusicBonus", 1);
        tc.AddCustomModifier("Relationships", 1 + (3 * moodModifier));
        tc.OutputRollResultToDebugWindow(true);
        bool success = tc.Roll();

        if (success)
        {
            foreach (Survivor listener in audience)
            {
                // The bonus is ceil(base grit × average / 2), so base 4 with average 6 adds 12,
                // for 180 units of the Grit modifier's timing.
                listener.Statistics.Grit.AddModifier("Song in " + listener.HisHer().ToLower() + " heart", 180, (int)Math.Ceiling(listener.Statistics.Grit.BaseValue * (averageMood / 2)));
            }

            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(audience.ToString() + " " + audience.WasWere().ToLower() + " motivated by " + player.Name + "'s tune. ", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
            AudioManager.Play("guitarmusic1", AudioManager.VolumeLevels.Medium);
            _t.Location.Survivors.ApplyPositiveExperience(1.0F, null);
        }
        else if (leastTolerant != null)
        {
            // Failure has consequences only when some listener scored 3 or less; otherwise the
            // roll fails quietly and only the clear and delay below apply.
            AudioManager.Play("amb_22_guitar_fail", AudioManager.VolumeLevels.Medium);
            if (ZafehouseScript_RelationshipEvents.SurvivorsCanHurtEachOther())
            {
                // CauseInjury's returned text is lowercased into the diary line.
                string injuryResult = HelperFunctions.CauseInjury(player, null, "Task | Killed after being hit by guitar");
                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(player.Name + "'s performance was cut short when " + leastTolerant.Name + " snatched the guitar and hit " + player.HimHer().ToLower() + " with it. " + player.Name + " has " + injuryResult.ToLower() + ". ", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
            }
            else
            {
                DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(player.Name + "'s performance was cut short when " + leastTolerant.Name + " snatched the guitar and smashed it against the wall.", _t.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
            }

            if (!player.Dead)
            {
                // Iterating a copy allows removal during the loop. Every item named exactly
                // "Guitar" is removed and destroyed, but only while the player is alive.
                foreach (Item guitar in player.Items.ToList())
                {
                    if (guitar.Name == "Guitar")
                    {
                        player.Items.Remove(guitar);
                        guitar.Destroy();
                    }
                }

            }

        }

        // Both success and failure reach here, so every roll records a new session and returns
        // false.
        _t.AssignedSurvivors.Clear();

        SetDelay(_t);
        return false;
    }

    public static void Task_PlayMusic_OnFirstRun(ref Task _t)
    {

    }

    private static void AssignInstrument(Task _t, SurvivorCollection survivors)
    {
        // A copy is iterated because AssignedSurvivors, which is also the collection passed in, is
        // changed inside the loop.
        foreach (Survivor s in survivors.ToList())
        {
            if (s.Occupation.Name != "Musician" || !s.AssignItemWithBestProperty(_t, Item.GameItemTypes.Tool,"MusicBonus", Loudness.High))
            {
                _t.AssignedSurvivors.Remove(s);
            }
        }
    }

    /// <summary>
    /// The delay is stored as whole hours, with 3 as the default, alongside the current game time.
    /// </summary>
    private static void SetDelay(Task _t, int delay = 3)
    {
        if (!_t.Location.CustomValues.ContainsKey("!music_delay"))
        {
            _t.Location.CustomValues.Add("!music_delay", 0);
        }
        _t.Location.CustomValues["!music_delay"] = delay;

        if (!_t.Location.CustomValues.ContainsKey("!last_music_session"))
        {
            _t.Location.CustomValues.Add("!last_music_session", new DateTime());
        }
        _t.Location.CustomValues["!last_music_session"] = GameState.Time.Now;
    }

    private static bool MusicCooldownPassed(Task _t)
    {
        // A missing key means no session has been recorded, so music is allowed.
        if (!_t.Location.CustomValues.ContainsKey("!music_delay"))
            return true;

        if (!_t.Location.CustomValues.ContainsKey("!last_music_session"))
            return true;


        int delay = (int)_t.Location.CustomValues["!music_delay"];
        TimeSpan elapsed = GameState.Time.Now - (DateTime)_t.Location.CustomValues["!last_music_session"];

        // The comparison is strict, so with a 3-hour delay exactly 3 hours elapsed still blocks.
        if (elapsed.TotalHours > delay)
            return true;

        return false;
    }
}
