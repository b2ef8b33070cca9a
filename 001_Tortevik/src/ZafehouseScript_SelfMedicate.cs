/*
 * Runs a periodic event, first half an hour in and then hourly, in which injured survivors take
 * painkillers lying at their own location. Candidates need at least one injury, an injury extent
 * of at least 2, no active pain suppression and a location, and they are gathered into a
 * collection scored by that extent. Each candidate takes the first qualifying medicine visible
 * where they are, and per-location maps record the medicines, the treated survivors and those also
 * infected. One diary entry per location then names who took what, and notes the slowed infection
 * where relevant.
 */
using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.GameManager.Collections;
using static Tortevik.ItemManager;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using EntryPriorities = Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities;

public class ZafehouseScript_SelfMedicate
{
    public static void PeriodicEvent_SelfMedicate_Initialise(ref DateTime first_trigger_date) 
    {
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    public static void PeriodicEvent_SelfMedicate_OnTrigger(ref DateTime next_trigger_date)
    {
        Dictionary<Location, SurvivorCollection> locationPairs = new Dictionary<Location, SurvivorCollection>();
        Dictionary<Location, SurvivorCollection> infectionLocationPairs = new Dictionary<Location, SurvivorCollection>();
        Dictionary<Location, ItemCollection> medicineItems = new Dictionary<Location, ItemCollection>();
        
        // Get all injured survivors with a location
        ScoreCollection<Survivor> injuredSurvivors = new ScoreCollection<Survivor>();
        // Scoring by injury extent with ascending sort mode sets the order in which candidates are
        // treated.
        injuredSurvivors.SortMode = SortModes.Ascending;
        foreach(var s in GameState.Survivors.AllSurvivors)
        {
            // A PainSuppressedTime of 0 is required, so anyone whose pain is already suppressed is
            // skipped.
            if(s.Injuries.Count > 0 && s.ExtentOfInjuries >= 2 && s.PainSuppressedTime == 0 && s.Location != null) {
                injuredSurvivors.Add(s, (float)s.ExtentOfInjuries);
            }
        }

        // Find each location for each injured survivor and collect the medicines plus pair the survivor with the location
        foreach(var s in injuredSurvivors) 
        {
            Location l = s.Location;
            bool canPickupItems = true;

            if (canPickupItems)
            {
                // Only medicine with obvious visibility is considered, so hidden items at the
                // location are never taken.
                var painKillers = l.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Medicine)
                    .GetItemsOfType(Item.GameItemTypes.Medicine)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

                foreach(var item in painKillers) 
                {
                    var medProps = item.GetProperty<Item.MedicineProperties>();
                    // A medicine qualifies only if both its pain-suppression duration and
                    // magnitude are positive; any other medicine is passed over.
                    if (medProps != null && medProps.SuppressPainDuration > 0 && medProps.SuppressPainMagnitude > 0)
                    {
                        if (!medicineItems.ContainsKey(l))
                        {
                            medicineItems.Add(l, new ItemCollection());
                        }
                        // The item is recorded per location for the diary wording before the
                        // survivor is treated with it.
                        medicineItems[l].Add(item);
                        s.Treat(item);

                        // Survivors at any level of zombie infection are also listed, for the
                        // extra infection sentence.
                        if (s.ZombieInfectionProgression != Survivor.ZombieInfectionLevels.None)
                        {
                            if (!infectionLocationPairs.ContainsKey(l))
                            {
                                infectionLocationPairs.Add(l, new SurvivorCollection());
                            }
                            infectionLocationPairs[l].Add(s);
                        }

                        if (!locationPairs.ContainsKey(l)) 
                        {
                            locationPairs.Add(l, new SurvivorCollection());
                        }
                        locationPairs[l].Add(s);
                       
                        // Stopping at the first qualifying item limits each survivor to one
                        // medicine per trigger.
                        break;
                    }
                }
            }
        }

        // Go through the locations of the treated injured survivors
        foreach(var l in locationPairs.Keys) 
        {
            // Only locations where someone was treated are visited, and the medicine and survivor
            // maps are filled in the same branch, so medicineItems always has an entry for each of
            // these locations.
            String optionalInfectionString = "";
            if (infectionLocationPairs.ContainsKey(l) && (infectionLocationPairs[l].Count > 0 ))
            {
                // This is added only when a treated survivor here is infected; otherwise the empty
                // string ends the entry.
                optionalInfectionString = "The effects should also slow the course of the infection in " + infectionLocationPairs[l] + ".";
            }

            // Diary Entry about treated survivors
            DiaryManager.AddEntry(l, new String[] {
                locationPairs[l].ToString(),
                " took " + medicineItems[l].ToGroupedString().ToLower() + " to deal with ",
                locationPairs[l].HisHerTheir().ToLower(),
                " injuries. ",
                locationPairs[l].HeSheThey(),
                " will be able to function better for a while. ",
                optionalInfectionString
            });
        };

        // After the first trigger the event repeats every 60 minutes.
        next_trigger_date = next_trigger_date.AddMinutes(60);
    }
}
