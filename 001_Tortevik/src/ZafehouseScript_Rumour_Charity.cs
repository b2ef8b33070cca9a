/*
 * Implements a rumour about one survivor's charitable work and how it changes the rest of the
 * group's feelings toward them. The description method returns a sentence template whose
 * [key]{a|b} segments offer choices. The apply method receives the picked text for each key in a
 * dictionary, rebuilds the sentence from those picks and scores every other living survivor.
 * Scoring compares the picked groups with each survivor's education, wealth, gender, orientation
 * or prejudices, and weights matches by how widely the work was known and how generous it was. It
 * then applies positive or negative experiences between each affected survivor and the subject,
 * and writes a diary entry of who grew closer, who was disturbed and who was indifferent.
 */
using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.DebugManager;
using static Tortevik.SurvivorManager;

using EntryPriorities = Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities;
public class ZafehouseScript_Rumour_Charity
{
        public static string Rumour_Charity_Description(Survivor s)
        {
            // The bracketed keys popularity, discount, favoured1 and favoured2 are the keys apply
            // reads from its choices dictionary. Every brace option must match the weight tables
            // and demographic labels exactly. The favoured groups expand to {uneducated|educated}
            // and {middle-class|poor|wealthy}.
            return "Through " + s.HisHer().ToLower() + " work as a " + s.Occupation.Name.ToLower() + ", " + s.HeShe().ToLower() + " was [popularity]{known among friends|featured in the local paper|interviewed on television} for offering " + s.HisHer().ToLower() + " services [discount]{free of charge|at a discount} to [favoured1]" + GetFavoured1String() + ", [favoured2]" + GetFavoured2String() + " people. ";
        }

        public static void Rumour_Charity_Apply(Survivor s, Dictionary<string, string> choices)
        {
            // Everyone living except the subject is scored, so the subject never reacts to their
            // own rumour.
            SurvivorCollection remaining_s = new SurvivorCollection();
            remaining_s.AddRange(GameState.Survivors.LivingSurvivors);
            remaining_s.Remove(s);

            // GetImpact returns the groups in the fixed order positive, negative, indifferent, and
            // it has already applied the experiences before this text is built.
            List<SurvivorCollection> results = GetImpact(remaining_s, s, choices);
            SurvivorCollection positive = results[0];
            SurvivorCollection negative = results[1];
            SurvivorCollection no_impact = results[2];

            EntryBuilder entry = new EntryBuilder(s.Location);
            String startRumourString = "A rumour spread around the group. ";
            // The sentence is rebuilt from the picks with the same wording as the template, so an
            // edit to one must be mirrored in the other.
            startRumourString += RetrieveFinalRumourString(s, choices);
            entry.AddString(startRumourString);


            // C# string concatenation treats null as empty, so the first fragment appended here
            // starts the text cleanly.
            String impactString = null;

            if (positive.Count > 0)
            {
               // Collections are inserted through their string form, and ", but " is added only
               // when a negative clause will follow.
               impactString = "On hearing the rumour, " + positive + " became closer to " + s.Name;
                if (negative.Count > 0)
                {
                    impactString += ", but ";
                }
            }

            if (negative.Count > 0)
            {
                impactString += negative + " " + negative.WasWere().ToLower() + " disturbed by the news";
            }

            // The full stop closes whichever of the positive and negative clauses was written; the
            // indifferent clause carries its own.
            if((positive.Count > 0) || (negative.Count > 0) )
            {
                impactString += ". ";
            }


            if (no_impact.Count > 0)
            {
                impactString += no_impact + " " + no_impact.WasWere().ToLower() + " indifferent about it. ";
            }

            entry.AddString(impactString);
            entry.WriteToDiary(EntryPriorities.VeryLow);
            
        }

        static string RetrieveFinalRumourString(Survivor s, Dictionary<string, string> choices)
        {
            return ("Through " + s.HisHer().ToLower() + " work as a " + s.Occupation.Name.ToLower() + ", " + s.HeShe().ToLower() + " was " + choices["popularity"] + " for offering " + s.HisHer().ToLower() + " services " + choices["discount"] + " to " + choices["favoured1"] + ", " + choices["favoured2"] + " people. ");
            }

        /// <summary>
        /// Scoring runs in two passes. Support adds weight and prejudice subtracts it: a favoured1
        /// match counts 3, a favoured2 match counts 1, and if either matched the popularity and
        /// discount weights are added once. For picks educated, poor, interviewed on television and
        /// free of charge, an educated, poor survivor scores 3 + 1 + 4 + 2 = 10.
        /// </summary>
        static List<SurvivorCollection> GetImpact(SurvivorCollection s_s, Survivor rumoured_s, Dictionary<string, string> choices)
        {
            // The picked strings index these tables directly, so a pick outside them throws
            // KeyNotFoundException.
            Dictionary<string, float> popularity_amounts = new Dictionary<string, float>();
            popularity_amounts.Add("known among friends", 0.5f);
            popularity_amounts.Add("featured in the local paper", 2.0f);
            popularity_amounts.Add("interviewed on television", 4.0f);

            Dictionary<string, float> discount_rates = new Dictionary<string, float>();
            discount_rates.Add("free of charge", 2.0f);
            discount_rates.Add("at a discount", 0.5f);

            Dictionary<Survivor, float> affected_s = new Dictionary<Survivor, float>();
            foreach (Survivor s in s_s)
            {
                // Every survivor gets a zero entry up front, so the passes can read and update it
                // and survivors with no match still end up indifferent.
                affected_s[s] = 0;
            }
            foreach (Survivor s in s_s)
            {
                float new_value = 0;

                //relevant social group
                if (Demographics(choices["favoured1"], s, false))
                {
                    Log.Write(s.Name + " identifies with support group: " + choices["favoured1"], false);
                    new_value += 3;
                }
                if (Demographics(choices["favoured2"], s, false))
                {
                    Log.Write(s.Name + " identifies with support group: " + choices["favoured2"], false);
                    new_value++;
                }
                if (new_value > 0)
                {
                    new_value += popularity_amounts[choices["popularity"]];
                    new_value += discount_rates[choices["discount"]];
                    Log.Write(s.Name + " identifies with support group: " + new_value, false);
                    affected_s[s] = affected_s[s] + new_value;
                }
            }
            // This pass mirrors the support pass but subtracts. With the same picks, a survivor
            // who is educated (3 + 4 + 2 = 9) but prejudiced against the poor (1 + 4 + 2 = 7) ends
            // at 2 and counts as positive.
            foreach (Survivor s in s_s)
            {
                float new_value = 0;
                //prejudiced against the particular social group
                if (Demographics(choices["favoured1"], s, true))
                {
                    Log.Write(s.Name + " prejudiced against supported group: " + choices["favoured1"], false);
                    new_value += 3;
                }
                if (Demographics(choices["favoured2"], s, true))
                {
                    Log.Write(s.Name + " prejudiced against supported group:  " + choices["favoured2"], false);
                    new_value++;
                }
                if (new_value > 0)
                {
                    new_value += popularity_amounts[choices["popularity"]];
                    new_value += discount_rates[choices["discount"]];
                    Log.Write(s.Name + " does not support: " + new_value, false);
                    affected_s[s] = affected_s[s] - new_value;
                }
            }
            SurvivorCollection positive = new SurvivorCollection();
            SurvivorCollection negative = new SurvivorCollection();
            SurvivorCollection no_impact = new SurvivorCollection();
            foreach (var s in affected_s)
            {
                Log.Write("Total impact on " + s.Key.Name + ": " + s.Value, false);
                // The sign of the net score picks the group. The score itself is passed unchanged
                // to the experience call on the pair of this survivor and the subject.
                if (s.Value > 0)
                {
                    positive.Add(s.Key);
                    SurvivorCollection affected_pair = new SurvivorCollection { s.Key, rumoured_s};
                    affected_pair.ApplyPositiveExperience(s.Value);
                }
                else if (s.Value < 0)
                {
                    negative.Add(s.Key);
                    SurvivorCollection affected_pair = new SurvivorCollection { s.Key, rumoured_s };
                    affected_pair.ApplyNegativeExperience(s.Value);
                }
                else if(s.Value == 0)
                {
                    // An exact zero arises when nothing matched or when support and prejudice
                    // cancel out.
                    no_impact.Add(s.Key);
                }
            }
            return new List<SurvivorCollection> { positive, negative, no_impact };
        }

        /// <summary>
        /// Tells whether the survivor belongs to the group named by the label or, with
        /// check_prejudices set, whether they are prejudiced against it. The tables, rebuilt on
        /// each call, map enum values to the labels used in the rumour text. Several values can
        /// share one label, as with three education levels read as uneducated, so every value with
        /// that label is collected and tested, and the first hit returns true.
        /// </summary>
        static bool Demographics(String attribute, Survivor s, bool check_prejudices)
        {
            //age
            Dictionary<Ages, string> ages_dict = new Dictionary<Ages, string>();
            ages_dict.Add(Ages.MiddleAgedPeople, "the middle-aged");
            ages_dict.Add(Ages.OlderPeople, "the elderly");
            ages_dict.Add(Ages.YoungerPeople, "young people");

            //education
            Dictionary<EducationLevels, string> education_levels_dict = new Dictionary<EducationLevels, string>();

            education_levels_dict.Add(EducationLevels.Uneducated, "uneducated");
            education_levels_dict.Add(EducationLevels.PrimarySchool, "uneducated");
            education_levels_dict.Add(EducationLevels.HighSchool, "uneducated");

            education_levels_dict.Add(EducationLevels.Tertiary, "educated");
            education_levels_dict.Add(EducationLevels.University, "educated");

            //sexual orientation
            Dictionary<SexualOrientations, string> sexual_orientations_dict = new Dictionary<SexualOrientations, string>();
            sexual_orientations_dict.Add(SexualOrientations.Gay, "gay");
            sexual_orientations_dict.Add(SexualOrientations.Straight, "straight");

            //gender
            Dictionary<Gender, string> genders_dict = new Dictionary<Gender, string>();
            genders_dict.Add(Gender.Female, "female");
            genders_dict.Add(Gender.Male, "male");

            //wealth
            Dictionary<WealthLevels, string> wealth_levels_dict = new Dictionary<WealthLevels, string>();
            wealth_levels_dict.Add(WealthLevels.MiddleClass, "middle-class");
            wealth_levels_dict.Add(WealthLevels.Poor, "poor");
            wealth_levels_dict.Add(WealthLevels.Rich, "wealthy");

            if (ages_dict.ContainsValue(attribute))
            {
                List<Ages> age_cats = new List<Ages>();
                foreach (var age_cat in ages_dict)
                {
                    if (age_cat.Value == attribute)
                    {
                        age_cats.Add(age_cat.Key);
                    }
                }
                foreach (Ages age_cat in age_cats)
                {
                }
            }

            if (education_levels_dict.ContainsValue(attribute))
            {
                List<EducationLevels> education_cats = new List<EducationLevels>();
                foreach (var education_cat in education_levels_dict)
                {
                    if (education_cat.Value == attribute)
                    {
                        education_cats.Add(education_cat.Key);
                    }
                }
                foreach (EducationLevels education_cat in education_cats)
                {
                    //prejudices
                    if (check_prejudices && s.IsPrejudiceAgainst(education_cat))
                        return true;

                    if (!check_prejudices && s.Education == education_cat)
                        return true;
                }
            }


            if (sexual_orientations_dict.ContainsValue(attribute))
            {
                List<SexualOrientations> sexorientation_cats = new List<SexualOrientations>();
                foreach (var sexorientation_cat in sexual_orientations_dict)
                {
                    if (sexorientation_cat.Value == attribute)
                    {
                        sexorientation_cats.Add(sexorientation_cat.Key);
                    }
                }
                foreach (SexualOrientations sexorientation_cat in sexorientation_cats)
                {
                    //prejudices
                    if (check_prejudices && s.IsPrejudiceAgainst(sexorientation_cat))
                        return true;

                    if (!check_prejudices && s.SexualOrientation == sexorientation_cat)
                        return true;
                }
            }


            if (genders_dict.ContainsValue(attribute))
            {
                List<Gender> gender_cats = new List<Gender>();
                foreach (var gender_cat in genders_dict)
                {
                    if (gender_cat.Value == attribute)
                    {
                        gender_cats.Add(gender_cat.Key);
                    }
                }
                foreach (Gender gender_cat in gender_cats)
                {
                    //prejudices
                    if (check_prejudices && s.IsPrejudiceAgainst(gender_cat))
                        return true;

                    if (!check_prejudices && s.Gender == gender_cat)
                        return true;
                }
            }


            if (wealth_levels_dict.ContainsValue(attribute))
            {
                List<WealthLevels> wealth_cats = new List<WealthLevels>();
                foreach (var wealth_cat in wealth_levels_dict)
                {
                    if (wealth_cat.Value == attribute)
                    {
                        wealth_cats.Add(wealth_cat.Key);
                    }
                }
                foreach (WealthLevels wealth_cat in wealth_cats)
                {
                    //prejudices
                    if (check_prejudices && s.IsPrejudiceAgainst(wealth_cat))
                      return true;

                    if (!check_prejudices && s.Wealth == wealth_cat)
                        return true;
                }
            }


            // The foreigner label works through prejudice: a survivor belongs to it when not
            // racist, and counts as prejudiced against it when racist.
            if (attribute == "a foreigner")
            {
                if (check_prejudices && IsRacist(s))
                    return true;

                if (!check_prejudices && !IsRacist(s))
                    return true;
            }
            

            // The racist label reverses this: racist survivors belong to it, and survivors who are
            // not racist count as prejudiced against it.
            if (attribute == "racist")
            {
                if (check_prejudices && !IsRacist(s))
                    return true;

                if (!check_prejudices && IsRacist(s))
                    return true;
            }

            // A label found in no table matches nothing and so adds no score.
            return false;
        }

        /// <summary>
        /// Yields {uneducated|educated}, the option group for the favoured1 key.
        /// </summary>
        static string GetFavoured1String()
        {
        List<string> favoured_1 = new List<string>();
            favoured_1.Add("uneducated");
            favoured_1.Add("educated");
            List<string> options = new List<string>();
            options.AddRange(favoured_1);
            return GetFormattedOptions(options);
        }

        /// <summary>
        /// Yields {middle-class|poor|wealthy}, the option group for the favoured2 key.
        /// </summary>
        static string GetFavoured2String()
        {
            List<string> favoured_2 = new List<string>();
            favoured_2.Add("middle-class");
            favoured_2.Add("poor");
            favoured_2.Add("wealthy");
            List<string> options = favoured_2;
            return GetFormattedOptions(options);
        }


        /// <summary>
        /// Joins the options with | inside braces, so [poor, wealthy] gives {poor|wealthy}. The
        /// closing brace is added only after the last option, so the list must not be empty.
        /// </summary>
        static string GetFormattedOptions(List<string> options)
        {
            string start_string = "{";
            for(int i = 0; i < options.Count; i++)
            {
                start_string += options[i];
                if (i != (options.Count - 1))
                {
                    start_string += "|";
                }
                else
                {
                    start_string += "}";
                }
            }
            return start_string;
        }

        /// <summary>
        /// A survivor counts as racist when prejudiced against any of the six listed ancestries;
        /// the checks stop at the first hit.
        /// </summary>
        private static bool IsRacist(Survivor s)
            {
                if (s.IsPrejudiceAgainst(Ancestries.African))
                    return true;

                if (s.IsPrejudiceAgainst(Ancestries.EastAsian))
                    return true;

                if (s.IsPrejudiceAgainst(Ancestries.CentralAndSouthAsian))
                    return true;

                if (s.IsPrejudiceAgainst(Ancestries.MiddleEastern))
                    return true;

                if (s.IsPrejudiceAgainst(Ancestries.NativeAmerican))
                    return true;

                if (s.IsPrejudiceAgainst(Ancestries.European))
                    return true;

                return false;
            }
}
