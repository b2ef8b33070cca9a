/*
 * Runs every 30 minutes of game time. For each living survivor whose infection is active,
 * unsuppressed, at least two hours old and not from this turn, it applies the first obviously
 * visible infection-suppressing medicine at their location and writes a diary entry. Both entry
 * points advance their date through a ref parameter, which the caller reads back as the next run
 * time.
 */
using System;
using System.Linq;
using Tortevik;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;


using static Tortevik.DiaryManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.LocationManager;

/// <summary>
/// A periodic event that treats infection as it progresses.
/// </summary>
public class ZafehouseScript_InfectionEvents
{

    /// <summary>
    /// Run when the PeriodicEventManager is initialised
    /// </summary>
    /// <param name="first_trigger_date"></param>
    public static void PeriodicEvent_InfectionEvents_Initialise(ref DateTime first_trigger_date)
    {
        // Trigger first event at 30 minutes.
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    /// <summary>
    /// Triggers when the event happens
    /// </summary>
    /// <param name="next_trigger_date"></param>
    public static void PeriodicEvent_InfectionEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        foreach (Survivor s in GameState.Survivors.LivingSurvivors)
        {
            // Age of the infection. For example, a survivor infected at 10:00 has 1.5 hours at the
            // 11:30 run, so they are skipped until the 12:00 run.
            TimeSpan infectionTime = GameManager.CurrentDate - s.ZombieInfectionTimeStamp;

            // Location is checked first, so the medicine lookup below never receives a null
            // location.
            if (s.Location != null                                  /* Survivor is infected */
                && s.ZombieInfectionProgression != Survivor.ZombieInfectionLevels.None
                && s.ZombieInfectionSuppressedTime == 0             /* and infection isn't suspended.*/
                && infectionTime.TotalHours >= 2                    /* Gives a grace period to prevent insta-treatments */
                && !GameState.Survivors.InfectedSurvivorsThisTurn.Contains(s))   /* and has not just become infected */
            {
                // Find infection treating medicine

                ScoreCollection<Item> infectionTreatingMeds = GetInfectionTreatingMedicine(s.Location);

                // An empty collection means nothing suitable is visible there, which leads to the
                // chance-based message instead.
                if (infectionTreatingMeds.Count > 0)
                {
                    Item med = infectionTreatingMeds[0];
                    s.Treat(med);

                    DiaryManager.AddEntry(
                        new StaticDiaryEntry(s.Name + " used a " + med.Name.ToLower() + " to try and slow the infection. Its effects should last for " + GetTreatmentEffectAsString(med).ToLower() + " hours. ",
                        s.Location,
                        DiaryEntry.DiaryEntryPriorities.Low)
                        );
                }
                else
                {
                    // Only a roll of 0 from Next(0, 3) logs the failure, so not every fruitless
                    // search at the 30 minute rate adds a diary line.
                    if (GameManager.Random.Next(0, 3) == 0)
                    {
                        DiaryManager.AddEntry(
                            new StaticDiaryEntry(s.Name + " couldn't find anything at the " + s.Location.Name.ToLower() + " to help slow the infection. ",
                            s.Location,
                            DiaryEntry.DiaryEntryPriorities.Low)
                            );
                    }
                }


            }
        }

        // Set next trigger date to 30 minutes.
        next_trigger_date = next_trigger_date.AddMinutes(30);
    }

    private static ScoreCollection<Item> GetInfectionTreatingMedicine(Location loc)
    {
        // Only items of Medicine type at Obvious visibility are considered, so medicine at other
        // visibility levels is not used here.
        ItemCollection visibleMedicine = loc.GetAllItems()
            .GetItemsOfType(Item.GameItemTypes.Medicine, false)
            .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

        ScoreCollection<Item> infectionMedicine = new ScoreCollection<Item>();

        // Keeps only medicine whose SuppressZombieInfectionDuration is above zero, scored by that
        // duration.
        foreach(Item item in visibleMedicine)
        {
            Item.MedicineProperties med = item.GetProperty<Item.MedicineProperties>();
            if(med.SuppressZombieInfectionDuration > 0)
            {
                infectionMedicine.Add(item, (float)med.SuppressZombieInfectionDuration);
            }
        }

        return infectionMedicine;
    }

    private static string GetTreatmentEffectAsString(Item med)
    {
        Item.MedicineProperties med_props = med.GetProperty<Item.MedicineProperties>();

        // The duration is treated as minutes. For example, 150 becomes 2.5 and is floored to 2
        // hours before being passed to Utility.ToWord.
        int hours = (int)Math.Floor(med_props.SuppressZombieInfectionDuration / (float)60);

        return Utility.ToWord(hours);
    }
}
