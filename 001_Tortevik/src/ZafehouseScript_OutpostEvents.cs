/*
 * Schedules and carries out a military bombing of a survivor location once the global flag read by
 * IsMilitaryAngry is true. An hourly trigger reads a randomly drawn attack date kept in
 * GameState.Globals. Three hours before it, the trigger picks the accessible location with the
 * most survivors and writes warning diary entries at three hours and at one hour. When the hour
 * arrives it makes that location inaccessible, reports the bombing from another location, adds a
 * burned photo entry and kills everyone inside. The date and target are shared globals that
 * CompleteAttack clears together, so a fresh date is drawn on the next trigger.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Collections.Generic;

using Tortevik;

public class ZafehouseScript_OutpostEvents
{
  /// <summary>
  /// Keys into GameState.Globals; the date and location entries describe the pending attack and are
  /// cleared together.
  /// </summary>
  static string outpostCompletedKey = "Outpost_Completed";
  static string nextMilitaryAttackDate = "next_military_attack_date";
  static string nextMilitaryAttackLoc = "next_military_attack_loc";
  static int minLocationsNeededForAttack = 5;
  static int minDaysToNextAttack = 7;
  /// <summary>
  /// Passed as the bounds of GameManager.Random.Next when drawing how many days ahead the attack
  /// falls.
  /// </summary>
  static int maxDaysToNextAttack = 21;
  /// <summary>
  /// Hours before the attack at which a target is chosen and the spotting check runs.
  /// </summary>
  static int earlyWarning = 3;


  /// <summary>
  /// The first trigger fires 30 minutes after the supplied date.
  /// </summary>
  public static void PeriodicEvent_OutpostEvents_Initialise (ref DateTime first_trigger_date)
  {
    first_trigger_date = first_trigger_date.AddMinutes(30);
  }

  /// <summary>
  /// The next trigger is set before any check, so every early return still keeps the event running
  /// hourly.
  /// </summary>
  public static void PeriodicEvent_OutpostEvents_OnTrigger (ref DateTime next_trigger_date)
  {
    next_trigger_date = next_trigger_date.AddMinutes(60);

    if (!IsMilitaryAngry())
      return;

    if (GameState.Locations.AllLocations.GetAccessible().Count < minLocationsNeededForAttack)
      return;

    var nextAttackDate = GetNextMilitaryAttackDate();
    var toNextAttack = nextAttackDate - GameManager.CurrentDate;
    // The cast truncates toward zero. For example, 1.5 hours left gives 1 (immediate warning),
    // while anything from -0.99 to 0.99 hours gives 0 (bombing), so hourly triggers cannot skip
    // the explosion.
    int hoursToAttack = (int) toNextAttack.TotalHours;

    // Full attack is over
    if (hoursToAttack < 0)
    {
      // At least an hour has passed since the date without a bombing, so the schedule is dropped
      // and redrawn on the next trigger.
      CompleteAttack();
      return;
    }

    // Too early for warning
    if (hoursToAttack > earlyWarning)
      return;

    // Once stored, the target persists, so later triggers before the attack hit the same place.
    var locationToAttack = GetNextAttackLocation();

    if (locationToAttack == null)
    {
      // Pick a location to attack
      var candidate = GameState.Locations.AllLocations.GetAccessible().OrderByDescending((loc) => loc.Survivors.Count()).FirstOrDefault();

      // There are no accessible locations to target, so the attack is abandoned.
      if (candidate == null)
      {
        CompleteAttack();
        return;
      }

      SetNextAttackLocation(candidate);
      locationToAttack = candidate;
    }

    // Surviving player to spot it
    if (hoursToAttack == earlyWarning)
    {
      // Takes the most effective survivor assigned to a "Spot" task at the target. If nobody is
      // spotting, no early warning is written.
      var survivor = locationToAttack.ActiveTasks
                                    .SelectMany((t) => t.AssignedSurvivors, (t,s) => new {t,s})
                                    .Where((c) => c.t.Name == "Spot")
                                    .OrderByDescending((c) => TaskManager.CalculateSurvivorEffectivenessForTask (c.t, c.s, 1))
                                    .Select((c) => c.s)
                                    .FirstOrDefault();

      if (survivor != null)
      {
        var diaryEntry = new EntryBuilder(locationToAttack);
        diaryEntry.AddString(survivor.Name + " spotted a plane circling overhead. Looks like the soldiers have found us. ");
        diaryEntry.WriteToDiary();
      }
    }
    // Immediate warning
    else if (hoursToAttack == 1)
    {
      // The warning is skipped when Random yields no survivor at the target.
      var survivorExists = locationToAttack.Survivors.Random();
      if (survivorExists == null)
        return;

      var diaryEntry = new EntryBuilder(locationToAttack);
      diaryEntry.AddString("The military have found us. They'll bomb this place in an hour. We need to leave immediately. ");
      diaryEntry.WriteToDiary();
    }
    // Booom!
    else if (hoursToAttack < 1)
    {
      AudioManager.Play ("military_explosion", AudioManager.VolumeLevels.Low);

      // The location is closed and the schedule cleared before reporting, so the next trigger
      // starts a new cycle.
      locationToAttack.Inaccessible = true;
      CompleteAttack();

      // work out if there's anyone to report it
      var adjLocs = GameState.Locations.AllLocations.GetAccessible();
      // The reporter is another location with survivors; the fullest one reports, quoting its
      // first survivor.
      var adjLocsWithSurvivors = adjLocs.Where((loc) => loc != locationToAttack && loc.Survivors.Count() > 0);
      var locWithMostSurvivors = adjLocsWithSurvivors.OrderByDescending((loc) => loc.Survivors.Count()).FirstOrDefault();

      // The photo goes to the reporting location, or to the bombed one if nobody else can report
      // but people were inside. If neither applies, no photo is made.
      LocationManager.Location locToScheduleInteriorPhotoPrint = null;
      if (locWithMostSurvivors != null)
      {
        locToScheduleInteriorPhotoPrint = locWithMostSurvivors;
        var temp3 = locWithMostSurvivors.Survivors.First();
        var entry3 = new EntryBuilder(locWithMostSurvivors);

        if ( locationToAttack.Survivors.Count() == 0)
        {
          entry3.AddString(temp3.Name + " says the " + locationToAttack.GetNameAndAddress(true) + " has been bombed. Lucky no-one was inside. ");
          entry3.WriteToDiary();
        }
        else
        {
          entry3.AddString(temp3.Name + " says the " + locationToAttack.GetNameAndAddress(true) + " has been bombed. " + locationToAttack.Survivors.ToString() + " " + locationToAttack.Survivors.HasHave().ToLower() + " perished. ");
          entry3.WriteToDiary();
        }        
      }

      // Survivors are still listed here because killing happens last, which lets these entries
      // name them.
      if (locationToAttack.Survivors.Count() > 0)
      {
        if (locToScheduleInteriorPhotoPrint == null)
        {
          locToScheduleInteriorPhotoPrint = locationToAttack;
        }

        var entry = new EntryBuilder(locationToAttack);
        entry.AddString("The " + locationToAttack.GetNameAndAddress(true) + " has been bombed. " + locationToAttack.Survivors.ToString() + " " + locationToAttack.Survivors.WasWere().ToLower() + " inside at the time. " + locationToAttack.Survivors.HeSheThey() + " had no chance. ");
        entry.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.High);
      }

      if (locToScheduleInteriorPhotoPrint != null)
      {
        DX9Renderer.TexturePlus photoTexture = null;
        DX9Renderer.TexturePlus photoFrameOverlay = InterfaceManager.TextureAssets["photoframe_burned.png"];

        // The base composite image is preferred over a custom asset. If neither name is set, no
        // photo entry is added.
        if (!String.IsNullOrEmpty(locationToAttack.LocationImage.BaseCompositeAssetName))
        {
          photoTexture = InterfaceManager.TextureAssets[locationToAttack.LocationImage.BaseCompositeAssetName];
        }
        else if (!String.IsNullOrEmpty(locationToAttack.LocationImage.CustomAssetName))
        {
          photoTexture = CustomContentManager.CustomAssets[locationToAttack.LocationImage.CustomAssetName].Texture;
        }

        if (photoTexture != null)
        {
          var photoOverlay = InterfaceManager.TextureAssets["photo_overlay_destroyed.png"];
          var processedPhoto = InterfaceManager.CreatePhotoTexture(photoTexture, locationToAttack.Address, DX9Renderer.ShaderEffect.Grayscale, new List<DX9Renderer.TexturePlus>() { photoOverlay }, 220, photoFrameOverlay, -20);

          var locationDiaryEntry = new Tortevik.DiaryManager.PhotoDiaryEntry(processedPhoto, locToScheduleInteriorPhotoPrint);
          Tortevik.DiaryManager.AddEntry(locationDiaryEntry);
        }        
      }

      // The loop iterates a copy made by ToList rather than enumerating Survivors directly while
      // each Kill runs.
      locationToAttack.Survivors.ToList().ForEach((s) => s.Kill(SurvivorManager.Survivor.DeathCauses.Injuries, null));
    }
  }

  /// <summary>
  /// After this, the next GetNextMilitaryAttackDate call draws a new date and a new target gets
  /// picked.
  /// </summary>
  static void CompleteAttack()
  {
    GameState.Globals[nextMilitaryAttackDate] = null;
    GameState.Globals[nextMilitaryAttackLoc] = null;
  }

  /// <summary>
  /// The date is created lazily and stored, so every later call returns the same date until it is
  /// cleared.
  /// </summary>
  static DateTime GetNextMilitaryAttackDate()
  {
    if (!GameState.Globals.ContainsKey(nextMilitaryAttackDate))
      GameState.Globals[nextMilitaryAttackDate] = null;

    if (GameState.Globals[nextMilitaryAttackDate] == null)
    {
      var dt = GameManager.CurrentDate;
      // For example, with a draw of 10, an attack scheduled from day 1 falls on day 11 at the same
      // time of day.
      dt = dt.AddDays(GameManager.Random.Next(minDaysToNextAttack, maxDaysToNextAttack));
      GameState.Globals[nextMilitaryAttackDate] = dt;
    }

    return (DateTime) GameState.Globals[nextMilitaryAttackDate];
  }

  /// <summary>
  /// A missing flag defaults to false, so the cast below always finds a value.
  /// </summary>
  static bool IsMilitaryAngry()
  {
    if (!GameState.Globals.ContainsKey(outpostCompletedKey))
      GameState.Globals[outpostCompletedKey] = false;

    return (bool) GameState.Globals[outpostCompletedKey];
  }

  static void SetNextAttackLocation(LocationManager.Location loc)
  {
    if (!GameState.Globals.ContainsKey(nextMilitaryAttackLoc))
      GameState.Globals[nextMilitaryAttackLoc] = false;

    GameState.Globals[nextMilitaryAttackLoc] = loc;
  }

  /// <summary>
  /// Returns null until a target has been chosen three hours before the attack.
  /// </summary>
  static LocationManager.Location GetNextAttackLocation()
  {
    if (!GameState.Globals.ContainsKey(nextMilitaryAttackLoc))
      GameState.Globals[nextMilitaryAttackLoc] = null;

    return (LocationManager.Location) GameState.Globals[nextMilitaryAttackLoc];
  }

  /// <summary>
  /// Calling GetNextMilitaryAttackDate here can itself create and store an attack date, so this
  /// report may change game state.
  /// </summary>
  public static void OutputMilitaryAttackReport()
  {
    var helper = new DebugHelper("Military Attack Report", 30);

    helper.Add ("Military attacking", IsMilitaryAngry());

    if (IsMilitaryAngry())
    {
      helper.Add ("Next attack", GetNextMilitaryAttackDate().ToString());
      helper.Add ("Next location", GetNextAttackLocation() == null ? "Not set" : GetNextAttackLocation().GetNameAndAddress(false));

      var nextAttackDate = GetNextMilitaryAttackDate();
      var toNextAttack = nextAttackDate - GameManager.CurrentDate;
      int hoursToAttack = (int) toNextAttack.TotalHours;

      helper.Add ("Hours to attack", hoursToAttack);
    }

    helper.OutputToDebugger();
  }

}
