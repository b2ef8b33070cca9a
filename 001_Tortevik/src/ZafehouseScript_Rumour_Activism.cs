/*
 * Builds a rumour that paints one survivor as an activist and applies its effect on the rest of
 * the group. The description method shuffles the occupation names, drops the subject's own, and
 * emits a template of bracketed tags, each followed by a brace group of alternatives. The choices
 * dictionary given to the apply method must hold a picked value under each tag: engagement,
 * importance, occupation1 and occupation2. The apply method scores the other living survivors,
 * shifts their relationships with the subject and writes a diary entry naming who grew closer, who
 * was disturbed and who was indifferent.
 */
using System;
using static Tortevik.SurvivorManager;
using static Tortevik.GameManager;
using static Tortevik.DiaryManager;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using Tortevik;

/*
 * Helper class for ZafehouseRumourScripts. A mess of Rumour_'s.
 */
public class ZafehouseScript_Rumour_Activism
{
    /// <summary>
    /// Hold the two halves of the shuffled occupation list from the most recent description call.
    /// </summary>
    private static List<string> occ_list_1;
    private static List<string> occ_list_2;

    public static string Rumour_Activism_Description(Survivor s)
    {
        List<string> all_occupations = new List<string>(SurvivorManager.OccupationsDatabase.Keys);
        Functions.ShuffleList<string>(ref all_occupations);

        //remove the one that we're partaking in from the split.
        all_occupations.Remove(s.Occupation.Name);

        // The first half takes the floor of half the count and the second takes the ceiling,
        // starting where the first ends, so an odd count puts the extra name in the second list;
        // for example 7 names split into 3 and 4, with the second half starting at index 3.
        occ_list_1 = all_occupations.GetRange(0, (int)Math.Floor((float)all_occupations.Count / 2));
        occ_list_2 = all_occupations.GetRange((int)Math.Floor((float)all_occupations.Count / 2), (int)Math.Ceiling((float)all_occupations.Count / 2));

        // Each square-bracket tag labels the brace group after it, and those labels are the keys
        // later read from choices; the occupation options are pluralised by appending s.
        string output = s.HeShe() + " [engagement]{was a member of|spoke at a rally for|was leader of} the [importance]{local|State|National} Association for Concerned " + s.Occupation.Name + "s, [occupation1]" + GetOccupationString(occ_list_1) + ", and [occupation2]" + GetOccupationString(occ_list_2) + ". ";
        return output;
    }

    public static void Rumour_Activism_Apply(Survivor s, Dictionary<string, string> choices)
    {
        SurvivorCollection positive_impacters;
        SurvivorCollection negative_impacters;
        SurvivorCollection neutral_impacters;

        SurvivorCollection applicaple_survivors = new SurvivorCollection();
        applicaple_survivors.AddRange(GameState.Survivors.LivingSurvivors);
        applicaple_survivors.Remove(s);

        // GetImpact returns the positive, negative and neutral groups in that order, and it has
        // already changed relationships by the time it returns.
        List<SurvivorCollection> impacted = GetImpact(applicaple_survivors, s, choices);

        positive_impacters = impacted[0];
        negative_impacters = impacted[1];
        neutral_impacters = impacted[2];

        EntryBuilder eb = new EntryBuilder(s.Location);

        string output = "A rumour spread around the group. ";
        output += RetrieveFinalRumourString(s, choices);

        eb.AddString(output);

        // Starting from null is fine for the += steps below, because C# concatenation treats a
        // null string as empty.
        string impact_string = null;
        if (positive_impacters.Count > 0)
        {
            impact_string = "On hearing the rumour, " + positive_impacters.ToString() + " became closer to " + s.Name;
            if (negative_impacters.Count > 0)
            {
                impact_string += ", but ";
            }
        }
        if (negative_impacters.Count > 0)
        {
            impact_string += negative_impacters.ToString() + " " + negative_impacters.WasWere().ToLower() + " disturbed by the news";
        }

        // One full stop closes the closer/disturbed sentence whether one or both clauses were
        // written, e.g. "On hearing the rumour, A became closer to B, but C was disturbed by the
        // news. "
        if (positive_impacters.Count > 0 || negative_impacters.Count > 0)
        {
            impact_string += ". ";
        }

        if (neutral_impacters.Count > 0)
        {
            impact_string += neutral_impacters.ToString() + " " + neutral_impacters.WasWere().ToLower() + " indifferent about it. ";
        }

        eb.AddString(impact_string);
        eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
    }

    private static string RetrieveFinalRumourString(Survivor s, Dictionary<string, string> choices)
    {
        return "Apparently, " + s.Name + " was something of an activist. " + s.HeShe() + " " + choices["engagement"] +
            " the " + choices["importance"] + " Association for Concerned " + s.Occupation.Name + "s, " + choices["occupation1"] +
            ", and " + choices["occupation2"] + ". ";
    }

    private static List<SurvivorCollection> GetImpact(SurvivorCollection s_s, Survivor rumoured_s, Dictionary<string, string> choices)
    {
        //define scales here.
        Dictionary<string, float> engagement_scale = new Dictionary<string, float>() { 
            { "was a member of", 0.5f }, 
            { "spoke at a rally for", 2f }, 
            { "was leader of", 3f } 
        };
        Dictionary<string, float> importance_scale = new Dictionary<string, float>() { 
            { "local", 0.5f }, 
            { "State", 1f }, 
            { "National", 2f } 
        };

        //get list of impacts.
        Dictionary<Survivor, float> impacts = new Dictionary<Survivor, float>();
        foreach (Survivor s in s_s)
        {
            impacts[s] = 0f;
        }

        // TrimEnd removes every trailing 's', not just one, turning the pluralised choice back
        // into a name to compare with Occupation.Name.
        string occupation1 = choices["occupation1"].TrimEnd(new char[]{'s'});
        string occupation2 = choices["occupation2"].TrimEnd(new char[]{'s'});

        foreach (Survivor s in s_s)
        {
            float impact = 0f;

            //first, let's see if they share an occupation affiliation.
            if (s.Occupation.Name == occupation1 || s.Occupation.Name == occupation2)
            {
                impact += 3f;
            }

            // Only a survivor who shares a chosen occupation scores; for example, a match with
            // "spoke at a rally for" and "State" gives 3 + 2 + 1 = 6, while a non-match stays at
            // 0.
            if (impact > 0f)
            {
                impact += engagement_scale[choices["engagement"]];
                impact += importance_scale[choices["importance"]];
                DebugManager.Log.Write(s.Name + " identifies with support group: " + impact.ToString(), false);
                impacts[s] += impact;
            }
        }

        //evaluate and return.
        SurvivorCollection positive_impact = new SurvivorCollection();
        SurvivorCollection negative_impact = new SurvivorCollection();
        SurvivorCollection neutral_impact = new SurvivorCollection();

        foreach (KeyValuePair<Survivor, float> p in impacts)
        {
            DebugManager.Log.Write("Total impact on " + p.Key.Name + ": " + p.Value.ToString(), false);
            if (p.Value > 0f)
            {
                positive_impact.Add(p.Key);
                // The experience goes to the pair of this survivor and the subject, weighted by
                // the survivor's score.
                SurvivorCollection s_c = new SurvivorCollection() { p.Key, rumoured_s };
                s_c.ApplyPositiveExperience(p.Value, null);
            }
            else if (p.Value < 0f)
            {
                negative_impact.Add(p.Key);
                SurvivorCollection s_c = new SurvivorCollection() { p.Key, rumoured_s };
                s_c.ApplyNegativeExperience(p.Value, null);
            }
            else if (p.Value == 0f)
            {
                neutral_impact.Add(p.Key);
            }
        }

        return new List<SurvivorCollection>() { positive_impact, negative_impact, neutral_impact };
    }

    /// <summary>
    /// Pluralises by appending s, so Doctor and Nurse become {Doctors|Nurses}.
    /// </summary>
    private static string GetOccupationString(List<string> occupations)
    {
        List<string> occ_plurals = new List<string>();
        foreach (string occ in occupations)
        {
            occ_plurals.Add(occ + "s");
        }

        return GetFormattedOptions(occ_plurals);
    }

    private static string GetFormattedOptions(List<string> options)
    {
        string output = "{";
        // The closing brace is only added together with the last option, so an empty list returns
        // just "{".
        for (int i = 0; i < options.Count; i++)
        {
            output += options[i];
            if (i != options.Count - 1)
            {
                output += "|";
            }
            else
            {
                output += "}";
            }
        }

        return output;
    }
}
