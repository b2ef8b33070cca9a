/*
 * Runs timed, flavour-driven events at locations where survivors are present, no zombies are
 * inside and no breach is under way. The scheduler calls the initialise hook once to set the first
 * trigger time, then calls the trigger hook each time that time passes. Each trigger visits every
 * location and runs the event for its location type. If that event returns no text, a corpse event
 * is tried instead. A grit boost and a window stab are then each tried on their own. Every event
 * returns either a diary line or null, and the trigger posts each non-null line as a diary entry
 * for that location.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Tortevik;
using static Tortevik.ItemManager;
using static Tortevik.LocationManager;
using static Tortevik.MapManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ZombieManager;
using static Tortevik.GameManager.Collections;
using static Tortevik.TaskManager;

public class ZafehouseScript_LocationEvents
{
    /// <summary>
    /// Moves the first trigger 30 minutes past the date the caller supplies; the date is passed by
    /// ref so the caller's own value is changed.
    /// </summary>
    public static void PeriodicEvent_LocationEvents_Initialise(ref DateTime first_trigger_date)
    {
        first_trigger_date = first_trigger_date.AddMinutes(30);
    }

    /// <summary>
    /// Visits all locations once, then pushes the next trigger 60 minutes past its current value,
    /// so events repeat hourly after the first half-hour delay.
    /// </summary>
    public static void PeriodicEvent_LocationEvents_OnTrigger(ref DateTime next_trigger_date)
    {
        foreach (Location l in GameState.Locations.AllLocations)
        {
            // Entries in the location list can be null, so they are skipped.
            if (l != null)
            {
                // Events need at least one survivor, no zombies inside and no active breach.
                // Several events below index the first survivor, so they rely on this check.
                if (l.Survivors.Count > 0 && l.GetZombieCount() == 0 && !l.BeingBreached())
                {
                    String entry = null;

                    // Location types with no case here leave entry null, so they only get the
                    // corpse event below.
                    switch (l.LocationType)
                    {
                        case LocationTypes.Church:
                            entry = DoChurchEvent(l);
                            break;
                        case LocationTypes.Bank:
                            entry = DoBankEvent(l);
                            break;
                        case LocationTypes.Factory:
                            entry = DoFactoryEvent(l);
                            break;
                        case LocationTypes.Warehouse:
                            entry = DoWarehouseEvent(l);
                            break;
                        case LocationTypes.Hospital:
                            entry = DoHospitalEvent(l);
                            break;
                        case LocationTypes.Hotel:
                            entry = DoHotelEvent(l);
                            break;
                        case LocationTypes.House:
                            entry = DoHouseEvent(l);
                            break;
                        case LocationTypes.Library:
                            entry = DoLibraryEvent(l);
                            break;
                        case LocationTypes.PoliceStation:
                            entry = DoPoliceStationEvent(l);
                            break;
                        case LocationTypes.Prison:
                            entry = DoPrisonEvent(l);
                            break;
                        case LocationTypes.School:
                            entry = DoSchoolEvent(l);
                            break;
                        case LocationTypes.Store:
                            entry = DoStoreEvent(l);
                            break;
                        case LocationTypes.University:
                            entry = DoUniversityEvent(l);
                            break;
                    }

                    // A type-specific line takes priority; the corpse event runs only when the
                    // type event produced nothing, so a location gets at most one of the two each
                    // hour.
                    if (entry != null)
                    {
                        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(entry, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
                    }
                    else
                    {
                        entry = DoCorpseEvent(l);

                        if (entry != null)
                        {
                            DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(entry, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
                        }
                    }

                    // The grit boost and window stab run whatever the type and corpse events did,
                    // so one location can add up to three diary entries in a single trigger.
                    String gritEntry = DoGritBoost(l);

                    if (gritEntry != null)
                    {
                        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(gritEntry, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
                    }

                    string stabEntry = DoWindowStab(l);

                    if (stabEntry != null)
                    {
                        DiaryManager.AddEntry(new DiaryManager.StaticDiaryEntry(stabEntry, l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None));
                    }
                }
            }
        }

        next_trigger_date = next_trigger_date.AddMinutes(60);
    }

    /// <summary>
    /// Lets a survivor strike an adjacent zombie through a window using a slashing or crushing
    /// weapon found on site. It returns null if any requirement fails or the blow misses.
    /// </summary>
    private static String DoWindowStab(Location loc)
    {
        Location.FortificationLevels level = loc.GetFortificationLevel();

        // Unsecured locations never get a window stab.
        if (level == Location.FortificationLevels.Unsecured)
            return null;

        // Next(0, chance) returns a value from 0 to chance minus 1, and only 0 continues. That
        // gives a 1 in 4 chance when secured and 1 in 2 when fortified.
        int chance = 4;

        if (level == Location.FortificationLevels.Fortified)
        {
            chance = 2;
        }

        if (GameManager.Random.Next(0, chance) > 0)
        {
            return null;
        }

        List<Location.Entrance> windows = loc.Entrances.Where(ent => ent.IsWindow).ToList();

        if (windows.Count == 0)
            return null;

        List<Zombie> adjacentZombies = loc.GetAdjacentZombies(Location.ZombieFilters.All).ToList();

        if (adjacentZombies.Count == 0)
            return null;

        // Survivors on these tasks, or with no task at all, are never picked to strike.
        List<String> preventTasks = new List<string>(new string[] {"DinnerParty", "CreateDistraction", "Rest", "IdleRest", "LeaveTown", "Patrol" });

        ScoreCollection<Survivor> stainingSurvivors = new ScoreCollection<Survivor>();

        foreach (Survivor s in loc.Survivors)
        {
            if (s.AssignedToTask != null && !preventTasks.Contains(s.AssignedToTask.Name))
            {
                // Weighted by full Acumen, so sharper survivors are picked more often. For
                // example, Acumen values 6 and 2 give a 6:2 split.
                stainingSurvivors.Add(s, s.Statistics.Acumen.Full);
            }
        }

        if (stainingSurvivors.Count == 0)
        {
            return null;
        }

        List<Item.WeaponProperties.MeleeDamageTypes> validDamageTypes = new List<Item.WeaponProperties.MeleeDamageTypes>(new Item.WeaponProperties.MeleeDamageTypes[] { Item.WeaponProperties.MeleeDamageTypes.Slashing, Item.WeaponProperties.MeleeDamageTypes.Crushing });

        ScoreCollection<Item> weapons = new ScoreCollection<Item>();

        // Only obvious items that can be junked qualify. Among weapons, only slashing or crushing
        // ones count, weighted by near damage, so harder hitters are favoured.
        foreach (Item i in loc.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious))
        {
            if (!i.CannotBeJunked && i.ItemTypes.Contains(Item.GameItemTypes.Weapon))
            {
                Tortevik.ItemManager.Item.WeaponProperties wp = i.GetProperty<Item.WeaponProperties>();

                if (validDamageTypes.Contains(wp.MeleeDamageType))
                {
                    weapons.Add(i, wp.DamageNear);
                }
            }
        }

        if (weapons.Count == 0)
        {
            return null;
        }

        InternalExtensions.StringToConsole("Attempting stab");

        Item weapon = weapons.GetRandomElementViaScoreProbability();
        // The weapon, striker, window and zombie are each picked independently; the window picked
        // here is not used further below.
        Survivor stabber = stainingSurvivors.GetRandomElementViaScoreProbability();
        Location.Entrance entry = windows.Random();
        Zombie target = adjacentZombies.Random();
        // Next(25,50) gives 25 to 49; fortified locations double it to 50 to 98 before it is
        // passed to ApplyDamage.
        int limbId = GameManager.Random.Next(25,50);
        if (level == Location.FortificationLevels.Fortified)
        {
            limbId *= 2;
        }

        var weaponProperties = weapon.GetProperty<Item.WeaponProperties>();
        // Near damage is truncated to int when passed in. The striker and weapon are passed along
        // with the damage.
        BattleManager.DamageResult result = target.ApplyDamage((int)weaponProperties.DamageNear, limbId, stabber, weapon );

        // A miss ends the event silently, with no diary line and no sound.
        if (result.Missed)
        {
            InternalExtensions.StringToConsole("Stab failed");
            return null;
        }

        String entryString = null;

        // The attack verb comes from the weapon, lowercased so it reads mid-sentence.
        String stabAdjective = CombatHelpers.AttackAdjective(weapon, false).ToLower();

        // Half the time the line is told from the striker's side; otherwise it opens with the
        // zombie approaching the window.
        if (GameManager.Random.Next(0,2) == 0)
        {
            entryString = stabber.Name;
            // The interrupted-task clause is added only when the striker has a task, though the
            // earlier filter already kept only survivors with tasks.
            if (stabber.AssignedToTask != null)
            {
                entryString +=
                    " briefly stopped " + stabber.AssignedToTask.Gerund.ToLower() +
                    ", picked up " + HelperFunctions.AorAnWithString(weapon.Name.ToLower()).ToLower() +
                    " and";
            }
            // Both phrasings name the first affected limb, so they assume a hit always reports at
            // least one limb.
            entryString +=
                " " + stabAdjective + " a zombie in the " + result.AffectedLimbs[0].DamagedLimb.Name.ToLower() +
                " through a " + (level == Location.FortificationLevels.Fortified ? "fortified" : "secured") + " window. ";
        }
        else
        {
            entryString =
                "A zombie wandered too close to a " + (level == Location.FortificationLevels.Fortified ? "fortified" : "secured") + " window. ";
            entryString +=
                stabber.Name + " grabbed " + HelperFunctions.AorAnWithString(weapon.Name.ToLower()).ToLower() +
                " and " + stabAdjective + " its " + result.AffectedLimbs[0].DamagedLimb.Name.ToLower() + ". ";
        }

        //Kill the zombie if it's not already dead.
        if (!result.ZombieKilled)
        {
            // A hit that didn't kill is followed by an outright kill, so every successful stab
            // removes the zombie.
            result.Zombie.Kill();
        }

        // The strike sound is played only if the weapon has one, at low volume.
        String audioFileName = CombatHelpers.GetSurvivorStrikeAudio(weapon);

        if (audioFileName != null)
        {
            AudioManager.Play(audioFileName, AudioManager.VolumeLevels.Low, false, false, false);
        }

        return entryString;
    }

    /// <summary>
    /// Gives one survivor a timed grit modifier for being somewhere secured or fortified. It also
    /// clears both modifiers from everyone when the location is unsecured.
    /// </summary>
    private static String DoGritBoost(Location loc)
    {
        Location.FortificationLevels level = loc.GetFortificationLevel();

        String secure_stat_mod_key = "Feeling secure";
        String fort_stat_mod_key = "Feeling fortified";

        // Leaving a location unsecured removes both feelings from every survivor there at once,
        // without waiting for them to expire.
        if (level == Location.FortificationLevels.Unsecured)
        {
            //Remove all grit modifiers for this feeling.
            foreach (Survivor s in loc.Survivors)
            {
                if (s.Statistics.Grit.Modifiers.ContainsKey(secure_stat_mod_key))
                {
                    s.Statistics.Grit.RemoveModifier(secure_stat_mod_key);
                }

                if (s.Statistics.Grit.Modifiers.ContainsKey(fort_stat_mod_key))
                {
                    s.Statistics.Grit.RemoveModifier(fort_stat_mod_key);
                }
            }
            return null;
        }

        // Next(0,6) gives 0 to 5 and only 0 continues, so a boost is tried 1 time in 6.
        if (GameManager.Random.Next(0, 6) > 0) //1/6 chance
        {
            return null;
        }

        String statMod = null;
        int gritBoost = 0;
        int duration = 0;

    switch (level)
        {
            case Location.FortificationLevels.Fortified:
                statMod = fort_stat_mod_key;
                gritBoost = 5;
                // Next(120,360) gives 120 to 359, passed to AddModifier as the duration.
                duration = GameManager.Random.Next(120, 360); //2-6 hours
                break;
            case Location.FortificationLevels.Secured:
                statMod = secure_stat_mod_key;
                gritBoost = 2;
                // Secured uses the smaller +2 boost with a 60 to 239 duration.
                duration = GameManager.Random.Next(60, 240); //1-4 hours
                break;
        }

        // Survivors who already hold either feeling are excluded, so one survivor never carries
        // both and a boost isn't renewed early. The query is lazy and is re-read by Count, Max and
        // the loop.
        IEnumerable<Survivor> candidateSurvivors =
            loc.Survivors.Where(
                s =>
                    !s.Statistics.Grit.Modifiers.ContainsKey(secure_stat_mod_key) &&
                    !s.Statistics.Grit.Modifiers.ContainsKey(fort_stat_mod_key));

        if (candidateSurvivors.Count() > 0)
        {
            ScoreCollection<Survivor> candidates = new ScoreCollection<Survivor>();
                int maxGrit = candidateSurvivors.Max(survivor => survivor.Statistics.Grit.Full);
            foreach (Survivor s in candidateSurvivors)
            {
                // Weight is the gap below the bravest candidate. For grits 8, 5 and 3 the weights
                // are 0, 3 and 5, so the bravest never wins unless the fallback is used.
                candidates.Add(s, maxGrit - s.Statistics.Grit.Full); //Least brave people are more likely to benefit.
            }

            // When all candidates share the same grit every weight is 0. If the weighted pick then
            // yields null, the first candidate receives the boost.
            Survivor candidate = candidates.GetRandomElementViaScoreProbability() ?? candidates[0];

            // The value passed is base grit plus the boost, not the boost alone. For example, base
            // 4 at a fortified location passes 9.
            candidate.Statistics.Grit.AddModifier(statMod, duration, candidate.Statistics.Grit.BaseValue + gritBoost);
            return candidate.Name + " says " + candidate.HeShe().ToLower() + " is feeling secure in the " + loc.Name.ToLower() + ". ";
        }

        return null;
    }

    /// <summary>
    /// Reacts to corpses piling up relative to the number of rooms, either by lowering one
    /// survivor's grit, by bringing everyone down, or by adding a warning line.
    /// </summary>
    private static String DoCorpseEvent(Location loc)
    {
        int corpseRatio = loc.GetCorpseToRoomRatio();

        // The threshold is a random 2 to 9, so the event needs a ratio of at least 2. A ratio of
        // 5, for example, passes for thresholds 2 to 5, which is 4 of the 8 values.
        if (corpseRatio < GameManager.Random.Next(2, 10))
        {
            return null;
        }

        // Choice 0 and choice 1 have their own cases; choices 2 to 4 fall through to the generic
        // warning lines.
        int choice = GameManager.Random.Next(0, 5);
        switch (choice)
        {
            // Only survivors not already affected and with full grit above 1 qualify. The random
            // OrderBy then the grit OrderBy relies on LINQ's stable sort: lowest grit wins, and
            // ties are broken randomly.
            case 0:
                //Find morale candidates for this event.
                List<Survivor> candidates = loc.Survivors.Where(s => !s.Statistics.Grit.Modifiers.ContainsKey("Surrounded by death")).Where(s => s.Statistics.Grit.Full > 1).OrderBy(s => GameManager.Random.Next()).OrderBy(s => s.Statistics.Grit.Full).ToList();
                Survivor victim = null;
                if (candidates.Count > 0)
                {
                    victim = candidates[0];
                }
                else
                {
                    return null;
                }

                int score = victim.Statistics.Grit.Full;
                // Halves grit, rounded toward zero by Ceiling on a negative. A score of 5 gives
                // ceil(-2.5) = -2, and 4 gives -2; the score is passed to AddModifier as a
                // negative change for 120.
                int change = (int)Math.Ceiling(-0.5f * score);

                victim.Statistics.Grit.AddModifier("Surrounded by death", 120, change);
                return victim.Name + " isn't coping with the number of corpses lying around. ";
            case 1:
                //Act on all survivors
                if (loc.Survivors.Count < 2)
                {
                    return null;
                }
                loc.Survivors.ApplyNegativeExperience(1);
                return "The number of corpses at the " + loc.Name.ToLower() + " is bringing everyone down. ";
        }
        String[] entryChoices = new []
            {
                "If we don't remove these corpses soon they'll start causing problems. ",
                "It isn't safe with all these corpses around. ",
                "It will be hard to fight effectively with all these corpses lying around. ",                
                "The place is filling up with corpses. It will be hard to get any work done. "
            };

        return entryChoices.ElementAt(GameManager.Random.Next(0, entryChoices.Length - 1));
    }

    /// <summary>
    /// Gives each survivor without the Educated modifier a 1 in 10 chance of a Wits modifier
    /// lasting 30 to 59. The value passed is ceil(base × 1.1), so base 6 gives ceil(6.6) = 7.
    /// </summary>
    private static String DoUniversityEvent(Location loc)
    {
        String smartStatKey = "Educated";

        SurvivorCollection affectedSurvivors =
            new SurvivorCollection(); //I couldn't get this to work on the LINQ trigger, so I had to go and do it manually!

        foreach (Survivor survivor in loc.Survivors)
        {
            if (!survivor.Statistics.Wits.Modifiers.ContainsKey(smartStatKey) && !affectedSurvivors.Contains(survivor) &&
                GameManager.Random.Next(0, 10) == 0)
            {
                //Trigger stat increase.                
                int duration = GameManager.Random.Next(30, 60);
                int change = (int)Math.Ceiling((float)survivor.Statistics.Wits.BaseValue*1.1f);

                survivor.Statistics.Wits.AddModifier(smartStatKey,duration,change);
            }                
        }

        // Always returns null, so the caller still tries the corpse event at universities.
        return null;
    }

    /// <summary>
    /// Half the time it logs an unsettling sound heard by a random survivor, followed by a
    /// consequence that depends on whether the group is strained or under pressure.
    /// </summary>
    private static String DoSchoolEvent(Location loc)
    {
        bool doScaryEffect = false;

        // The frightening branch is chosen when the average relationship score is 3 or less, or
        // when 10 or more zombies are adjacent.
        if (loc.Survivors.GetAverageRelationshipScore() <= 3 ||
            loc.GetAdjacentZombies(Location.ZombieFilters.All).Count >= 10)
        {
            doScaryEffect = true;
        }

        SurvivorCollection sc = loc.Survivors;
        GameManager.Functions.ShuffleList(ref sc);
        // Indexing the first survivor is valid because the trigger only calls this when at least
        // one survivor is present.
        Survivor survivorOne = sc[0];

        List<Location.Room> rooms = loc.Rooms;
        GameManager.Functions.ShuffleList<Location.Room>(ref rooms);

        String entryString = null;

        // Both lines are built up front with the picked survivor's name and pronoun.
        String[] atmosEvents = new[]
        {survivorOne.Name + " says " + survivorOne.HeShe().ToLower() + " heard footsteps running through the corridors. ", 
        survivorOne.Name + " swears " + survivorOne.HeShe().ToLower() + " heard laughing in the walls. "};

        // The other half of the time entryString stays null and the method logs nothing.
        if (GameManager.Random.Next(0, 2) == 0) //Atmosphere
        {
            entryString += atmosEvents[GameManager.Random.Next(0, atmosEvents.Length - 1)];
            // Builds five pools of obvious items by type. The names clothing, subject and resource
            // don't match the types they hold: tool, medicine and ammunition.
            ItemCollection weaponPool =
                loc.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Weapon, true)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
            ItemCollection clothingPool =
                loc.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Tool, true)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
            ItemCollection subjectPool =
                loc.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Medicine, true)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
            ItemCollection resourcePool =
                loc.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Ammunition, true)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);
            ItemCollection foodPool =
                loc.GetAllItems()
                    .GetItemsOfType(Item.GameItemTypes.Food, true)
                    .GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious);

            List<ItemCollection> iCollections = new List<ItemCollection>()
            {
                weaponPool,
                clothingPool,
                subjectPool,
                resourcePool,
                foodPool
            };

            // Shuffling first means the strict greater-than below picks a random one of the
            // largest pools when several tie.
            GameManager.Functions.ShuffleList<ItemCollection>(ref iCollections);

            ItemCollection mostItems = new ItemCollection();
            ItemCollection allItems = new ItemCollection();

            foreach (ItemCollection c in iCollections)
            {
                if (c.Count > mostItems.Count)
                {
                    mostItems = c;
                }
                // allItems ends as the last pool, in shuffled order, whose size doesn't exceed the
                // location's total item count.
                if (c.Count <= loc.GetAllItems().Count)
                {
                    allItems = c;
                }
            }


            if (doScaryEffect)
            {
                Item itemToMess = null;

                if (mostItems.Count > 0)
                {
                    GameManager.Functions.ShuffleList(ref mostItems);
                    // The largest pool was shuffled, so a random item from it is destroyed and
                    // reported as missing.
                    itemToMess = mostItems[0];
                    entryString += survivorOne.HeShe() + " went to investigate and found that a " + itemToMess.Name.ToLower() + " was missing. ";
                    itemToMess.Destroy();
                }
                else
                {
                    entryString += survivorOne.HeShe() + " went to investigate and couldn't find anything. " + survivorOne.HeShe() + " is starting to lose " + survivorOne.HisHer() + " nerve. ";
                    
                    int brav = survivorOne.Statistics.Grit.BaseValue;
                    // With nothing to take, the survivor gets "Seeing things" for 120 instead. The
                    // value passed is ceil(base grit × 0.8), so base 6 gives 5.
                    int nerveDamage = (int)Math.Ceiling(brav * 0.8f);
                    survivorOne.Statistics.Grit.AddModifier("Seeing things", 120, nerveDamage);
                }

                if (GameManager.Random.Next(0, 1) == 0)
                {
                    entryString += " As if things couldn't get any worse, the school bell must have malfunctioned. ";
                    entryString += " The whole town probably heard it. ";
                    // The bell is played at high volume and the location makes a very loud noise,
                    // which can draw attention from well beyond the building.
                    AudioManager.Play("amb_12_school_bell", AudioManager.VolumeLevels.High, true, false, false);
                    loc.MakeMassiveNoise(Loudness.VeryHigh);
                }
            }
            else
            {
                // Food is the theme when the chosen pool is empty. Otherwise the theme is the
                // primary type of the pool's first item.
                Item.GameItemTypes randomTheme = Item.GameItemTypes.Food;

                if (allItems.Count > 0)
                {
                    randomTheme = allItems[0].PrimaryItemType;
                }

                List<string> itemBin = new List<string>();
                List<string> blacklistedItems = new List<string>() {"High-powered rifle", "Motion sensor"}; //Blacklist silly items.

                // Collects the distinct names of non-temporary database items of the theme type,
                // leaving out the blacklisted names.
                using (IEnumerator<Item> itemEnumerator = ItemDatabase.GetEnumerator())
                {
                    while (itemEnumerator.MoveNext())
                    {
                        Item i = itemEnumerator.Current;

                        if (i.PrimaryItemType == randomTheme &&
                            !i.Temporary && !itemBin.Contains(i.Name) && !blacklistedItems.Contains(i.Name))
                        {
                            itemBin.Add(i.Name);
                        }
                    }
                }

                // Ammunition spawns 5 per survivor, and medicine or food 1 per survivor; any other
                // theme spawns 1. For example, 3 survivors with an ammunition theme get 15 items.
                int howMany = 1;

                if (randomTheme == Item.GameItemTypes.Ammunition)
                {
                    howMany *= 5 * loc.Survivors.Count;
                }
                else if (randomTheme == Item.GameItemTypes.Medicine)
                {
                    howMany *= loc.Survivors.Count;
                }
                else if (randomTheme == Item.GameItemTypes.Food)
                {
                    howMany *= loc.Survivors.Count;
                }

                ItemCollection spawnedContent = new ItemCollection();

                for (int spawnCount = 0; spawnCount < howMany; spawnCount++)
                {
                    // Each spawn clones a database item found by name, then adds the clone to the
                    // location and to the list used for the diary text.
                    Item i = ItemDatabase.GetItemWithName(itemBin[GameManager.Random.Next(0, itemBin.Count - 1)]).Clone(true);

                    spawnedContent.Add(i);

                    loc.AddItem(i);
                }

                entryString += survivorOne.HeShe() + " went to investigate and found " + spawnedContent.ToGroupedString().ToLower()
                               + " lying on the floor. " + survivorOne.HeShe() + " is certain it wasn't there before. ";
            }
        }
        

        return entryString;
    }

    private static String DoStoreEvent(Location loc)
    {
        // Returning null sends stores straight to the corpse event fallback.
        return null;
    }

    private static String DoPrisonEvent(Location loc)
    {
        // Returning null sends prisons to the corpse event fallback.
        return null;
    }

    private static String DoPoliceStationEvent(Location loc)
    {
        // Returning null sends police stations to the corpse event fallback.
        return null;
    }

    /// <summary>
    /// Gives survivors a chance at a timed Wits modifier from books. A librarian raises the odds
    /// and the size of the boost, and the diary line names who was affected.
    /// </summary>
    private static String DoLibraryEvent(Location loc)
    {
        String smartStatKey = "Booksmart";

        SurvivorCollection allAffectedSurvivors =
            new SurvivorCollection(); //I couldn't get this to work on the LINQ trigger, so I had to go and do it manually!
        // Defaults for a library without a librarian: a 1 in 10 chance, a factor of 0.25 on base
        // Wits, and a duration cap of 240.
        int chanceToGetInformed = 10;
        float boostedInformFactor = 0.25f;
        int maxBoostTime = 240;

        //Librarian is more likely to get information about library than anyone else.
        Survivor librarian = null;
        // The first survivor whose occupation is Librarian switches to a 1 in 5 chance, factor 1
        // and cap 480 for everyone present. Later librarians are ignored.
        foreach (Survivor s in loc.Survivors)
        {
            if (s.Occupation.Name == "Librarian")
            {
                chanceToGetInformed = 5;
                boostedInformFactor = 1;
                maxBoostTime = 480;
                librarian = s;
                break;
            }
        }

        foreach (Survivor survivor in loc.Survivors)
        {
            if (!survivor.Statistics.Wits.Modifiers.ContainsKey(smartStatKey) && !allAffectedSurvivors.Contains(survivor) &&
                GameManager.Random.Next(0, chanceToGetInformed) == 0)
            {
                //Trigger stat increase.                
                int duration = GameManager.Random.Next(180, maxBoostTime);
                int change = (int)Math.Ceiling((float)survivor.Statistics.Wits.BaseValue * boostedInformFactor);

                survivor.Statistics.Wits.AddModifier(smartStatKey, duration, change);
                allAffectedSurvivors.Add(survivor);
            }
        }

        // Collects private storage rooms as candidates, shuffled so a random one is named in the
        // diary line.
        List<Location.Room> nonPlayableRooms = new List<Location.Room>();

        foreach (Location.Room r in loc.Rooms)
        {
            if (r.PrivacyLevel == Location.Room.PrivacyLevels.PrivateRoom && r.Purpose == Location.Room.Purposes.Storage)
            {
                if (r.Name != "Archives" || r.Name != "Storeroom" || r.Name.EndsWith("fiction"))
                {
                    nonPlayableRooms.Add(r);
                }
            }
        }

        GameManager.Functions.ShuffleList<Location.Room>(ref nonPlayableRooms);

        if (allAffectedSurvivors.Count > 0 && librarian == null)
        {
            // Without a librarian, everyone affected is credited with finding books in a random
            // storage section.
            return allAffectedSurvivors.ToString() + " stumbled on some interesting books in the library's " + nonPlayableRooms[0].Name.ToLower() + " section. ";
        }
        else if (librarian != null)
        {
            // With a librarian, a line is written only if the librarian was among those affected.
            // If the librarian was unaffected, the method returns null even when others were
            // boosted.
            if (allAffectedSurvivors.Count == 1 && allAffectedSurvivors.Contains(librarian))
            {
                return librarian.Name + " used " + librarian.HisHer().ToLower() + " extensive knowledge of the library to find a good book to read. ";
            }
            else if (allAffectedSurvivors.Count > 1 && allAffectedSurvivors.Contains(librarian))
            {
                // The librarian is removed from the collection so the line credits them separately
                // and lists only the others.
                allAffectedSurvivors.Remove(librarian);
                return "Thanks to " + librarian.Name + "'s knowledge of the library, " + allAffectedSurvivors.ToString() + " found some excellent books to read. ";
            }
        }

        return null;
    }

    private static string DoHouseEvent(Location loc)
    {
        // Returning null sends houses to the corpse event fallback.
        return null;
    }

    private static string DoHotelEvent(Location loc)
    {
        // Returning null sends hotels to the corpse event fallback.
        return null;
    }

    /// <summary>
    /// Occasionally lets an uninjured, free survivor treat another survivor's worst untreated
    /// injury using the hospital's records.
    /// </summary>
    public static string DoHospitalEvent(Location loc)
    {
        // Half of all calls end here, before the cooldown counter is touched.
        if (GameManager.Random.NextDouble() > 0.5)
            return null;

        int healCooldown = 12;

        // The cooldown counter lives in the global game state, so it persists between triggers and
        // is shared by every hospital.
        if (!GameState.Globals.ContainsKey("HospitalHealCooldown"))
        {
            GameState.Globals["HospitalHealCooldown"] = 0;
        }

        // Each call that passes the coin flip adds one until the counter reaches 12. The call
        // after that resets it and goes on, so treatment is tried on the 13th passing call. The
        // reset happens even if no patient or doctor is then found.
        if ((int) GameState.Globals["HospitalHealCooldown"] >= healCooldown)
        {
            GameState.Globals["HospitalHealCooldown"] = 0;
        }
        else
        {
            int c = GameState.Globals.GetValue<int>("HospitalHealCooldown");
            GameState.Globals["HospitalHealCooldown"] = c + 1;
            return null;
        }

        // Injured means at least one untreated injury whose name doesn't start with "Amputated".
        // The query is lazy and is re-evaluated wherever it is used.
        IEnumerable<Survivor> injuredSurvivors =
            loc.Survivors.Where(s => s.Injuries.Where(inj => !inj.Treated && !inj.Name.StartsWith("Amputated")).Count() > 0);

        Task treatTask = TaskManager.TaskDatabase["Treat"];

        // Doctors must be uninjured, not resting, and either untasked or on an idle task. They
        // also need Wits of at least 3 or an effectiveness of at least 1 on the Treat task; the
        // highest full Wits is ranked first.
        IOrderedEnumerable<Survivor> candidateDoctors =
            loc.Survivors.Where(s => !injuredSurvivors.Contains(s))
                .Where(s => !s.IsResting && (s.AssignedToTask == null || s.AssignedToTask.IsIdleTask))
                .Where(s => s.Statistics.Wits.Full >= 3 || TaskManager.CalculateSurvivorEffectivenessForTask(treatTask, s) >= 1f).OrderByDescending(s => s.Statistics.Wits.Full);

        if (injuredSurvivors.Count() < 1 || candidateDoctors.Count() < 1)
        {
            return null;
        }

        // The patient is the first injured survivor in collection order. The injury is the first
        // one GetInjuriesOrderedByMagnitude returns when passed true.
        Survivor patient = injuredSurvivors.First();
        Injury injury = patient.GetInjuriesOrderedByMagnitude(true).First();
        Survivor doctor = candidateDoctors.First();

        StringBuilder entryText = new StringBuilder();
        entryText.Append(doctor.Name + " found a report of a patient with a very similar injury to " + patient.Name + ". ");
        entryText.Append(doctor.HeShe() + " was able to replicate the treatment from the notes and attend to ");
        entryText.Append(patient.Name + "'s " + injury.Name.ToLower() + ".");

        // The modifier passed with the treatment is 0.5 by default and 0.25 for minor or serious
        // injuries.
        float survivalModifier = 0.5f;

        if (injury.InjuryMagnitude == Injury.InjuryMagnitudes.Minor || injury.InjuryMagnitude == Injury.InjuryMagnitudes.Serious)
        {
            survivalModifier = 0.25f;
        }

        patient.MagicalTreatInjury(injury, survivalModifier);

        return entryText.ToString();
    }

    private static String DoWarehouseEvent(Location loc)
    {
        // Returning null sends warehouses to the corpse event fallback.
        return null;
    }

    /// <summary>
    /// Survivors with low Acumen may injure themselves or knock shelves over. Each outcome is
    /// gathered into its own group, and both groups are merged into one diary sentence.
    /// </summary>
    public static String DoFactoryEvent(Location loc)
    {
        SurvivorCollection cutSurvivors = new SurvivorCollection();
        SurvivorCollection clumsySurvivors = new SurvivorCollection();

        // Only survivors with full Acumen of 2 or less take part, each with a 1 in 5 chance. The
        // loop runs over a ToList copy of the survivors.
        foreach (Survivor s in loc.Survivors.ToList())
        {
            if (s.Statistics.Acumen.Full <= 2 && GameManager.Random.Next(0, 5) == 0)
            {
                if (GameManager.Random.Next(0,1) == 0 && s.Injuries.Count == 0)
                {
                    // A cut inflicts Lacerations with a cause label naming this event, and only
                    // survivors with no current injuries can be cut.
                    s.Inflict(SurvivorManager.InjuryDatabase["Lacerations"], false, "Event | Factory accident");
                    cutSurvivors.Add(s);
                }
                else
                {
                    // Each clumsy survivor makes a very loud noise at the location, so several
                    // clumsy survivors make several noises.
                    loc.MakeNoise(Loudness.VeryHigh,false);
                    clumsySurvivors.Add(s);
                }
            }
        }

        {
            string entry = null;
            if (cutSurvivors.Count > 0)
            {
                // The pronoun and suffix combine into a reflexive, such as "him" + "self" or
                // "them" + "selves".
                string self = "self";

                if (cutSurvivors.Count > 1)
                {
                    self = "selves";
                }
                entry += cutSurvivors.ToString() + " cut " + cutSurvivors.HimHerThem().ToLower() + self + " on some broken factory equipment";

                // When both groups occurred, the clumsy survivors are appended to the cut sentence
                // instead of getting a sentence of their own.
                if (clumsySurvivors.Count > 0)
                {
                    entry += " but " + cutSurvivors.HeSheThey().ToLower() + " weren't as clumsy as " + clumsySurvivors.ToString() + ", who knocked over a row of shelves, causing a calamity. ";
                }
                else
                {
                    entry += ". ";
                }
            }
            else if (clumsySurvivors.Count > 0)
            {
                entry += entry + clumsySurvivors.ToString() + " clumsily knocked over a row of shelves, causing a calamity. ";
            }
            // Returns null when nobody was cut or clumsy, which lets the corpse event run.
            return entry;
        }
    }

    private static String DoBankEvent(Location loc)
    {
        // Returning null sends banks to the corpse event fallback.
        return null;
    }

    /// <summary>
    /// Gives survivors a chance at a timed grit modifier and improves weaker relationships among
    /// everyone present at the church.
    /// </summary>
    private static String DoChurchEvent(Location loc)
    {
        String spiritualStatKey = "Calmer, resilient and hopeful";

        SurvivorCollection allAffectedSurvivors =
            new SurvivorCollection(); //I couldn't get this to work on the LINQ trigger, so I had to go and do it manually!

        foreach (Survivor survivor in loc.Survivors)
        {
            if (!survivor.Statistics.Grit.Modifiers.ContainsKey(spiritualStatKey) && !allAffectedSurvivors.Contains(survivor) &&
                GameManager.Random.Next(0, 10) == 0)
            {
                //Trigger stat increase.                
                int duration = GameManager.Random.Next(180, 360);
                // Duration is 180 to 359 and the value passed is ceil(base grit × 1.5), so base 5
                // gives ceil(7.5) = 8.
                int change = (int)Math.Ceiling((float)survivor.Statistics.Grit.BaseValue * 1.5f);

                survivor.Statistics.Grit.AddModifier(spiritualStatKey, duration, change);
                allAffectedSurvivors.Add(survivor);
            }
        }


        // Every pair at the location whose relationship score is below 5 gets a small positive
        // experience, whether or not anyone received the grit modifier.
        foreach (SurvivorCollection pair in HelperFunctions.GetAllPairs(loc))
        {
            if (SurvivorManager.Relationships[pair[0], pair[1]].Score < 5f)
            {
                pair.ApplyPositiveExperience(0.2f);
            }
        }

        // Only the grit modifier produces a diary line; relationship gains alone are logged
        // nowhere.
        if (allAffectedSurvivors.Count > 0)
        {
            return allAffectedSurvivors.ToString() + " says the Church is making " + allAffectedSurvivors.HimHerThem().ToLower() +
                   " feel calm and hopeful. ";
        }
        return null;
    }     
}
