/*
 * Runs the scripted "Poisoned" dilemma, in which one survivor accuses a cook of poisoning food.
 * Initialise resets the PoisonedComplete global and names the two answer states, whose methods
 * carry the PoisonedAnswer and PoisonedAnswer2 prefixes. Conditions stores the cook and the
 * survivor they get on worst with in the static worst_pair, and LongDescription turns that pair
 * into text and stores its location in d_location. Both OnClick answers read worst_pair and
 * d_location, so they depend on LongDescription having run; each changes relationships, writes a
 * diary entry and records the choice with the tracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using Tortevik;


public class ZafehouseScript_Dilemma_Poisoned
{
    /// <summary>
    /// Static state shared by the dilemma's methods; set by Conditions and LongDescription, read by
    /// the answers.
    /// </summary>
    private static Tortevik.LocationManager.Location d_location = null;
    private static Tortevik.SurvivorManager.SurvivorCollection worst_pair = null;
    private static DilemmaTracker tracker;
    
    /// <summary>
    /// The dilemma is offered only in these three game modes.
    /// </summary>
    private static List<Tortevik.GameManager.GameModes> gameModes = new List<Tortevik.GameManager.GameModes> { 
        Tortevik.GameManager.GameModes.Rescue,
        Tortevik.GameManager.GameModes.Repair,
        Tortevik.GameManager.GameModes.Survive
    };

    public static void OutputDilemmaStatus()
    {
        EntryBuilder e = new EntryBuilder(null);
        e.AddString("--- Poisoned Status ---");
        // Unboxes the global as bool, so Initialise must have set it first.
        e.AddString("Complete: " + ((bool) Tortevik.GameState.Globals["PoisonedComplete"]).ToString());
        e.WriteToDebugger();
    }

    public static List<string> Dilemma_Poisoned_Initialise(ref Tortevik.EventsManager.Dilemma _d)
    {
        // The tracker is looked up by the dilemma's short description and kept for every later
        // method.
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);
        // Create our state collection
        List<string> states = new List<string>();
        states.Add("PoisonedAnswer");
        states.Add("PoisonedAnswer2");

        // Initialise variables
        Tortevik.GameState.Globals["PoisonedComplete"] = false;

        _d.PhotoTexture = Tortevik.InterfaceManager.TextureAssets["poisoned_1_bottle.jpg"];

        return states;
    }

    /// <summary>
    /// Checks in order: game mode, not yet completed, a pair scoring below 3, a random pass, then
    /// enough ingredients at the cook's location. worst_pair keeps what the search found even when
    /// a later check fails.
    /// </summary>
    public static bool Dilemma_Poisoned_Conditions(ref Tortevik.EventsManager.Dilemma _d)
    {
        if (!gameModes.Contains(Tortevik.GameState.GameMode))
            return false;
        if ((bool) Tortevik.GameState.Globals["PoisonedComplete"])
            return false;
        
        // Antagonist targets
        worst_pair = GetWorstRelationshipWithCook(3f);
        if (worst_pair == null)
            return false;

        // Index 0 is the cook, so the rest of the check uses the cook's location.
        Tortevik.LocationManager.Location location = worst_pair[0].Location;

        // Chance of being convinced of antagonist
        float illness_chance = 0.2f;
        // A bar doubles the chance from 0.2 to 0.4.
        if (location.LocationType == Tortevik.LocationManager.LocationTypes.Bar)
            illness_chance = 0.4f;
        if (!HelperFunctions.DilemmaPass(illness_chance, 60)) 
            return false;

        // Antagonist has to have potential to poison something
        Tortevik.ItemManager.ItemCollection meals = GetMealsAtLocation(location);     

        // At least three ingredient items are needed; only then is PoisonedComplete set, which
        // blocks the dilemma from passing again.
        if (meals.Count >= 3) 
        {
            Tortevik.GameState.Globals["PoisonedComplete"] = true;
            return true;
        }

        return false;
    }

    public static string Dilemma_Poisoned_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Poisoned";
    }

    public static string Dilemma_Poisoned_LongDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        // With no stored pair, the MagicDebug helpers lower relationships and stock the pantry,
        // the search is retried with a loose threshold of 10, and as a last resort the first two
        // survivors at the selected location are used.
        if (worst_pair == null)
        {
            MagicDebug.SetRelationshipsToMixedLow();
            MagicDebug.InstantPantry();
            worst_pair = GetWorstRelationshipWithCook(10f);

            if (worst_pair == null)
                worst_pair = new Tortevik.SurvivorManager.SurvivorCollection { 
                    Tortevik.GameState.Locations.SelectedLocation.Survivors[0], Tortevik.GameState.Locations.SelectedLocation.Survivors[1] };
        }
        
        Tortevik.SurvivorManager.SurvivorCollection one = worst_pair;
        // two is the accused cook and three the accuser; the dilemma's location is taken from the
        // accuser.
        Tortevik.SurvivorManager.Survivor two = one[0];
        Tortevik.SurvivorManager.Survivor three = one[1];
        Tortevik.LocationManager.Location loc = three.Location;

        _d.Location = loc;
        d_location = loc;

        string msg = three.Name + " says " + three.HeShe().ToLower() + " saw " + two.Name +
             " poison some food while preparing a meal at the " + loc.Name.ToLower() +
             ". \n\n" + two.Name + " denies it. There's no way of knowing for sure, but whatever we do is bound to upset someone. ";

        // Uses the tracker set by Initialise, so Initialise must run before this.
        tracker.Initialise(d_location);

        return msg;
    }

    public static string Dilemma_Poisoned_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        return null;
    }

    public static string Dilemma_PoisonedAnswer_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Leave it be.";
    }

    /// <summary>
    /// "Leave it be": the accuser turns on everyone at the location and gets a negative Nauseous
    /// vigour modifier of a percentage of base vigour drawn with Next(50, 100). For base 10 and a
    /// draw of 75 that is Math.Ceiling(-7.5) = -7, since rounding up after negation moves toward
    /// zero.
    /// </summary>
    public static string Dilemma_PoisonedAnswer_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        Tortevik.SurvivorManager.Survivor accused = worst_pair[0];
        Tortevik.SurvivorManager.Survivor angriest = worst_pair[1];
        Tortevik.LocationManager.Location loc = d_location;

        string msg = angriest.Name + " accused " + accused.Name + " of poisoning some food at the " + loc.Name.ToLower() +
             ". \n\n" + accused.Name + " denied it. We couldn't think of any reason why " + accused.HeShe().ToLower() + 
             " would poison the food so we dismissed it. ";
        
        // The annoyed person gets ill and is more annoyed.
        msg += "\n\n" + angriest.Name + " is annoyed at everyone. " + angriest.HeShe() + " says " +
            angriest.HeShe().ToLower() + " feels ill after eating some food. ";
        
        // Angry survivor hates everyone
        HatesEveryoneAtLocation(d_location, angriest);
        
        // Angry survivor gets ill
        angriest.Statistics.Vigour.AddModifier("Nauseous", 1000,
            (int) Math.Ceiling(angriest.Statistics.Vigour.BaseValue * (Tortevik.GameManager.Random.Next(50, 100) / 100f) * -1));
        
        // STORE DIARY ENTRY
        Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(msg, loc, 0));
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    public static string Dilemma_PoisonedAnswer2_ShortDescription(ref Tortevik.EventsManager.Dilemma _d)
    {
        return "Destroy the food.";
    }

    /// <summary>
    /// "Destroy the food": destroys the ingredient items at d_location that pass the random check,
    /// then turns the accused against everyone there.
    /// </summary>
    public static string Dilemma_PoisonedAnswer2_OnClick(ref Tortevik.EventsManager.Dilemma _d)
    {
        Tortevik.SurvivorManager.Survivor accused = worst_pair[0];
        Tortevik.SurvivorManager.Survivor angriest = worst_pair[1];
        Tortevik.LocationManager.Location loc = d_location;

        // Generic scenario string
        string msg = angriest.Name + " accused " + accused.Name + " of poisoning some food while preparing a meal at the " + loc.Name.ToLower() +
             ". \n\n" + accused.Name + " denied it, but " + accused.HeShe().ToLower() + " hasn't been getting along with everyone lately. \n\n" +
             "We didn't take any chances - nobody would eat the food anyway. We destroyed the tainted food. \n\n" + accused.Name + " is annoyed at everyone. ";

        foreach (Tortevik.ItemManager.Item meal in GetMealsAtLocation(d_location).ToList())
        {
            if (Tortevik.GameManager.Random.Next(0, 1) == 0)
                meal.Destroy();
        }

        // Other survivors don't like you for destroying food
        HatesEveryoneAtLocation(loc, accused);

        // STORE DIARY ENTRY
        Tortevik.DiaryManager.AddEntry(new Tortevik.DiaryManager.StaticDiaryEntry(msg, loc, 0));
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    // Gets the survivors with the lowest relationship at a location.
    private static Tortevik.SurvivorManager.SurvivorCollection GetWorstRelationshipWithCook(float min_rel = 3f)
    {
        // Scans locations with active tasks, at least three survivors and no zombies. For each
        // survivor on a Cook task whose average relationship with that group is 3 or less, it
        // pairs the cook with each other survivor there and keeps the lowest-scoring pair strictly
        // below min_rel. The cut-off of 3 on the cook's average is fixed, so min_rel only loosens
        // the pair test.
        DebugHelper dhelp = new DebugHelper("Get Worst Relationship With Cook", 30);
        float worst_score = min_rel;
        Tortevik.SurvivorManager.SurvivorCollection worst_rels = new Tortevik.SurvivorManager.SurvivorCollection();

        foreach (Tortevik.LocationManager.Location loc in Tortevik.GameState.Locations.AllLocations)
        {
            // Active, has at least three people, has no zombies and is not null
            if (loc.ActiveTasks.Count > 0 && loc.Survivors.Count >= 3 && loc.GetZombieCount() == 0 && loc != null)
            {
                // Find cooks at this location
                foreach (Tortevik.TaskManager.Task task in loc.ActiveTasks)
                {
                    if (task.Name == "Cook")
                    {
                        foreach (Tortevik.SurvivorManager.Survivor cook in task.AssignedSurvivors) {
                            
                            // Find our lowest score
                            dhelp.Add("Avg rels: " + cook.Name, GetAverageRelationshipsWithGroup(cook, loc.Survivors));
                            
                            foreach (Tortevik.SurvivorManager.Survivor coworker in loc.Survivors) {
                                
                                if (cook != coworker && GetAverageRelationshipsWithGroup(cook, loc.Survivors) <= 3) 
                                {
                                    
                                    // The cook goes in first, which is why callers treat
                                    // worst_pair[0] as the accused.
                                    Tortevik.SurvivorManager.SurvivorCollection one = new Tortevik.SurvivorManager.SurvivorCollection();
                                    one.Add(cook);
                                    one.Add(coworker);
                                    
                                    float pair_score = one.GetAverageRelationshipScore();
                                    dhelp.Add("Pair check: " + one.ToString(), pair_score);
                                    
                                    // Strict comparison: with min_rel 3, pair scores of 2.5 and
                                    // then 1 end with the pair at 1, and a later tie keeps the
                                    // earlier pair.
                                    if (pair_score < worst_score)
                                    {
                                        worst_score = pair_score;
                                        worst_rels = one;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        dhelp.Add("Worst pair", worst_rels.ToString());

        // An empty collection means no pair scored below min_rel, so null is returned.
        if (worst_rels.Count == 2)
            return worst_rels;
        else
            return null;
    }

    // Lowers the relationship of the angry_s with everyone else at the given location
    private static void HatesEveryoneAtLocation(Tortevik.LocationManager.Location loc, Tortevik.SurvivorManager.Survivor angry_s)
    {
        // Every other survivor at the location forms a pair with angry_s that receives negative
        // experience of 2 with no task attached.
        foreach (Tortevik.SurvivorManager.Survivor s in loc.Survivors)
        {
            if (s != angry_s && Tortevik.GameManager.Random.Next(1, 1) == 1)
            {
                Tortevik.SurvivorManager.SurvivorCollection one = new Tortevik.SurvivorManager.SurvivorCollection { angry_s, s };
                one.ApplyNegativeExperience(2f, null);
            }
        }
    }

    // Returns meals immediately available for consuming
    private static Tortevik.ItemManager.ItemCollection GetMealsAtLocation(Tortevik.LocationManager.Location loc)
    {
        // Counts only obvious-visibility food items whose type is Ingredient; both the three-item
        // check in Conditions and the destroy answer use this set.
        Tortevik.ItemManager.ItemCollection meals_available = new Tortevik.ItemManager.ItemCollection();
    
        foreach (Tortevik.ItemManager.Item food in loc.GetAllItems().GetItemsOfVisibility(Tortevik.ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(Tortevik.ItemManager.Item.GameItemTypes.Food, false))
        {
            Tortevik.ItemManager.Item.FoodProperties fp = food.GetProperty<Tortevik.ItemManager.Item.FoodProperties>();
            if (fp.FoodType == Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Ingredient)
            {
                meals_available.Add(food);
            }
        }

        return meals_available;
    }

    // Average relationship score of a survivor with the others in a group, -1 if there are no others.
    public static float GetAverageRelationshipsWithGroup(Tortevik.SurvivorManager.Survivor s, Tortevik.SurvivorManager.SurvivorCollection s_s)
    {
        if (s_s.Count == 0 || (s_s.Count == 1 && s_s[0] == s))
            // Single survivors have no relationships
            return -1;

        float total_rel = 0;
        float total_rel_s = 0;
        foreach (Tortevik.SurvivorManager.Survivor loc_s in s_s)
        {
            if (s != loc_s)
            {
                total_rel += Tortevik.SurvivorManager.Relationships[s, loc_s].Score;
                total_rel_s++;
            }
        }

        // A zero total returns 0 and a positive total returns the mean, so scores 2 and 4 give 3;
        // a negative total falls through to -1, the same value as having no others.
        if (total_rel_s > 0 && total_rel == 0)
            return total_rel;
        else if (total_rel_s > 0 && total_rel > 0)
            return total_rel / total_rel_s;
        else
            return -1;
    }
}
