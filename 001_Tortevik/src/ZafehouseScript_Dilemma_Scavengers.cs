/*
 * Runs the Scavengers dilemma in Repair mode. It fires on the date stored in the globals, when
 * survivors are at the stored location, and offers either to send the group away or to trade the
 * demanded goods for the hiding place of a needed vehicle part. The static fields carry state
 * between calls. Conditions sets d_location, LongDescription sets has_items_for_scavengers and
 * initialises the tracker, and the answer labels and click handlers read those values, so
 * Initialise, Conditions and LongDescription must run before them. A trade destroys the demanded
 * visible items at the location, hides a fresh copy of the chosen part in another weighted-random
 * location, and records the choice in the tracker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;

public class ZafehouseScript_Dilemma_Scavengers
{

    /// <summary>
    /// Location where the dilemma takes place. Conditions sets it, and LongDescription falls back
    /// to the starting location if it is still null.
    /// </summary>
    static private LocationManager.Location d_location = null;

    /// <summary>
    /// Result of the most recent CheckItemsNeeded call. Answer labels and click text read it, so it
    /// reflects whichever check ran last.
    /// </summary>
    static private bool has_items_for_scavengers = false;

    /// <summary>
    /// Fetched in Initialise using the dilemma's short description. LongDescription and every click
    /// handler use it, so Initialise must run first.
    /// </summary>
    static private DilemmaTracker tracker;

    /// <summary>
    /// The only game mode in which Conditions can return true.
    /// </summary>
    static private List<GameManager.GameModes> gameModes = new List<Tortevik.GameManager.GameModes>() { GameManager.GameModes.Repair };
    public static void OutputDilemmaStatus()
    {
        var eb = new EntryBuilder(null);
        eb.AddString("--- Scavenger Status ---");
        eb.WriteToDebugger();
    }


    /// <summary>
    /// Returns the tags of the answers this dilemma offers, in display order, and sets the photo
    /// shown with it.
    /// </summary>
    public static List<string> Dilemma_Scavengers_Initialise(ref EventsManager.Dilemma _d)
    {
        tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);
        var answerTags = new List<string>();
        answerTags.Add("ScavengersAnswer");
        answerTags.Add("ScavengersAnswer2");
        answerTags.Add("ScavengersAnswer3");
        answerTags.Add("ScavengersAnswer4");
        answerTags.Add("ScavengersAnswer5");
        answerTags.Add("ScavengersAnswer6");
        answerTags.Add("ScavengersAnswer7");
        answerTags.Add("ScavengersAnswer8");
        answerTags.Add("ScavengersAnswer9");
        answerTags.Add("ScavengersAnswer10");

        _d.PhotoTexture = InterfaceManager.TextureAssets["scavengers_1_parts.jpg"];

        return answerTags;
    }

    /// <summary>
    /// Returns true only in Repair mode, when both scavenger globals are present and non-null, the
    /// stored location has at least one survivor, and today equals the stored date. Any exception,
    /// such as an invalid cast of a global, is caught and treated as false.
    /// </summary>
    public static bool Dilemma_Scavengers_Conditions(ref EventsManager.Dilemma _d)
    {
        try
        {
            // can't happen with 1 survivor
            if (!gameModes.Contains(GameState.GameMode))
            {
                return false;
            }

            // A key that is missing and a key stored as null both reject the dilemma.
            if (!GameState.Globals.ContainsKey("VehicleScavengerLocation") || GameState.Globals.ContainsKey("VehicleScavengerLocation") && GameState.Globals["VehicleScavengerLocation"] == null)
            {
                return false;
            }

            if (!GameState.Globals.ContainsKey("VehicleScavengerTime") || GameState.Globals.ContainsKey("VehicleScavengerTime") && GameState.Globals["VehicleScavengerTime"] == null)
            {
                return false;
            }

            // Resetting first means a rejection at the survivor check leaves d_location null
            // instead of keeping a stale location.
            d_location = _d.Location = null;
            if (((LocationManager.Location)GameState.Globals["VehicleScavengerLocation"]).Survivors.Count > 0)
            {
                d_location = _d.Location = (LocationManager.Location)GameState.Globals["VehicleScavengerLocation"];
            }
            else
            {
                return false;
            }

            // can only arrive on the day the plans are finished
            if (Tortevik.GameManager.CurrentDate != (DateTime)GameState.Globals["VehicleScavengerTime"])
            {
                return false;
            }

            return true;
        }
        catch
        {
            return false;
        }
    }

    public static string Dilemma_Scavengers_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Scavengers";
    }
    public static string Dilemma_Scavengers_LongDescription(ref EventsManager.Dilemma _d)
    {
        if (d_location == null)
        {
            d_location = Tortevik.GameState.Locations.StartingLocation;
            _d.Location = d_location;

        }
        string theString = null;

        var wanted = VehicleVictoryHelpers.GetWhatScavengersWantAsString();

        theString += "A group calling themselves the Scavengers is outside the " + d_location.Name.ToLower()
            + ". They know we're looking for some engine parts and have offered to give us a clue. \n\n"
            + "They want " + wanted + " in exchange for the information. ";

        // Passing false only checks the stock; nothing is destroyed until a trade is clicked.
        CheckItemsNeeded(d_location, false);

        if (has_items_for_scavengers)
        {
            theString += "\n\nWe have what they want.";
        }
        else
        {
            theString += "\n\nWe don't have what they want.";
        }
        // The tracker is initialised here, so this must run before any click handler stores a
        // choice.
        tracker.Initialise(d_location);
        return theString;

    }

    public static string Dilemma_Scavengers_OnClick(ref EventsManager.Dilemma _d)
    {
        return null;
    }


    public static string Dilemma_ScavengersAnswer_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Send them away. ";
    }

    /// <summary>
    /// Writes the intro and outcome to the diary, then records the dilemma's short description as
    /// the choice, unlike the trade answers, which record "Part".
    /// </summary>
    public static string Dilemma_ScavengersAnswer_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));

        string theString = null;

        if (!has_items_for_scavengers)
        {
            theString += "We didn't have what they wanted so we had no choice but to send them away. ";
        }
        else
        {
            theString += "We had what they wanted, but we sent them away anyway. ";
        }

        eb.AddString(theString);
        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice(_d.ShortDescription);
        return null;
    }

    public static string Dilemma_ScavengersAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
    {
        // Returns null instead of a label when the goods are missing. Answers 2 to 6 read indexes
        // 0 to 4 of VehiclePartsNeededAll, so the list needs at least five entries while those
        // labels are shown.
        if (!has_items_for_scavengers) return null;
        return "Ask for " + VehicleVictoryHelpers.GetAltPartName(((List<string>)GameState.Globals["VehiclePartsNeededAll"])[0]).ToLower();
    }

    /// <summary>
    /// Uses the same index as its label, so the part offered is the part hidden.
    /// </summary>
    public static string Dilemma_ScavengersAnswer2_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));
        var item_name = ((List<string>)GameState.Globals["VehiclePartsNeededAll"])[0];
        eb.AddString(DoExchangeAndGetResult(ref _d, item_name));

        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice("Part");
        return null;
    }

    public static string Dilemma_ScavengersAnswer3_ShortDescription(ref EventsManager.Dilemma _d)
    {
        if (!has_items_for_scavengers) return null;
        return "Ask for " + VehicleVictoryHelpers.GetAltPartName(((List<string>)GameState.Globals["VehiclePartsNeededAll"])[1]).ToLower();
    }

    public static string Dilemma_ScavengersAnswer3_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));
        var item_name = ((List<string>)GameState.Globals["VehiclePartsNeededAll"])[1];
        eb.AddString(DoExchangeAndGetResult(ref _d, item_name));

        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice("Part");
        return null;
    }

    public static string Dilemma_ScavengersAnswer4_ShortDescription(ref EventsManager.Dilemma _d)
    {
        if (!has_items_for_scavengers) return null;
        return "Ask for " + VehicleVictoryHelpers.GetAltPartName(((List<string>)GameState.Globals["VehiclePartsNeededAll"])[2]).ToLower();
    }

    public static string Dilemma_ScavengersAnswer4_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));
        var item_name = ((List<string>)GameState.Globals["VehiclePartsNeededAll"])[2];
        eb.AddString(DoExchangeAndGetResult(ref _d, item_name));

        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice("Part");
        return null;
    }


    public static string Dilemma_ScavengersAnswer5_ShortDescription(ref EventsManager.Dilemma _d)
    {
        if (!has_items_for_scavengers) return null;
        return "Ask for " + VehicleVictoryHelpers.GetAltPartName(((List<string>)GameState.Globals["VehiclePartsNeededAll"])[3]).ToLower();
    }

    public static string Dilemma_ScavengersAnswer5_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));
        var item_name = ((List<string>)GameState.Globals["VehiclePartsNeededAll"])[3];
        eb.AddString(DoExchangeAndGetResult(ref _d, item_name));
        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice("Part");
        return null;
    }

    public static string Dilemma_ScavengersAnswer6_ShortDescription(ref EventsManager.Dilemma _d)
    {
        if (!has_items_for_scavengers) return null;
        return "Ask for " + VehicleVictoryHelpers.GetAltPartName(((List<string>)GameState.Globals["VehiclePartsNeededAll"])[4]).ToLower();
    }

    public static string Dilemma_ScavengersAnswer6_OnClick(ref EventsManager.Dilemma _d)
    {
        var eb = new EntryBuilder(d_location);
        eb.AddString(GetResolutionIntro(ref _d));
        var item_name = ((List<string>)GameState.Globals["VehiclePartsNeededAll"])[4];
        eb.AddString(DoExchangeAndGetResult(ref _d, item_name));
        eb.WriteToDiary(DiaryManager.DiaryEntry.DiaryEntryPriorities.None);
        tracker.StoreChoice("Part");
        return null;
    }

    /// <summary>
    /// Past-tense version of the LongDescription text, used as the first paragraph of each diary
    /// entry.
    /// </summary>
    public static string GetResolutionIntro(ref EventsManager.Dilemma _d)
    {
        string theString = null;
        var wanted = VehicleVictoryHelpers.GetWhatScavengersWantAsString();
        theString += "A group calling themselves the Scavengers arrived at the " + d_location.Name.ToLower()
            + ". They knew we were looking for some engine parts and offered to give us a clue. \n\n"
            + "They wanted " + wanted + " in exchange for the information. ";
        return theString;
    }

    /// <summary>
    /// Re-runs the check with destruction on, which also recomputes has_items_for_scavengers, and
    /// then hides the part whatever that recheck finds. The article before the part name comes from
    /// AorAnWithString.
    /// </summary>
    public static string DoExchangeAndGetResult(ref EventsManager.Dilemma _d, string item_name)
    {
        CheckItemsNeeded(d_location, true);
        var locs = HideItemInTown(ref _d, item_name);

        return "We gave them what they wanted. They said there was " + HelperFunctions.AorAnWithString(item_name).ToLower() + " hidden in the " + locs.GetNameAndAddress(true) + ". ";
    }

    /// <summary>
    /// Clones the named item from the item database, then picks a location other than d_location
    /// using weighted random selection. The item is made Hidden after it is added, so it does not
    /// start out visible to survivors.
    /// </summary>
    public static LocationManager.Location HideItemInTown(ref EventsManager.Dilemma _d, string item_name)
    {
        var target_item = ItemManager.ItemDatabase.GetItemWithName(item_name).Clone(true);

        LocationManager.Location target_loc;

        List<LocationManager.Location> exclude = new List<LocationManager.Location>();

        exclude.Add(d_location);

        target_loc = HelperFunctions.GetLocationsWeightedForVehiclesAndParts(exclude).GetRandomElementViaScoreProbability();

        // hide item in location
        target_loc.AddItem(target_item);
        target_item.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden;

        return target_loc;
    }

    /// <summary>
    /// Reads the required counts, keyed by category name, from the VehicleScavengerItemsNeeded
    /// global, and considers only Obvious items at loc. "meals" means non-special Food items of
    /// food type Meal, "firearms" means weapons that are not melee, and "medical supplies" means
    /// Medicine. A category name with no case here matches nothing, so it fails unless its required
    /// count is zero or less.
    /// </summary>
    public static void CheckItemsNeeded(LocationManager.Location loc, bool destroy_items = false)
    {

        // get collection of all items in location that are visible
        var items = loc.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);

        // Starts as true, and any single category that falls short sets it false. The loop does
        // not stop early, so with destroy_items set, categories that are satisfied still lose
        // their items even when another category fails.
        has_items_for_scavengers = true;
        foreach (KeyValuePair<string, int> kv in (Dictionary<string, int>)GameState.Globals["VehicleScavengerItemsNeeded"])
        {
            List<ItemManager.Item> items_to_take = new List<ItemManager.Item>();
            switch (kv.Key)
            {
                case "meals":
                    ItemManager.Item.GameItemTypes meal_type = Tortevik.ItemManager.Item.GameItemTypes.Food;
                    foreach (var i in items)
                    {
                        if (i.PrimaryItemType == meal_type && !i.IsSpecial && i.GetProperty<ItemManager.Item.FoodProperties>().FoodType == Tortevik.ItemManager.Item.FoodProperties.FoodTypes.Meal)
                        {
                            items_to_take.Add(i);
                        }
                    }
                    break;

                case "firearms":

                    // get collection of all firearms
                    ItemManager.Item.GameItemTypes weapon_type = Tortevik.ItemManager.Item.GameItemTypes.Weapon;
                    foreach (var i in items)
                    {
                        if (i.PrimaryItemType == weapon_type && !i.GetProperty<ItemManager.Item.WeaponProperties>().IsMelee)
                        {
                            items_to_take.Add(i);
                        }
                    }
                    break;

                case "medical supplies":
                    ItemManager.Item.GameItemTypes med_type = Tortevik.ItemManager.Item.GameItemTypes.Medicine;

                    foreach (var i in items)
                    {
                        if (i.PrimaryItemType == med_type)
                        {
                            items_to_take.Add(i);
                        }
                    }
                    break;
            }


            // For example, needing 3 meals when 5 visible meals are present passes. With
            // destruction on, Shuffled picks a random 3 of the 5 to destroy.
            if (items_to_take.Count < kv.Value)
            {
                has_items_for_scavengers = false;
            }
            else
            {
                if (destroy_items)
                {
                    items_to_take.Shuffled().Take(kv.Value).ToList().ForEach(i => i.Destroy());
                }
            }
        }
    }



}
