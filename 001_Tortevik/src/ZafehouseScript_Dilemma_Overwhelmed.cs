/*
 * Sets up and resolves a three-way dilemma for a group of survivors outnumbered by zombies at a
 * location. The initialiser ranks the group to pick a leader (only if well connected), a hero and
 * a coward. It writes the prompt and choice labels, and stores those picks with the nearest safe
 * location and a scatter flag in the chain's Variables. Whichever choice handler runs with
 * Selected set reads those same keys back. The hero and leader handlers roll kills against the
 * horde and prepend a report to the location's battle results. The retreat handler moves everyone,
 * redeals the breach equipment and writes its own diary entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Tortevik;
using static Tortevik.EventsManager;
using static Tortevik.GameManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;
using static Tortevik.BattleManager;
using static Tortevik.DiaryManager;
using static Tortevik.DiaryManager.DiaryEntry;
using static Tortevik.LocationManager;

public class ZafehouseScript_Dilemma_Overwhelmed
{
    /// <summary>
    /// Set the first time the retreat handler runs and never cleared here. Because it is static,
    /// the assault hint is shown only once for as long as the type is loaded.
    /// </summary>
    static bool AssaultHelp;
    /// <summary>
    /// Fills in the chain's name, default choice labels and photo. Only when the chain is live does
    /// it also read the survivors, zombies and location from Variables, choose the cast and write
    /// the real text and labels. Returns false, while the choice handlers return true.
    /// </summary>
    public static bool DilemmaChain_Overwhelmed_Initialise(ref DilemmaChain _dc)
    {
        _dc.Text = "";
        _dc.Name = "Overwhelmed";

        // Placeholder labels that the live branch overwrites. The keys must match the handler
        // method names that follow.
        _dc.Choices.Add("SideWithHero", "Hero");
        _dc.Choices.Add("SideWithLeader", "Leader");
        _dc.Choices.Add("SideWithCoward", "Coward");

        if (_dc.Live)
        {
            SurvivorCollection survivors = (SurvivorCollection)_dc.Variables["survivors"];
            ZombieCollection zombies = (ZombieCollection)_dc.Variables["zombies"];
            Location loc = (Location)_dc.Variables["location"];
            // Two rankings over the same survivors: one by average relationship with the rest of
            // the group, one by full grit.
            ScoreCollection<Survivor> relationshipScores = new ScoreCollection<Survivor>();
            ScoreCollection<Survivor> gritCollection = new ScoreCollection<Survivor>();
            foreach (Survivor s in survivors)
            {
                relationshipScores.Add(s, s.GetAverageRelationshipWithGroup(survivors));
                gritCollection.Add(s, s.Statistics.Grit.Full);
            }

            Survivor leader = null;
            // only count him as the leader if he has connections
            if (relationshipScores.GetScoreAtIndex(0) >= 7)
            {
                leader = relationshipScores.FirstItem;
                // remove the leader as the hero if necessary.
                gritCollection.Remove(leader, true);
            }

            // Hero and coward are the first and last entries of the grit ranking after any leader
            // is removed.
            Survivor hero = gritCollection.FirstItem;
            Survivor coward = gritCollection.LastItem;
            bool scatter = false;
            // A group average of 3 or less counts as too fractured to retreat together. It turns
            // the retreat choice into a scatter, for example an average of 2.5 gives scatter true.
            float averageRelationshipScore = survivors.GetAverageRelationshipScore();
            if (averageRelationshipScore <= 3)
                scatter = true;

            StringBuilder sb = new StringBuilder();

            
            // Looked up even when scattering, because the retreat handler reads "safehouse" in
            // both branches.
            Location closestLoc = FindValidClosestAndSafestLocation(loc, survivors);

            sb.Append(survivors.ToString() + " " + survivors.IsAre().ToLower() + " waging a seemingly hopeless battle against " + zombies.Count.ToString() + " zombies.\n\n");
            if(hero.BattleProperties.AssignedWeapon != null)
            {
                sb.Append("An adrenaline-pumped " + hero.Name + " wants to take them alone with " + hero.HisHer().ToLower() + " " + hero.BattleProperties.AssignedWeapon.Name.ToLower() + " in an all-out assault. ");
            } else
            {
                sb.Append("An adrenaline-pumped " + hero.Name + " wants to take them alone in an all-out assault. ");
            }
            _dc.Choices["SideWithHero"] = "Risk " + hero.Name + "'s life and allow " + hero.HimHer().ToLower() + " to fight the bulk of the zombies.";
            if (scatter)
            {
                sb.Append("Screaming retreat is " + coward.Name + ", but the group is so fractured we'll likely be separated. ");
                _dc.Choices["SideWithCoward"] = "Retreat and scatter.";
            }
            else
            {
                // These five generic building names get "a nearby" in the prompt. Any other name
                // is treated as a specific place and gets "the".
                if (closestLoc.Name != "House" && closestLoc.Name != "Large house" && closestLoc.Name != "Warehouse" && closestLoc.Name != "Store" && closestLoc.Name != "Factory")
                {
                    sb.Append("Over the cacophony, " + coward.Name + " is coordinating an escape to the " + closestLoc.Name.ToLower() + ". ");
                }
                else
                {
                    sb.Append("Over the cacophony, " + coward.Name + " is coordinating an escape to a nearby " + closestLoc.Name.ToLower() + ". ");
                }
                _dc.Choices["SideWithCoward"] = "Retreat to the " + closestLoc.Name.ToLower() + " at " + closestLoc.Address + ".";
   
            }

            if (leader != null)
            {
                sb.Append(leader.Name + ", however, is confidently shouting orders to our tight-knit group and feels we can win. ");
                _dc.Choices["SideWithLeader"] = "Regroup and deliver a coordinated attack.";
            } else
            {
                // With no leader the label is set to null rather than removed, so the key still
                // exists for SideWithLeader.
                _dc.Choices["SideWithLeader"] = null;
            }

            _dc.Text = sb.ToString();

            // Every value the handlers cast back out of Variables is stored here under these keys,
            // including a null leader. Add would throw if Initialise ran twice live on the same
            // chain.
            _dc.Variables.Add("leader", leader);
            _dc.Variables.Add("hero", hero);
            _dc.Variables.Add("coward", coward);
            _dc.Variables.Add("safehouse", closestLoc);
            _dc.Variables.Add("scatter", scatter);
        }
            
        _dc.PhotoName = "overwhelmed_1_hand.jpg";
        
        return false;
    }

    /// <summary>
    /// Resolves the hero's solo charge. The hero's grit drives both the group-wide boost and the
    /// hit chance, and the narrative is prepended to the location's battle results.
    /// </summary>
    public static bool SideWithHero(ref DilemmaChain _dc)
    {
        if (_dc.Selected)
        {
            SurvivorCollection survivors = (SurvivorCollection)_dc.Variables["survivors"];
            ZombieCollection zombies = (ZombieCollection)_dc.Variables["zombies"];
            Location loc = (Location)_dc.Variables["location"];
            Survivor hero = (Survivor)_dc.Variables["hero"];
            Survivor coward = (Survivor)_dc.Variables["coward"];
            Location closestLoc = (Location)_dc.Variables["safehouse"];
            bool scatter = (bool)_dc.Variables["scatter"];
            StringBuilder results = new StringBuilder();

            // we'll use his grit as the basis for how much
            // everyone else is inspired to do by his actions
            // so that all the stats don't have to match up as far as direction
            int gritOfHero = hero.Statistics.Grit.Full;
            // Worked example: grit 3 gives 0.9, below the threshold, so no boost. Grit 4 gives
            // 1.2, which is capped to 1. Since the value never exceeds 1, the modifier strength
            // passed below is always 1.
            float inspirationModifier = (gritOfHero * 0.3f);
            inspirationModifier = Math.Min(inspirationModifier, 1);
            if (inspirationModifier >= 1)
            {
                // give adrenaline to the friendlies
                foreach (Survivor s in survivors)
                {
                    // Both Acumen and Vigour get an "Adrenaline" modifier for every survivor, the
                    // hero included.
                    s.Statistics.Acumen.AddModifier("Adrenaline", 60, (int)Math.Ceiling(inspirationModifier));
                    s.Statistics.Vigour.AddModifier("Adrenaline", 60, (int)Math.Ceiling(inspirationModifier));
                }    
            }

            // scale up by 350% so that stats on average will yield 10 out of 10 kills at maximum
            double hitMultiplier = gritOfHero * 3.5f;
            // Kill target for the charge: 20% of the horde, or 25% with a melee weapon. For
            // example, 20 zombies give 4, or 5 with a machete.
            double percentDestroyed = zombies.Count * 0.2f;
            // additional business logic if he's packing a sword or a machete
            if (hero.BattleProperties.AssignedWeapon != null &&
                hero.BattleProperties.AssignedWeapon.GetWeaponType() == Item.WeaponType.Melee)
            {
                percentDestroyed = zombies.Count * 0.25f;
            }
            

            int numZombiesDestroyed = 0;
            int numFriendliesCasualties = 0;
            foreach (Zombie z in zombies)
            {
                // Next(0, 100) yields 0 to 99, and a roll at or below the multiplier hits. Grit 10
                // gives 35, so 36 of the 100 rolls hit.
                if (Tortevik.GameManager.Random.Next(0, 100) <= hitMultiplier)
                {
                    z.Kill();
                    numZombiesDestroyed++;
                } else
                {
                    // Each missed zombie counts as a blow landed on the hero, feeding the death
                    // check below.
                    numFriendliesCasualties++;
                }
                
                // Stops once the target is reached, so the remaining zombies are not rolled. If
                // the horde runs out first, the loop simply ends short of the target.
                if (numZombiesDestroyed >= percentDestroyed)
                {
                    break;
                }
            }

            // check the hero and see if he should die
            bool leaderDied = false;
            // The hero dies when existing injuries plus misses exceed 4. For example, 2 injuries
            // plus 3 misses is 5, so the hero is killed.
            if (hero.ExtentOfInjuries + numFriendliesCasualties > 4)
            {
                leaderDied = true;
            }


            // The opening line depends on the weapon: none, melee, or anything else, which is
            // written as a firearm.
            if (hero.BattleProperties.AssignedWeapon == null)
            {
                results.Append("Faced with the horde, " + hero.Name + " did not hesitate. " + hero.HeShe() + " charged into the fray with " + hero.HisHer().ToLower() + " bare hands. ");
            }
            else if (hero.BattleProperties.AssignedWeapon.GetWeaponType() == Item.WeaponType.Melee)
            {
                results.Append("Faced with the horde, " + hero.Name + " did not hesitate. " +hero.HeShe() + " charged into the fray, wildly swinging " + hero.HisHer().ToLower() + " " + hero.BattleProperties.AssignedWeapon.Name.ToLower() + ". ");
            } else
            {
                results.Append("With the undead closing around us, " + hero.Name + " gritted " + hero.HisHer().ToLower() + " teeth and recklessly fired " + hero.HisHer().ToLower() + " " + hero.BattleProperties.AssignedWeapon.Name.ToLower() + " into the mob. ");
            }

            

            // Grades the outcome against the kill target. With 20 zombies and a target of 4,
            // killing exactly 4 is the best line, 2 or 3 reaches the half-target line, and fewer
            // falls to the last line.
            if (numZombiesDestroyed == percentDestroyed)
            {
                results.Append("It was unbelieveable; " + hero.HeShe().ToLower() + " singlehandedly slaughtered " + numZombiesDestroyed.ToString() + " zombies.\n\n");
            }
            else if (numZombiesDestroyed >= percentDestroyed * .5f)
            {
                results.Append(hero.HeShe() + " struggled valiantly against the creatures, bringing down " + numZombiesDestroyed.ToString() + " of them.\n\n");
            }
            else
            {
                results.Append("Even with morale on " + hero.Name + "'s side, it wasn't enough. Just " + numZombiesDestroyed.ToString() + " fell under " + hero.HisHer().ToLower() + " assault.\n\n");
            }

            // Death takes precedence over the inspiration lines, so a dead hero's text never
            // mentions morale.
            if (leaderDied)
            {
                results.Append("In the end, it was too much for " + hero.Name + " to face alone. ");
                // Bare hands are grouped with melee for the close-quarters death; every other
                // weapon gets the reload death.
                if (hero.BattleProperties.AssignedWeapon == null || hero.BattleProperties.AssignedWeapon.GetWeaponType() == Item.WeaponType.Melee)
                {
                    results.Append("We watched as " + hero.HeShe().ToLower() + " was gored to death in close-quarters combat. ");
                } else
                {
                    results.Append(hero.HeShe() + " was overrun while trying to reload. ");
                }
                

                // Killed only after the text is built, so the hero's name and pronouns above are
                // still read from the living survivor.
                hero.Kill("Dilemma | Hero survivor forced death during Overwhelmed resolution");
            }
            else if (inspirationModifier >= 2)
            {
                results.Append("We followed in behind " + hero.Name + ", feeling like we could take on anything. ");
            }
            else if (inspirationModifier >= 1)
            {
                results.Append(hero.Name + " acts were enough to boost our spirits. ");
            }
            else
            {
                results.Append("Sadly, " + hero.Name + " actions were not enough to inspire us. ");
            }

            DiaryManager.PrependToBattleResults(loc, results.ToString());

            


        }
        return true;
    }

    /// <summary>
    /// Resolves the retreat. Either everyone scatters to random places or the whole group heads for
    /// the stored safe location; in both cases the breach gear is redealt first. A standalone diary
    /// entry is written instead of battle results.
    /// </summary>
    public static bool SideWithCoward(ref DilemmaChain _dc)
    {
        if (_dc.Selected)
        {
            SurvivorCollection survivors = (SurvivorCollection)_dc.Variables["survivors"];
            ZombieCollection zombies = (ZombieCollection)_dc.Variables["zombies"];
            Location loc = (Location)_dc.Variables["location"];
            Survivor leader = (Survivor)_dc.Variables["leader"];
            Survivor hero = (Survivor)_dc.Variables["hero"];
            Survivor coward = (Survivor)_dc.Variables["coward"];
            Location closestLoc = (Location)_dc.Variables["safehouse"];
            bool scatter = (bool)_dc.Variables["scatter"];

            StringBuilder results = new StringBuilder();
            bool anyItemsTaken = false;
            if (scatter)
            {
                // Called before anyone moves, so gear is dealt out while the survivors are still
                // tied to this location.
                anyItemsTaken = RandomlyAssignBroughtEquipmentToSurvivors(survivors, loc);
                foreach (Survivor survivor in survivors)
                {
                    // Each survivor is moved independently, so the group ends up split across
                    // destinations.
                    HelperFunctions.RandomLocationMove(survivor, loc);
                }                    
                results.Append(survivors.ToString() + " made the decision to retreat, unfortunately, no one was willing to take the lead and so everyone scattered to different locations. ");
            }
            else
            {
                anyItemsTaken = RandomlyAssignBroughtEquipmentToSurvivors(survivors, loc);
                foreach (Survivor survivor in survivors)
                {
                    // The move is queued for the next turn rather than applied now.
                    survivor.MoveSurvivorToLocationDuringNextTurn(closestLoc, true);
                }
                    
                results.Append(survivors.ToString() + " retreated from the " + loc.Name.ToLower() + " and " + survivors.IsAre().ToLower() + " on " + survivors.HisHerTheir().ToLower() + " way to the " + closestLoc.Name.ToLower() + " at " + closestLoc.Address + ". ");
            }

            // The advice paragraph is added only on the first retreat, because the static flag is
            // set straight after.
            if (!AssaultHelp)
            {
                results.Append("\n\nGiven the huge number of zombies inside, an assault would have been a better course of action than breaching outright.");
            }

            AssaultHelp = true;

            if (anyItemsTaken)
            {
                // The wording depends on group size: a plural line for several survivors, a named
                // line for one, and nothing for an empty group.
                if (survivors.Count > 1)
                {
                    results.Append("\n\nWe managed to hold onto our gear as we made our escape. ");
                } else if (survivors.Count == 1)
                {
                    results.Append("\n\n" + survivors[0].Name + " managed to hold onto " + survivors[0].HisHer().ToLower() + " gear as " + survivors[0].HeShe().ToLower() + " made " + survivors[0].HisHer().ToLower() + " escape. ");
                }
                
            }
            
            // Records how many zombies were still inside when the group left.
            loc.LastInsideZombiesCount = zombies.Count;
            DiaryManager.AddEntry(new StaticDiaryEntry()
            {
                StaticText = results.ToString(),
                SourceLocation = loc,
                Priority = DiaryEntryPriorities.None
            });

        }
        
        return true;
    }

    /// <summary>
    /// Resolves a coordinated attack led by the leader chosen at initialisation. It reads "leader"
    /// without a null check, so it relies on a leader having been stored.
    /// </summary>
    public static bool SideWithLeader(ref DilemmaChain _dc)
    {
        if (_dc.Selected)
        {
            SurvivorCollection survivors = (SurvivorCollection)_dc.Variables["survivors"];
            ZombieCollection zombies = (ZombieCollection)_dc.Variables["zombies"];
            Location loc = (Location)_dc.Variables["location"];
            Survivor leader = (Survivor)_dc.Variables["leader"];
            Survivor hero = (Survivor)_dc.Variables["hero"];
            Survivor coward = (Survivor)_dc.Variables["coward"];
            Location closestLoc = (Location)_dc.Variables["safehouse"];
            bool scatter = (bool)_dc.Variables["scatter"];
            StringBuilder results = new StringBuilder();

            // Recomputed now rather than read from initialisation, so it reflects the
            // relationships at the moment of choosing.
            float leaderRelationshipScore = leader.GetAverageRelationshipWithGroup(survivors);
            // we'll use his leader-ability relationship score as the basis for how much
            // everyone else is inspired to do by his actions
            // so that all the stats don't have to match up as far as direction
            float inspirationModifier = (leaderRelationshipScore * 0.3f);
            // A leader needed a score of at least 7 to be picked, which gives 2.1 or more before
            // the cap, so in practice this is 1.
            inspirationModifier = Math.Min(inspirationModifier, 1);

            // give the leadership bonus to the friendlies
            foreach (Survivor s in survivors)
            {
                // Unlike the hero path, the "Leadership" bonus is granted unconditionally to all
                // survivors.
                s.Statistics.Acumen.AddModifier("Leadership", 60, (int)Math.Ceiling(inspirationModifier));
                s.Statistics.Vigour.AddModifier("Leadership", 60, (int)Math.Ceiling(inspirationModifier));
            }

            // scale up by 250% so that stats on average will yield 10 out of 10 kills at maximum
            double hitMultiplier = leaderRelationshipScore * 2.5f;
            // A smaller kill target than the hero's: 15% of the horde, for example 3 of 20.
            double percentDestroyed = zombies.Count * 0.15f;

            int numZombiesDestroyed = 0;
            foreach (Zombie z in zombies)
            {
                // Misses cost nothing here, since there is no casualty count and no death check.
                if (Tortevik.GameManager.Random.Next(0, 100) <= hitMultiplier)
                {
                    z.Kill();
                    numZombiesDestroyed++;
                }

                if (numZombiesDestroyed >= percentDestroyed)
                {
                    break;
                }
            }
            results.Append("We put faith in " + leader.Name + "'s abilities as a leader to help us beat the odds. ");
            
            // Same three-way grading as the hero path, against this path's lower target.
            if (numZombiesDestroyed == percentDestroyed)
            {
                results.Append("Our blows were efficient and merciless, destroying " + numZombiesDestroyed.ToString() + " of their number.\n\n"); 
            }
            else if (numZombiesDestroyed >= percentDestroyed * .5f)
            {
                results.Append("We fought with increased focus and determination, taking out " + numZombiesDestroyed.ToString() + " of the creatures.\n\n");
            }
            else
            {
                results.Append("Despite timing our attacks, we only managed to kill " + numZombiesDestroyed.ToString() + " as they surrounded us.\n\n");
            }

            if (inspirationModifier >= 2)
            {
                results.Append(leader.Name + "'s tactical brilliance had a lasting effect on our capability to fight. ");
            }
            else if (inspirationModifier >= 1)
            {
                results.Append(leader.Name + "'s insights provided a small boost to our morale for the rest of the battle. ");
            }
            else
            {
                results.Append(leader.Name + " had little else to share in the way of tactics. ");
            }

            DiaryManager.PrependToBattleResults(loc, results.ToString());
        }
        return true;
    }



/// <summary>
/// Redeals the gear brought for a breach across the retreating survivors. It merges each ammo type
/// the group carries into one stack and hands items out round-robin in random order. Returns true
/// only when the guard passes and at least one survivor held any item on entry; it returns false
/// when the group or the breach gear is empty.
/// </summary>
private static bool RandomlyAssignBroughtEquipmentToSurvivors(SurvivorCollection survivors, Location loc)
    {
        bool anyItemsTaken = false;
        if (survivors != null && survivors.Count > 0 && loc != null && loc.EquipmentBroughtForBreach.Count > 0)
        {
            // All the reshuffling below works on this collection rather than on the location's
            // list, which is cleared only at the end.
            ItemCollection equipment = new ItemCollection(loc.EquipmentBroughtForBreach);
            Dictionary<Item.WeaponProperties.AmmunitionTypes, int> ammoTypesTotals = new Dictionary<Item.WeaponProperties.AmmunitionTypes, int>();
            List<Item> ammoInSurvivorHands = new List<Item>();
            List<Item.WeaponProperties.AmmunitionTypes> ammoTypes = new List<Item.WeaponProperties.AmmunitionTypes>();


            // check to see what ammo types the survivors are carrying out the door
            foreach (Survivor s in survivors)
            {
                if (s.Items.Count > 0)
                {
                    anyItemsTaken = true;
                }
                foreach (Item item in s.Items)
                {
                    if (item.PrimaryItemType == Item.GameItemTypes.Ammunition)
                    {
                        Item.AmmunitionProperties ap = item.GetProperty<Item.AmmunitionProperties>();
                        if (ammoTypes.Contains(ap.WeaponType) == false)
                        {
                            ammoTypes.Add(ap.WeaponType);
                        }
                    }
                }
            }

            // we know what ammoTypes they are in group possession... lets find matches 
            // in the equipment brought for the breach

            foreach (Item i in equipment)
            {
                if (i.PrimaryItemType == Item.GameItemTypes.Ammunition)
                {
                    Item.AmmunitionProperties ap = i.GetProperty<Item.AmmunitionProperties>();
                    if (ammoTypes.Contains(ap.WeaponType) == true)
                    {
                        // add it to the ammo in survivors hands
                        if (ammoTypesTotals.ContainsKey(ap.WeaponType) == false)
                        {
                            ammoTypesTotals.Add(ap.WeaponType, 0);
                        }
                        ammoInSurvivorHands.Add(i);
                    }
                }
            }

            // remove the ammo from the equipment list
            // because we're going to add it back to the equipment list
            foreach (Item i in ammoInSurvivorHands)
            {
                equipment.Remove(i);
            }

            // the ammoTypesTotals dictionary is now composed of what the survivors will bring out
            // of the safehouse so that we don't inadvertently duplicate ammo
            // or drop items they already have

            // now go through every survivor and see what ammo he has
            // use it to total up the amount of ammo he contributes to the pile
            foreach (Survivor s in survivors)
            {
                foreach (Item item in s.Items)
                {
                    if (item.PrimaryItemType == Item.GameItemTypes.Ammunition)
                    {
                        Item.AmmunitionProperties ap = item.GetProperty<Item.AmmunitionProperties>();
                        if (ammoTypesTotals.ContainsKey(ap.WeaponType) == true)
                        {
                            ammoTypesTotals[ap.WeaponType] += item.Quantity;
                        }
                    }
                }

                // now remove all items from the survivor (he gets all new stuff)
                s.Items.Clear();
            }

            // now add the ammo back into the equipment pile
            foreach (Item.WeaponProperties.AmmunitionTypes ammoType in ammoTypesTotals.Keys)
            {
                int totalBack = ammoTypesTotals[ammoType];
                // One fresh default stack per registered type, cloned so that the shared default
                // item is not altered when its quantity is set.
                Item defaultAmmunition = Tortevik.BattleManager.GetDefaultAmmunitionItemForType(ammoType).Clone(false);
                defaultAmmunition.Quantity = totalBack;
                equipment.Add(defaultAmmunition);
            }

            // we are randomizing the gear because we want the useable
            // items to still be actually useable
            // so we can't for example drop syringes off with a survivor
            // who has no idea how to administer them
            // unless they have a medical script
            

            List<Item> unclaimed = new List<Item>();
            foreach (Item i in equipment)
            {
                unclaimed.Add(i);
            }
            Functions.ShuffleList(ref unclaimed);
            equipment.Clear();

            foreach (Item i in unclaimed)
            {
                equipment.Add(i);
            }


            // Deals one item per survivor per round. For example, 5 items and 2 survivors give the
            // first survivor items 1, 3 and 5 and the second items 2 and 4.
            while (equipment.Count > 0)
            {
                // assign items to the owners now
                foreach (Survivor s in survivors)
                {
                    Item toAdd = equipment[0];
                    equipment.RemoveAt(0);

                    // Items go to ItemsToTake rather than Items, so they arrive with the survivor
                    // instead of being held immediately.
                    s.ItemsToTake.Add(toAdd);

                    // Non-ammo, and ammo of a type the group did not carry, is taken off the
                    // location. Merged stacks of carried types are left untouched there.
                    if (toAdd.PrimaryItemType != Item.GameItemTypes.Ammunition || (toAdd.PrimaryItemType == Item.GameItemTypes.Ammunition 
                        && (ammoTypes.Contains(toAdd.GetProperty<Item.AmmunitionProperties>().WeaponType) == false)))
                    {
                        // if it's ammo, we don't want to leave it the location because
                        // we just added it to whoever is getting some first ammo at random. 
                        // As long as it's not ammo, we're good!
                        // if it's ammo, we know that the ammo type of that ammo is 
                        // NOT carried by the group... otherwise we would have removed it
                            loc.RemoveItem(toAdd);
                    }
                    
                    // exit if no more to assign out
                    if (equipment.Count == 0)
                    {
                        break;
                    }
                }
            }

            // Emptied so the same breach gear cannot be dealt out a second time.
            loc.EquipmentBroughtForBreach.Clear();
        }
        return anyItemsTaken;
    }


    
}
