/*
 * Runs a dilemma in which a visitor offers to lead zombies away from a survivor location in return
 * for a survivor, some valuables, or nothing. Dilemma_PiedPiper_Initialise sets up the
 * visit-timing globals and the tracker. Conditions then decides each hour whether a visit happens
 * and picks the location, and LongDescription records the visit. Each answer handler writes a
 * diary entry, applies its outcome and stores the choice. The chosen location is held in the
 * static d_location between these calls, so the answer handlers rely on Conditions or
 * LongDescription having set it first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;

public class ZafehouseScript_Dilemma_PiedPiper {
    
    /// <summary>
    /// Shared by the condition check, the description and the answer handlers. It is cleared at the
    /// start of each search once the timing checks pass.
    /// </summary>
    static LocationManager.Location d_location = null;

    /// <summary>
    /// The dilemma can only trigger in these three game modes.
    /// </summary>
    static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>() { GameManager.GameModes.Rescue, GameManager.GameModes.Repair, GameManager.GameModes.Survive };
    
    static DilemmaTracker tracker;
    
    /// <summary>
    /// Casts each global directly, so it relies on Dilemma_PiedPiper_Initialise having stored all
    /// four values.
    /// </summary>
    public static void OutputDilemmaStatus()
    {
        EntryBuilder eb = new EntryBuilder();
        eb.AddString("--- PiedPiper Status ---");
        eb.AddString("Has visited: " + ((bool)GameState.Globals["PiedPiper_Visited"]).ToString());
        eb.AddString("Last visit: " + ((DateTime)GameState.Globals["PiedPiper_LastVisit"]).ToString());
        eb.AddString("Next visit (days): " + ((int)GameState.Globals["PiedPiper_Delay"]).ToString());
        eb.AddString("Visiting hour: " + ((int)GameState.Globals["PiedPiper_VisitHour"]).ToString());
        eb.WriteToDebugger();
    }
    
    public static List<string> Dilemma_PiedPiper_Initialise(ref EventsManager.Dilemma _d)
    {
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);
        List<string> sl = new List<string>();
        
        sl.Add("PiedPiperAnswer");
        sl.Add("PiedPiperAnswer2");
        sl.Add("PiedPiperAnswer3");
        sl.Add("PiedPiperAnswer4");
                
        // The default DateTime is not used for timing before the first visit, because Conditions
        // measures from the start date while PiedPiper_Visited is false.
        GameState.Globals["PiedPiper_LastVisit"] = new DateTime();
        GameState.Globals["PiedPiper_Delay"] = 1;
        GameState.Globals["PiedPiper_VisitHour"] = GameManager.Random.Next(1, 12); // midnight to midday
        GameState.Globals["PiedPiper_Visited"] = false;
        _d.PhotoTexture = InterfaceManager.TextureAssets["piper_3_truck.jpg"];
        return sl;
    }
    
    /// <summary>
    /// Example: with a delay of 1 and no visit yet, ts.Days is 0 during the first day and the check
    /// fails. From one full day after the start date it passes, but only during the hour equal to
    /// PiedPiper_VisitHour.
    /// </summary>
    public static bool Dilemma_PiedPiper_Conditions(ref EventsManager.Dilemma _d)
    {
        if(!gameModes.Contains(GameState.GameMode))
        {
            return false;
        }
        
        TimeSpan ts = new TimeSpan();
        if (!(bool)GameState.Globals["PiedPiper_Visited"])
        {
            ts = GameManager.CurrentDate - GameManager.StartDate;
        }
        else
        {
            ts = GameManager.CurrentDate - (DateTime)GameState.Globals["PiedPiper_LastVisit"];
        }
        if (ts.Days < (int)GameState.Globals["PiedPiper_Delay"])
        {
            return false;
        }
        
        if (GameManager.CurrentDate.Hour != (int)GameState.Globals["PiedPiper_VisitHour"])
        {
            return false;
        }
        
        // Cleared so that a failed search does not leave the previous visit's location behind.
        d_location = null;
        LocationManager.Location target_loc = GetPiperTargetLocation();
        if(target_loc != null)
        {
            d_location = target_loc;
            _d.Location = target_loc;   
            // The next visit's timing is set here, but the visit itself is recorded only when
            // LongDescription calls SetPiperVisit.
            GameState.Globals["PiedPiper_Delay"] = 1;
            int nXTime = GameManager.Random.Next(6, 20);
            // If the new hour equals the current hour, it is pushed later by a further random
            // amount.
            if(nXTime == GameManager.CurrentDate.Hour) nXTime += GameManager.Random.Next(1,5);
            GameState.Globals["PiedPiper_VisitHour"] = nXTime;
            return true;
        }
        return false;
    }
    
    public static string Dilemma_PiedPiper_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "PiedPiper";
    }
    
    public static string Dilemma_PiedPiper_LongDescription(ref EventsManager.Dilemma _d)
    {
        // Falls back first to a fresh target search and then to the selected location, so that
        // d_location is set before the text is built.
        if(d_location == null)
        {
            d_location = GetPiperTargetLocation();
            if(d_location == null)
            {
                d_location = GameState.Locations.SelectedLocation;
            }
        }
        _d.Location = d_location;
        string sStr = "A man in an armoured pickup truck has arrived at the " + d_location.Name.ToLower() + ". He calls himself the Piper and says he can lead zombies away. But first, he needs some live bait.";
        // Marks the visit here, so the day count in Conditions restarts from this point and the
        // tracker is tied to this location.
        SetPiperVisit();
        tracker.Initialise(d_location);
        return sStr;
    }
    
    public static string Dilemma_PiedPiper_OnClick(ref EventsManager.Dilemma _d)
    {
        return null;
    }
    
    public static string Dilemma_PiedPiperAnswer_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Let the group sacrifice the least popular member.";
    }
    
    public static string Dilemma_PiedPiperAnswer_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);
        eb.AddString("An armoured pickup arrived at the " + d_location.Name.ToLower() + ". It had an empty cage in the back of the truck. The driver called himself the Piper and offered to lead zombies away... for a price. He said living flesh was the best bait.");
        // The lamb is picked before the experience changes and killed only after them, so
        // ApplySacrificalLambExperience still finds the lamb among the location's survivors.
        SurvivorManager.Survivor lamb = GetLeastPopularSurvivor(d_location.Survivors);
        eb.AddString("We helped the Piper put a struggling " + lamb.Name + " into the cage. The van slowly drove off, trailed by a large mob of zombies.");
        eb.WriteToDiary();
        ApplySacrificalLambExperience(d_location.Survivors, lamb);
        lamb.Kill("Dilemma | Survivor given to the Piper as payment");
        LeadZombiesAway(d_location, 0.9f); // kill just about all the zombies
        tracker.StoreChoice(_d.ShortDescription); 
        return null;
    }
    
    public static string Dilemma_PiedPiperAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Find some valuable items to offer.";
    }
    
    public static string Dilemma_PiedPiperAnswer2_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);
        eb.AddString("An armoured pickup arrived at the " + d_location.Name.ToLower() + ". It had an empty cage in the back of the truck. The driver called himself the Piper and offered to lead zombies away... for a price. He said living flesh was the best bait.");
    
        int max_items = 5;
        // A null result means fewer than five qualifying items were found, and in that case
        // nothing was removed from the location.
        ItemManager.ItemCollection items = GetItemsForPiper(d_location, max_items);
        if(items == null)
        {
            eb.AddString("We could not find anything of value for the Piper. Just before the Piper sped away, he blasted a siren, attracting even more zombies to our location.");
            d_location.MakeMassiveNoise(MapManager.Loudness.VeryHigh);
        }
        else
        {
            eb.AddString("The Piper accepted " + items.ToGroupedString() + ". He slowly drove away, blasting his siren, followed by a small group of zombies.");
            // remove these items from our inventory
            foreach(ItemManager.Item item in items.ToList())
            {
                item.Destroy();
            }
        }
        // Runs in both branches, so adjacent zombies are thinned even when no items were found and
        // the siren was sounded.
        LeadZombiesAway(d_location, 0.3f); // kill around 1/3 of the zombies
        eb.WriteToDiary();
        tracker.StoreChoice(_d.ShortDescription); 
        return null;
    }
    
    public static string Dilemma_PiedPiperAnswer3_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Ignore him.";
    }
    
    public static string Dilemma_PiedPiperAnswer3_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder eb = new EntryBuilder(d_location);
        eb.AddString("An armoured pickup arrived at the " + d_location.Name.ToLower() + ". It had an empty cage in the back of the truck. The driver called himself the Piper and offered to lead zombies away... for a price. He said living flesh was the best bait.");
    
        eb.AddString("We ignored him. Just before the Piper sped away, he blasted a siren, attracting even more zombies to our location.");
        eb.WriteToDiary();
        
        // Unlike the other two answers, no zombies are led away here; only the noise is made.
        d_location.MakeMassiveNoise(MapManager.Loudness.VeryHigh);
        tracker.StoreChoice(_d.ShortDescription); 

        return null;
    }
    
    
    
    
    /// <summary>
    /// For each survivor, adds up the relationship scores between them and every other survivor at
    /// the location, and keeps the first lowest total. Example: totals of 5, -2 and -2 pick the
    /// second survivor, because a tie does not replace the record. With an empty collection, the
    /// newly constructed Survivor is returned.
    /// </summary>
    static SurvivorManager.Survivor GetLeastPopularSurvivor(SurvivorManager.SurvivorCollection loc_survivors)
    {
        SurvivorManager.Survivor target = new SurvivorManager.Survivor();
        int record = int.MaxValue;
        // pick the least popular survivor
        foreach(SurvivorManager.Survivor s in loc_survivors)
        {
            int popularity = 0;
            foreach(SurvivorManager.Survivor s2 in loc_survivors)
            {
                if(s == s2) continue;
                popularity += (int)SurvivorManager.Relationships[s, s2].Score;
            }
            if(popularity < record)
            {
                target = s;
                record = popularity;
            }
        }   
        
        return target;     
    }
    
    static ItemManager.ItemCollection GetItemsForPiper(LocationManager.Location d_location, int max_items)
    {
        // get the items at the location
        ItemManager.ItemCollection loc_items = d_location.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);
        // shuffle 'em
        GameManager.Functions.ShuffleList(ref loc_items);
        
        // list to be given to the Piper
        ItemManager.ItemCollection give_items = new ItemManager.ItemCollection();
        
        // Stops once max_items have been chosen or the shuffled list runs out, so the items taken
        // vary from call to call.
        for(int i = 0; give_items.Count < max_items && i < loc_items.Count; i++)
        {
            if(loc_items[i].CurrentVisibility == ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious 
                && loc_items[i].PrimaryItemType != ItemManager.Item.GameItemTypes.Tool
                && loc_items[i].PrimaryItemType != ItemManager.Item.GameItemTypes.Medicine
                && loc_items[i].PrimaryItemType != ItemManager.Item.GameItemTypes.None
                && loc_items[i].PrimaryItemType != ItemManager.Item.GameItemTypes.Weapon
                && loc_items[i].ItemValue != ItemManager.Item.GameItemValues.VeryLow
                && loc_items[i].ItemValue != ItemManager.Item.GameItemValues.Low
                && loc_items[i].ItemValue != ItemManager.Item.GameItemValues.Average
                && loc_items[i].ItemValue != ItemManager.Item.GameItemValues.Good
                && loc_items[i].IsSpecial != true
                ) // the Piper isn't interested
            {
                give_items.Add(loc_items[i]);
            }
        }
        // All or nothing: items leave the location only when the full count was found.
        if(give_items.Count == max_items)
        {
            foreach(ItemManager.Item item in give_items.ToList())
            {
                d_location.RemoveItem(item);
            }
            return give_items;
        }
        else
        {
            return null;
        }
    }    
    
    public static void SetPiperVisit()
    {
        // indicate that the Piper has visited
        GameState.Globals["PiedPiper_LastVisit"] = GameManager.CurrentDate;
        GameState.Globals["PiedPiper_Visited"] = true;
    }
    
    /// <summary>
    /// Splits the survivors other than the lamb into two groups: s_s1, for whom PrejudicesExists(s,
    /// lamb) is false, and s_s2, for whom it is true. Each group's changes apply only when that
    /// group has more than one member. Example: six survivors, one of them the lamb, with two
    /// prejudiced, leave three in s_s1 and two in s_s2. s_s1 takes 1 negative experience, and each
    /// s_s1/s_s2 pair takes 3 negative. Then s_s2 takes 2 positive, and each pair takes 0.5
    /// positive.
    /// </summary>
    public static void ApplySacrificalLambExperience(SurvivorManager.SurvivorCollection s_s, SurvivorManager.Survivor lamb)
    {
        SurvivorManager.SurvivorCollection s_s1 = new SurvivorManager.SurvivorCollection();
        s_s1.AddRange(s_s);
        
        SurvivorManager.SurvivorCollection s_s2 = new SurvivorManager.SurvivorCollection();
        // it matters not if the liked this person or not. Anyone who disliked them is now a lot happier
        if(s_s1.Contains(lamb)) s_s1.Remove(lamb);
        foreach(SurvivorManager.Survivor s in s_s.ToList())
        {
            if(SurvivorManager.PrejudicesExists(s, lamb))
            {
                s_s1.Remove(s);
                s_s2.Add(s);
            }
        }
        
        DebugManager.Log.Write("Sad: " + s_s1.ToString() + "; Happy: " + s_s2.ToString());
        
        if(s_s1.Count > 1)
        {
                // sad survivors lose experience for seeing their colleague treated this way
            s_s1.ApplyNegativeExperience(1f);
            
            // they'll also lose as positive relationship with the surivors sat next to the lamb as it was sacrificed
            foreach(SurvivorManager.Survivor s1 in s_s1)
            {
                foreach(SurvivorManager.Survivor s2 in s_s2)
                {
                    if(s1 == s2) continue;
                    GetPairInCollection(s1, s2).ApplyNegativeExperience(3);
                }
            }
        }
        
        if(s_s2.Count > 1)
        {
            s_s2.ApplyPositiveExperience(2f);
            
            // they'll also gain a relationship with the surivors sat next to the lamb as it was sacrificed
            foreach(SurvivorManager.Survivor s2 in s_s2)
            {
                foreach(SurvivorManager.Survivor s1 in s_s1)
                {
                    if(s1 == s2) continue;
                    GetPairInCollection(s2, s1).ApplyPositiveExperience(0.5f);
                }
            }    
        }
    }
    
    /// <summary>
    /// Builds a new two-member collection so that experience can be applied to just that pair.
    /// </summary>
    public static SurvivorManager.SurvivorCollection GetPairInCollection(SurvivorManager.Survivor s1, SurvivorManager.Survivor s2)
    {
        return new SurvivorManager.SurvivorCollection() {s1, s2};
    }
    
    /// <summary>
    /// A location qualifies when it has at least three survivors, no zombies inside, at least
    /// eleven adjacent zombies and a security level below 50. It is added once for each living
    /// survivor there, so after the shuffle more populated locations are more likely to be picked.
    /// Returns null when no location qualifies.
    /// </summary>
    public static LocationManager.Location GetPiperTargetLocation()
    {
        List<LocationManager.Location> locs = new List<LocationManager.Location>();
        foreach(SurvivorManager.Survivor s in GameState.Survivors.LivingSurvivors)
        {
            if(s.Location == null) continue;
            if(s.Location.Survivors.Count < 3) continue;
            if(s.Location.GetZombieCount() > 0) continue;
            if(s.Location.GetAdjacentZombies().Count < 11) continue;
            if(s.Location.GetSecurityLevel() >= 50) continue;
            locs.Add(s.Location);
        }  
        if(locs.Count > 0)
        {
            GameManager.Functions.ShuffleList<LocationManager.Location>(ref locs);
            return locs[0];
        }
        return null;
    }
    
    /// <summary>
    /// Clamps ratio to 0..1, then gives each adjacent zombie its own random draw against that
    /// ratio, so the number killed varies between calls.
    /// </summary>
    public static void LeadZombiesAway(LocationManager.Location loc, float ratio)
    {
        if(ratio < 0) ratio = 0;
        else if(ratio > 1) ratio = 1;
        foreach(ZombieManager.Zombie z in loc.GetAdjacentZombies())
        {
            if(GameManager.Random.Next(0, 100) < ratio * 100)
            {
                z.Kill();
            }
        }
    }
    
}
