/*
 * Adds periodic dawn and dusk diary entries with ambient sound. Initialise puts the first trigger
 * 240 minutes past the given date, and each OnTrigger schedules the next one 120 minutes after the
 * current trigger date. On each trigger it collects the locations of living survivors and scores
 * each by its survivor count. It then writes the entry at locations[0] when the game hour is 5–6
 * or 18–19.
 */
using System;
using System.Collections.Generic;

public class ZafehouseScript_GlobalEvents {
  public static void PeriodicEvent_GlobalEvents_Initialise(ref global::System.DateTime first_trigger_date) {
    first_trigger_date = first_trigger_date.AddMinutes(240);
  }

  public static void PeriodicEvent_GlobalEvents_OnTrigger(ref global::System.DateTime next_trigger_date) {
    // Make dawn and dusk events occur when survivors are in specific locations.
    Tortevik.GameManager.Collections.ScoreCollection<global::Tortevik.LocationManager.Location> locations =
      new Tortevik.GameManager.Collections.ScoreCollection<Tortevik.LocationManager.Location>();
    List<global::Tortevik.LocationManager.Location> locations_with_survivors =
      new List<global::Tortevik.LocationManager.Location>();

    // Get a list of the locations the survivors are in (without duplicates).
    foreach (var s in global::Tortevik.GameState.Survivors.LivingSurvivors) {
      // The Contains check keeps each location once, and survivors with no location are skipped.
      if (locations_with_survivors.Contains(s.Location) == false && s.Location != null) {
        locations_with_survivors.Add(s.Location);
      }
    }

    // Add those locations to a score collection.
    foreach (var loc in locations_with_survivors) {
      // Example: three survivors in one place and one in another give scores of 3 and 1.
      locations.Add(loc, loc.Survivors.Count);
    }

    // Have something occur in the location with the highest score.
    if (locations.Count > 0) {
      Tortevik.LocationManager.Location loc = locations[0];
      int hour = global::Tortevik.GameState.Time.Now.Hour;

      // Each window spans two hours and triggers are 120 minutes apart, so when triggers fire on
      // schedule one a day lands in each window.
      if (hour == 5 || hour == 6) {
        Tortevik.DiaryManager.AddEntry(new global::Tortevik.DiaryManager.StaticDiaryEntry(
          "Sun's coming up. It will be easier to spot zombies. ",
          loc,
          Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low
        ));
        global::Tortevik.AudioManager.Play("amb_2_birds", Tortevik.AudioManager.VolumeLevels.High, false, false, false);
      } else if (hour == 18 || hour == 19) {
        Tortevik.DiaryManager.AddEntry(new global::Tortevik.DiaryManager.StaticDiaryEntry(
          "It's getting dark outside. We'll need to be more vigilant. ",
          loc,
          Tortevik.DiaryManager.DiaryEntry.DiaryEntryPriorities.Low
        ));
        global::Tortevik.AudioManager.Play("amb_1_crickets", Tortevik.AudioManager.VolumeLevels.Medium, false, false, false);
      }
    }
    // Rescheduling happens whether or not an entry was written.
    next_trigger_date = next_trigger_date.AddMinutes(120);
  }
}
