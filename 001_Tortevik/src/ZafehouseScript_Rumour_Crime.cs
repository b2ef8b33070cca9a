/*
 * Spreads a crime rumour about one survivor and records how the rest of the living group reacts.
 * Rumour_Crime_Description yields a template whose bracketed keys (action, severity, prejudice1,
 * prejudice2, motivation) name the choices. Rumour_Crime_Apply then expects a dictionary holding a
 * chosen word for each of those keys. Apply passes the other living survivors to GetImpact, which
 * scores each one through Demographics and IsRacist, applies the experiences and splits the
 * survivors into positive, negative and neutral groups. Apply then writes those groups into a
 * single diary entry.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Media;
using Tortevik;
using static Tortevik.DiaryManager;
using static Tortevik.SurvivorManager;

public class ZafehouseScript_Rumour_Crime
{
    //On the first rumour selection, choices will be empty. Display a string with options in square brackets.
    public static string Rumour_Crime_Description(Survivor s)
    {
        // Each [key] is followed by its options in braces, separated by |. The prejudice lists
        // come from GetFormattedOptions, so the second one expands to [prejudice2]{male|female}.
        return s.HeShe() + " was [action]{accused|convicted} of committing a [severity]{serious|minor} crime. The victim was [prejudice1]" + GetPrejudice1String() + " and [prejudice2]" + GetPrejudice2String() + ", [motivation]{which were|but these were not} motivating factors."; 
    }

    public static void Rumour_Crime_Apply(Survivor s, Dictionary<string, string> choices)
    {
        
        //Get all survivors, removing the subject
        SurvivorCollection s_s = new SurvivorCollection();
        s_s.AddRange(GameState.Survivors.LivingSurvivors); //Make sure to apply rumours only on current living survivors, ie in the disaster. 
        // Removing the subject keeps them out of the scored groups, so no one reacts to a rumour
        // about themselves.
        s_s.Remove(s);
        
        //Get the rumour impact.
        List<SurvivorCollection> impact = GetImpact(s_s, s, choices);
        // GetImpact returns its groups by position: index 0 is positive, 1 is negative and 2 is
        // neutral.
        SurvivorCollection positive = impact[0];
        SurvivorCollection negative = impact[1];
        SurvivorCollection neutral = impact[2];

        //Write the rumour.
        EntryBuilder eb = new EntryBuilder(s.Location);
        string rumourString = "A rumour spread around the group. ";
        rumourString += RetrieveFinalRumourString(s, choices);
        
        eb.AddString(rumourString);      
        // final starts as null. C# string concatenation treats null as empty, so when only
        // negative reactions exist the sentence starts directly with the negative group.
        string final = null;
        
        // With one positive and one negative listener this yields: On hearing the rumour,
        // [positive] was closer to [subject], but [negative] was disturbed by the news. The verb
        // comes from WasWere, lower-cased.
        if(positive.Count > 0)
        {
            final = "On hearing the rumour, " + positive.ToString() + " " +
            positive.WasWere().ToLower() + " closer to " + s.Name;
            
            if(negative.Count > 0)
            {
                final += ", but ";
            }
        }
        if(negative.Count > 0)
        {
            final += negative.ToString() + " " + negative.WasWere().ToLower() + " disturbed by the news";
            
        }
        
        // The period closes the positive/negative clause only when one was written, so the neutral
        // clause is added as a separate sentence.
        if (positive.Count > 0 || negative.Count > 0)
        {
            final += ". ";
        }
        
        if(neutral.Count > 0)
        {
            final += neutral.ToString() + " " + neutral.WasWere().ToLower() + " indifferent about it. ";   
        }
        
        eb.AddString(final);
        
        eb.WriteToDiary(DiaryEntry.DiaryEntryPriorities.None);
    }
    
    
    /* HELPER METHODS BELOW */
    private static string RetrieveFinalRumourString(Survivor s, Dictionary<string, string> choices)
    {
        
        // Each choices lookup throws KeyNotFoundException if its key is missing, so all five keys
        // must be present. The number of years is drawn again on each call.
        string rs = "About " + Utility.ToWord(GameManager.Random.Next(2, 5)).ToLower() + " years ago, " 
            + s.Name + " was " 
            + choices["action"] + " of committing a " 
            + choices["severity"] + " crime. The victim was " 
            + choices["prejudice1"] + " and " 
            + choices["prejudice2"] + ", " 
            + choices["motivation"] + " motivating factors. ";
        return rs;
        
    }
    
    /// <summary>
    /// Scores each listener with a running total in s_boost: identifying with the victim subtracts,
    /// sharing the prejudice adds, and the sign of the total picks the group. Example: a female
    /// listener, with choices prejudice2 female, convicted, serious and which were, and no match on
    /// prejudice1. The identify pass gives 1 + 2 + 2 + 2 = 7, so her total is -7 unless the
    /// prejudice pass adds to it, and she lands in negative.
    /// </summary>
    private static List<SurvivorCollection> GetImpact(SurvivorCollection s_s, Survivor rumoured_s, Dictionary<string, string> choices)
    {
        //Encourage action word "convicted" (or default) over "accused."
        Dictionary<string, float> action_stat = new Dictionary<string, float>();
        // The choice words are used as dictionary keys, so they must match the template options
        // exactly, including case.
        action_stat.Add("accused", 0.5f);
        action_stat.Add("convicted", 2);

        //Encourage severity word "serious" over "minor."
        Dictionary<string, float> severity_stat = new Dictionary<string, float>();
        severity_stat.Add("serious", 2.0f);
        severity_stat.Add("minor", 0.5f);

        Dictionary<string, float> motivation_stat = new Dictionary<string, float>();
        motivation_stat.Add("which were", 2);
        motivation_stat.Add("but these were not", 0.5f);
        
        
        
        Dictionary<Survivor, float> s_boost = new Dictionary<Survivor, float>();
        foreach(Survivor s_i in s_s)
        {
           // Every listener gets an entry starting at 0, so listeners matched by neither pass
           // still appear and end up neutral.
           s_boost[s_i] = 0;
        }
        
        //If the subject of the rumour's demographics are defined in
        //a Boolean method, the rumour has a negative impact.
        foreach(Survivor s_i in s_s)
        {
            float impact = 0;
            if(Demographics(choices["prejudice1"], s_i, false))//false indicates not checking prejudices - used for negative sentiment.
            {
                Tortevik.DebugManager.Log.Write(s_i.Name + " identifies with victim: " + choices["prejudice1"]);
                // prejudice1 counts three times as much as prejudice2. The choice weights are
                // added only when at least one of them matched.
                impact += 3.0F;
            }
            if(Demographics(choices["prejudice2"], s_i, false))
            {
                Tortevik.DebugManager.Log.Write(s_i.Name + " identifies with victim: " + choices["prejudice2"]);
                impact += 1;
            }
            
            if(impact > 0)
            {
                impact += action_stat[choices["action"]];
                impact += severity_stat[choices["severity"]];
                impact += motivation_stat[choices["motivation"]];
                Tortevik.DebugManager.Log.Write(s_i.Name + " identifies with victim: " + impact);
                s_boost[s_i] -= impact;
                
            }
            
        }
        
        //If the subject of the rumour's demographics are prejudiced against
        //in a Boolean method, the rumour has a positive impact.
        foreach(Survivor s_i in s_s)
        {
            float impact = 0;
            // This pass runs separately from the first, so one listener can collect both a
            // subtraction and an addition, and the two net out.
            if(Demographics(choices["prejudice1"], s_i, true))//true indicates checking prejudices - positive sentiment.
            {
                Tortevik.DebugManager.Log.Write(s_i.Name + " approves of crime, shares prejudice against: " + choices["prejudice1"]);
                impact += 3.0F;
            }
            
            if(Demographics(choices["prejudice2"], s_i, true))
            {
                Tortevik.DebugManager.Log.Write(s_i.Name + " approves of crime, shares prejudice against:  " + choices["prejudice2"]);
                impact += 1;
            }
            
            if(impact > 0)
            {
                impact += action_stat[choices["action"]];
                impact += severity_stat[choices["severity"]];
                impact += motivation_stat[choices["motivation"]];
                Tortevik.DebugManager.Log.Write(s_i.Name + " supports prejudice: " + impact);
                s_boost[s_i] += impact;
            }
        }
        
        SurvivorCollection positive = new SurvivorCollection();
        SurvivorCollection negative = new SurvivorCollection();
        SurvivorCollection neutral = new SurvivorCollection();
        
        // A total of exactly 0 goes to neutral, whether nothing matched or both passes added equal
        // amounts.
        foreach(KeyValuePair<Survivor, float> kvp in s_boost)
        {
            Tortevik.DebugManager.Log.Write("Total impact on " + kvp.Key.Name + ": " + kvp.Value);
            if(kvp.Value > 0)
            {
                positive.Add(kvp.Key);
                // The experience is applied to a two-member collection of the listener and the
                // subject, with the signed total as its amount. The negative branch passes its
                // total as it stands, below zero.
                new SurvivorCollection{kvp.Key, rumoured_s}.ApplyPositiveExperience(kvp.Value);
            }
            
            else if(kvp.Value < 0)
            {
                negative.Add(kvp.Key);
                new SurvivorCollection{kvp.Key, rumoured_s}.ApplyNegativeExperience(kvp.Value);
            }
            
            else if(kvp.Value == 0)
            {
                neutral.Add(kvp.Key);
            }
            
        }
        
        // This order is the index order that Rumour_Crime_Apply reads.
        return new List<SurvivorCollection>{positive, negative, neutral};
    }

    /// <summary>
    /// Returns whether survivor s matches attribute. With check_prejudices false, it tests whether
    /// s has the trait; with true, whether s is prejudiced against it. Attribute words are looked
    /// up in the four maps below, then two special words are handled, and any other word returns
    /// false.
    /// </summary>
    private static bool Demographics(string attribute, Survivor s, bool check_prejudices)
    {
        var education = new Dictionary<EducationLevels, string>();
		// Several levels share one word, so one attribute can correspond to more than one enum
		// value, which is why the lookups below collect a list of matches. Example: uneducated
		// matches Uneducated, PrimarySchool and HighSchool, so a HighSchool survivor identifies
		// with an uneducated victim.
		education.Add(EducationLevels.Uneducated, "uneducated");
		education.Add(EducationLevels.PrimarySchool, "uneducated");
		education.Add(EducationLevels.HighSchool, "uneducated");
		education.Add(EducationLevels.Tertiary, "educated");
		education.Add(EducationLevels.University, "educated");

        var orientation = new Dictionary<SexualOrientations, string>();
        orientation.Add(SexualOrientations.Gay, "gay");
        orientation.Add(SexualOrientations.Straight, "straight");
        
        var gender = new Dictionary<Gender, string>();
        gender.Add(Gender.Female, "female");
        gender.Add(Gender.Male, "male");

        var wealth = new Dictionary<WealthLevels, string>();
        wealth.Add(WealthLevels.MiddleClass, "middle-class");
        wealth.Add(WealthLevels.Poor, "poor");
        wealth.Add(WealthLevels.Rich, "wealthy");

        if(education.ContainsValue(attribute))
        {  
			//Get the education level or levels which correspond with the attribute name.
			//Expensive operation, but running on alerts. Could be significantly lessened by changing enum to dictionary.
			var possible_matches = new List<EducationLevels>();
			foreach(KeyValuePair<EducationLevels, string> kvp in education)
			{
				if(kvp.Value == attribute)
				{
					possible_matches.Add(kvp.Key);
				}
			}
			foreach(EducationLevels match in possible_matches)
			{
			    // Returns at the first matching value. If none match, control falls through to the
			    // later checks, which for these words also return false.
			    if(check_prejudices && s.IsPrejudiceAgainst(match))
			    {
			        return true;
			    }
			    else if(!check_prejudices && s.Education == match)
			    {
			        return true;
			    }
			}
        }
        if(orientation.ContainsValue(attribute))
        {  
			//Get the orientation or orientations which correspond with the attribute name.
			//Expensive operation, but running on alerts. Could be significantly lessened by changing enum to dictionary.
			var possible_matches = new List<SexualOrientations>();
			foreach(KeyValuePair<SexualOrientations, string> kvp in orientation)
			{
				if(kvp.Value == attribute)
				{
					possible_matches.Add(kvp.Key);
				}
			}
			foreach(SexualOrientations match in possible_matches)
			{
			    if(check_prejudices && s.IsPrejudiceAgainst(match))
			    {
			        return true;
			    }
			    else if(!check_prejudices && s.SexualOrientation == match)
			    {
			        return true;
			    }
			}
        }
        if(gender.ContainsValue(attribute))
        {  
			//Get the gender or genders which correspond with the attribute name.
			//Expensive operation, but running on alerts. Could be significantly lessened by changing enum to dictionary.
			var possible_matches = new List<Gender>();
			foreach(KeyValuePair<Gender, string> kvp in gender)
			{
				if(kvp.Value == attribute)
				{
					possible_matches.Add(kvp.Key);
				}
			}
			foreach(Gender match in possible_matches)
			{
			    if(check_prejudices && s.IsPrejudiceAgainst(match))
			    {
			        return true;
			    }
			    else if(!check_prejudices && s.Gender == match)
			    {
			        return true;
			    }
			}
            
        }
        if(wealth.ContainsValue(attribute))
        {  
			//Get the wealth level or levels which correspond with the attribute name.
			//Expensive operation, but running on alerts. Could be significantly lessened by changing enum to dictionary.
			var possible_matches = new List<WealthLevels>();
			foreach(KeyValuePair<WealthLevels, string> kvp in wealth)
			{
				if(kvp.Value == attribute)
				{
					possible_matches.Add(kvp.Key);
				}
			}
			foreach(WealthLevels match in possible_matches)
			{
			    if(check_prejudices && s.IsPrejudiceAgainst(match))
			    {
			        return true;
			    }
			    else if(!check_prejudices && s.Wealth == match)
			    {
			        return true;
			    }
			}
            
        }
        
        // For a foreigner the two modes give opposite answers: racists share the prejudice, and
        // non-racists identify with the victim.
        if(attribute == "a foreigner")
        {
            if (check_prejudices && IsRacist(s))
            {
                return true; //Racists share the prejudice against foreigners.
            }
            if (check_prejudices && !IsRacist(s))
            {
                return false; //As above.
            }
            
            if(!check_prejudices)
            {
                if(IsRacist(s))
                {
                    return false; //Racists don't appreciate foreigners.
                }
                if(!IsRacist(s))
                {
                    return true; //Non-racists don't mind foreigners.
                }
            }
        }
        
        // For racist the outcome is the reverse of a foreigner: racists identify with the victim,
        // and non-racists are prejudiced against them.
        if(attribute == "racist")
        {
            if(check_prejudices && IsRacist(s))
            {
                return false; //Racists aren't prejudiced against racists.
            }
            if (check_prejudices && !IsRacist(s))
            {
                return true; //As above.
            }
            
            if(!check_prejudices)
            {
                if (IsRacist(s))
                {
                    return true; //Racists appreciate other racists of course.
                }
                if(!IsRacist(s))
                {
                    return false; //Not so much outside the group.
                }
            }
        }
        return false;
        
    }
    
    private static string GetPrejudice1String()
    {
        List<string> orientations = new List<string>();
        orientations.Add("gay");
        
        List<string> ancestries = new List<string>();
        ancestries.Add("a foreigner");
        ancestries.Add("racist");
        
        List<string> prejudices = new List<string>();
        prejudices.AddRange(orientations);
        prejudices.AddRange(ancestries);
        
        return GetFormattedOptions(prejudices);
    }
    
    private static string GetPrejudice2String()
    {
        List<string> genders = new List<string>();
        genders.Add("male");
        genders.Add("female");
        
        return GetFormattedOptions(genders);
    }
    
    /// <summary>
    /// Joins the options with | inside braces, so male and female become {male|female}. The closing
    /// brace is added with the last option, so an empty list would give just {.
    /// </summary>
    private static string GetFormattedOptions(List<string> options)
    {
        string retval = "{";
        for(int i = 0; i < options.Count; i++)
        {
            retval += options[i];
            if(i != options.Count - 1)
            {
                retval += "|";
            }
            else
            {
                retval += "}";
            }
        }
        return retval;            
    }
    
    /// <summary>
    /// Counts a survivor as racist if they are prejudiced against any one of the six ancestries
    /// checked here. The order of the checks does not change the result.
    /// </summary>
    private static bool IsRacist(Survivor s)
    {
        if(s.IsPrejudiceAgainst(Ancestries.African))
        {
            return true;
        }
        
        if(s.IsPrejudiceAgainst(Ancestries.NativeAmerican))
        {
            return true;
        }
        
        if(s.IsPrejudiceAgainst(Ancestries.European))
        {
            return true;
        }
        
        if(s.IsPrejudiceAgainst(Ancestries.MiddleEastern))
        {
            return true;
        }
        
        if(s.IsPrejudiceAgainst(Ancestries.EastAsian))
        {
            return true;
        }
        
        if(s.IsPrejudiceAgainst(Ancestries.CentralAndSouthAsian))
        {
            return true;
        }
        
        return false;
    }
}
