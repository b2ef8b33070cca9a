/*
 * Builds a rumour about a survivor's past creative work and turns the chosen wording into
 * relationship changes with the other living survivors, plus a diary entry. The description is a
 * template made of tagged option groups, and the choices made from it come back to the apply step
 * keyed by the tag names action, popularity and demographic1 to demographic3. The apply step takes
 * the living survivors except the subject and scores each one against the chosen audience. It then
 * applies a positive or negative experience between each scored survivor and the subject, and
 * writes a diary entry listing who grew closer, who was disturbed and who did not care.
 */
using System.Collections.Generic;

public class ZafehouseScript_Rumour_Celebrity
{
    public static string Rumour_Celebrity_Description(Tortevik.SurvivorManager.Survivor s)
    {
        // Each [tag]{a|b|c} group offers its listed options under that tag. The audience groups
        // come from the helpers below, so a finished sentence reads, for example, "popular among
        // wealthy, older men".
        return s.HeShe() + " [action]{wrote an article for the local paper|wrote a book|directed a film} that was [popularity]{slightly|moderately|outrageously} popular among [demographic3]" + GetDemographic3String() + ", [demographic1]" + GetDemographic1String() + " [demographic2]" + GetDemographic2String() + ". ";
    }

    public static void Rumour_Celebrity_Apply(Tortevik.SurvivorManager.Survivor s, Dictionary<string, string> choices)
    {
        // Find impacted survivors.
        Tortevik.SurvivorManager.SurvivorCollection allSurvivors = new Tortevik.SurvivorManager.SurvivorCollection();
        // A new collection is filled here, so removing the subject below changes only this copy
        // and not the game's living survivor list.
        allSurvivors.AddRange(Tortevik.GameState.Survivors.LivingSurvivors);
        allSurvivors.Remove(s); // Exclude the one the rumour is about for this calc
        // GetImpact returns three collections in a fixed order: liked, disturbed, then
        // indifferent. It also applies the experience changes while it sorts the survivors.
        List<Tortevik.SurvivorManager.SurvivorCollection> impactedSurvivors = GetImpact(allSurvivors, s, choices);
        Tortevik.SurvivorManager.SurvivorCollection likedRumourSurvivors = impactedSurvivors[0];
        Tortevik.SurvivorManager.SurvivorCollection hatedRumourSurvivors = impactedSurvivors[1];
        Tortevik.SurvivorManager.SurvivorCollection notCaredAboutSurvivors = impactedSurvivors[2];

        // Diaries - start and end.
        EntryBuilder builder = new EntryBuilder(s.Location);
        string diaryEntryStart = "A rumour spread around the group. ";
        diaryEntryStart += RetrieveFinalRumourString(s, choices);
        builder.AddString(diaryEntryStart);

        // Diaries - building up results
        string diaryEntryEnd = null;
        // The ending starts as null and each clause is appended with +=, which C# treats as
        // appending to an empty string. For example, one liker A and one disturbed B give "On
        // hearing the rumour, A was closer to S, but B was disturbed by the news. ". If no other
        // survivor is living, all three collections are empty and the ending stays null.
        if (likedRumourSurvivors.Count > 0)
        {
            diaryEntryEnd = "On hearing the rumour, " + likedRumourSurvivors.ToString() + " " + likedRumourSurvivors.WasWere().ToLower() + " closer to " + s.Name;
            if (hatedRumourSurvivors.Count > 0)
            {
                diaryEntryEnd += ", but ";
            }
        }
        if (hatedRumourSurvivors.Count > 0)
        {
            diaryEntryEnd += hatedRumourSurvivors.ToString() + " " + hatedRumourSurvivors.WasWere().ToLower() + " disturbed by the news";
        }
        // The full stop is added only when a liked or disturbed clause was written, so an ending
        // with only indifferent survivors starts directly with that sentence.
        if (likedRumourSurvivors.Count > 0 || hatedRumourSurvivors.Count > 0)
        {
            diaryEntryEnd += ". ";
        }
        if (notCaredAboutSurvivors.Count > 0)
        {
            diaryEntryEnd += notCaredAboutSurvivors.ToString() + " " + notCaredAboutSurvivors.WasWere().ToLower() + " indifferent about it. ";
        }
        builder.AddString(diaryEntryEnd);
        builder.WriteToDiary();
    }

    private static string RetrieveFinalRumourString(Tortevik.SurvivorManager.Survivor s, Dictionary<string, string> choices)
    {
        // The chosen words are inserted unchanged in the template's order: wealth group first,
        // then age group, then gender.
        return s.Name + " once " + choices["action"] + " that was " + choices["popularity"] + " popular among " + choices["demographic3"] + ", " + choices["demographic1"] + " " + choices["demographic2"] + ". ";
    }

    private static List<Tortevik.SurvivorManager.SurvivorCollection> GetImpact(Tortevik.SurvivorManager.SurvivorCollection s_s, Tortevik.SurvivorManager.Survivor rumoured_s, Dictionary<string, string> choices)
    {
        // Factor that each option has on the final count.
        Dictionary<string, float> rumourActions = new Dictionary<string, float>
        {
            { "wrote an article for the local paper", 0.5f },
            { "wrote a book",  1.0f },
            { "directed a film", 2.0f } // Max
        };

        // The chosen action and popularity strings must match these keys, and the action keys
        // above, word for word as the template offers them, or the lookups below throw.
        Dictionary<string, float> popularities = new Dictionary<string, float>
        {
            { "slightly" , 0.5f },
            { "moderately", 1.0f },
            { "outrageously", 2.0f } // Max
        };

        // Loop through impacted survivors. Float val = impact value.
        // Positive result for liking.
        // Negative result for not liking (stops an undercurrent of disapproving survivors being social).
        Dictionary<Tortevik.SurvivorManager.Survivor, float> combined = new Dictionary<Tortevik.SurvivorManager.Survivor, float>();
        // Every survivor starts at zero, so anyone who matches in neither pass still ends up in
        // the result as indifferent.
        foreach (Tortevik.SurvivorManager.Survivor s in s_s)
        {
            combined[s] = 0.0f; // Instantiates a 0.0f count for this survivor
        }

        // Count all positives.
        foreach (Tortevik.SurvivorManager.Survivor s in s_s)
        {
            // Only gender and wealth words can match, because Demographics has no mapping for the
            // age words. The base count is therefore 0 to 2.
            float count = 0.0f;

            if (Demographics(choices["demographic1"], s, false))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " identifies with audience: " + choices["demographic1"]);
                count += 1.0f;
            }

            if (Demographics(choices["demographic2"], s, false))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " identifies with audience: " + choices["demographic2"]);
                count += 1.0f;
            }

            if (Demographics(choices["demographic3"], s, false))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " identifies with audience: " + choices["demographic3"]);
                count += 1.0f;
            }

            // The action and popularity factors are added only when at least one audience word
            // matched. For example, a poor woman hearing that the subject "wrote a book" that was
            // "outrageously" popular among wealthy, older women scores 1 + 1.0 + 2.0 = 4.0.
            if (count > 0)
            {
                count += rumourActions[choices["action"]];
                count += popularities[choices["popularity"]];

                Tortevik.DebugManager.Log.Write(s.Name + " identifies with audience: " + count.ToString());

                combined[s] += count;
            }
        }

        // Count all negatives.
        foreach (Tortevik.SurvivorManager.Survivor s in s_s)
        {
            // The negative pass scores prejudice against the chosen gender or wealth group the
            // same way and subtracts it. If the poor woman above is also prejudiced against the
            // wealthy, she ends at 4.0 - 4.0 = 0 and is counted as indifferent.
            float count = 0.0f;

            if (Demographics(choices["demographic1"], s, true))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " disapproved of the work: " + choices["demographic1"]);
                count += 1.0f;
            }

            if (Demographics(choices["demographic2"], s, true))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " disapproved of the work: " + choices["demographic2"]);
                count += 1.0f;
            }

            if (Demographics(choices["demographic3"], s, true))
            {
                Tortevik.DebugManager.Log.Write(s.Name + " disapproved of the work:  " + choices["demographic3"]);
                count += 1.0f;
            }

            if (count > 0)
            {
                count += rumourActions[choices["action"]];
                count += popularities[choices["popularity"]];

                Tortevik.DebugManager.Log.Write(s.Name + " disapproved of the work: " + count.ToString());

                combined[s] -= count;
            }
        }

        // Pass it all through
        Tortevik.SurvivorManager.SurvivorCollection likedRumourSurvivors = new Tortevik.SurvivorManager.SurvivorCollection();
        Tortevik.SurvivorManager.SurvivorCollection hatedRumourSurvivors = new Tortevik.SurvivorManager.SurvivorCollection();
        Tortevik.SurvivorManager.SurvivorCollection notCaredAboutSurvivors = new Tortevik.SurvivorManager.SurvivorCollection();

        foreach (KeyValuePair<Tortevik.SurvivorManager.Survivor, float> kp in combined)
        {
            Tortevik.DebugManager.Log.Write("Total impact on " + kp.Key.Name + ": " + kp.Value.ToString());

            // Each non-zero total is applied to a two-survivor collection made of this survivor
            // and the subject. A negative total is passed to ApplyNegativeExperience still
            // negative.
            if (kp.Value > 0)
            {
                likedRumourSurvivors.Add(kp.Key);
                new Tortevik.SurvivorManager.SurvivorCollection { kp.Key, rumoured_s }.ApplyPositiveExperience(kp.Value);
            }
            else if (kp.Value < 0)
            {
                hatedRumourSurvivors.Add(kp.Key);
                new Tortevik.SurvivorManager.SurvivorCollection { kp.Key, rumoured_s }.ApplyNegativeExperience(kp.Value);
            }
            else if (kp.Value == 0)
            {
                notCaredAboutSurvivors.Add(kp.Key);
            }
        }

        return new List<Tortevik.SurvivorManager.SurvivorCollection> { likedRumourSurvivors, hatedRumourSurvivors, notCaredAboutSurvivors };
    }

    private static bool Demographics(string attribute, Tortevik.SurvivorManager.Survivor s, bool check_prejudices)
    {
        // Maps game values to the audience words. The loops below search these maps in reverse,
        // collecting every key whose word equals the attribute.
        Dictionary<Tortevik.SurvivorManager.Gender, string> genderRemap = new Dictionary<Tortevik.SurvivorManager.Gender, string>
        {
            { Tortevik.SurvivorManager.Gender.Female, "women" },
            { Tortevik.SurvivorManager.Gender.Male, "men" }
        };

        Dictionary<Tortevik.SurvivorManager.WealthLevels, string> wealthRemap = new Dictionary<Tortevik.SurvivorManager.WealthLevels, string>
        {
            { Tortevik.SurvivorManager.WealthLevels.MiddleClass, "middle-class" },
            { Tortevik.SurvivorManager.WealthLevels.Poor, "poor" },
            { Tortevik.SurvivorManager.WealthLevels.Rich, "wealthy" }
        };

        if (genderRemap.ContainsValue(attribute))
        {
            List<Tortevik.SurvivorManager.Gender> genders = new List<Tortevik.SurvivorManager.Gender>();
            foreach (KeyValuePair<Tortevik.SurvivorManager.Gender, string> kp in genderRemap)
            {
                if (kp.Value == attribute)
                {
                    genders.Add(kp.Key);
                }
            }

            // When check_prejudices is set, a match means the survivor is prejudiced against that
            // group. Otherwise a match means the survivor belongs to it.
            foreach (Tortevik.SurvivorManager.Gender g in genders)
            {
                if (check_prejudices && s.IsPrejudiceAgainst(g))
                {
                    return true;
                }
                else if (!check_prejudices && s.Gender == g)
                {
                    return true;
                }
            }
        }

        if (wealthRemap.ContainsValue(attribute))
        {
            List<Tortevik.SurvivorManager.WealthLevels> wealths = new List<Tortevik.SurvivorManager.WealthLevels>();
            foreach (KeyValuePair<Tortevik.SurvivorManager.WealthLevels, string> kp in wealthRemap)
            {
                if (kp.Value == attribute)
                {
                    wealths.Add(kp.Key);
                }
            }
            foreach (Tortevik.SurvivorManager.WealthLevels w in wealths)
            {
                if (check_prejudices && s.IsPrejudiceAgainst(w))
                {
                    return true;
                }
                else if (!check_prejudices && s.Wealth == w)
                {
                    return true;
                }
            }
        }

        // Words found in neither map, such as the age options, reach this point and never count.
        return false;
    }

    private static string GetDemographic1String()
    {
        return GetFormattedOptions(new List<string> { "middle-aged", "older", "young" });
    }

    private static string GetDemographic2String()
    {
        return GetFormattedOptions(new List<string> { "men", "women" });
    }

    private static string GetDemographic3String()
    {
        return GetFormattedOptions(new List<string> { "middle-class", "poor", "wealthy" });
    }

    /// <summary>
    /// Wraps the options in braces separated by bars, so "men" and "women" give {men|women}. An
    /// empty list returns only the opening brace, because the closing brace is added only after the
    /// last item.
    /// </summary>
    private static string GetFormattedOptions(List<string> options)
    {
        string remap = "{";
        for (int i = 0; i < options.Count; i++)
        {
            remap += options[i];
            if (i != options.Count - 1)
            {
                remap += "|";
            }
            else
            {
                remap += "}";
            }
        }
        return remap;
    }
}
