/*
 * Sets up and tracks a repair-the-vehicle victory path, with every piece of state kept in
 * GameState.Globals under string keys and read back with casts. SetVehicleVariables must run
 * first: it picks the vehicle, its location, the parts needed, a zeroed progress table, a
 * scavenger with an arrival time and a wanted item, and the repair clue items. The part and
 * progress helpers then change those globals as parts are installed, and SetProgressReportText
 * rebuilds the RepairProgress text after each change. RepairArrival runs once, when the vehicle's
 * location is first reached, and ConfigureRescueItemAndVehiclePhotoForRoadKill must have stored
 * the vehicle photo before it.
 */
using System;
using System.Linq;
using Tortevik;
using Location = Tortevik.LocationManager.Location;
using Item = Tortevik.ItemManager.Item;
using ItemCollection = Tortevik.ItemManager.ItemCollection;
using RescueItem = Tortevik.RescueItemManager.RescueItem;

public class VehicleVictoryHelpers
{
    /// <summary>
    /// Clears each vehicle global to null, then fills them in a fixed order: the vehicle type needs
    /// the starting location, the needed parts need the parts dictionary, and the progress table
    /// needs the needed parts.
    /// </summary>
    public static void SetVehicleVariables()
    {
        // General
        GameState.Globals["VehicleLocation"] = null; // city location
        GameState.Globals["VehicleType"] = null;
        GameState.Globals["VehiclePartsNeededAll"] = null; // all required parts
        GameState.Globals["VehiclePartsNeededNow"] = null; // parts needed to fix the vehicle at this time
        GameState.Globals["VehiclePartsInstallationProgress"] = null;
        GameState.Globals["VehiclePartsAllInGame"] = null; // all parts as per those at game start, for searching purposes
        GameState.Globals["VehicleScavengerLocation"] = null; // city location
        GameState.Globals["VehicleScavengerTime"] = null; // estimated arrival time, eg. 6 hours + 3 days from now
        GameState.Globals["VehicleScavengerItemsNeeded"] = null; // required items for upgrade. enough to make us consider taking this path
        GameState.Globals["VehiclePartsLocations"] = null; // Dictionary of part locations

        // The weighting helper receives a one-element list holding only the starting location, so
        // that location is the one returned.
        Location starting_loc = HelperFunctions.GetLocationsWeightedForVehiclesAndParts(new System.Collections.Generic.List<Location>() { GameState.Locations.StartingLocation }).GetRandomElementViaScoreProbability();
        string vehicle_type = null;
        // Hospitals, stores, police stations and warehouses map to a fitting vehicle, and any
        // other location type falls back to the default array.
        var vehicles_by_type = new System.Collections.Generic.Dictionary<LocationManager.LocationTypes, string[]>()
        {
            { LocationManager.LocationTypes.Hospital, new string[] { "Ambulance" } }
            , { LocationManager.LocationTypes.Store, new string[] { "Van" } }
            , { LocationManager.LocationTypes.PoliceStation, new string[] { "Police car" } }
            , { LocationManager.LocationTypes.Warehouse, new string[] { "Truck" } }
        };
        var vehicles_by_type_default = new string[] { "Pickup truck", "Station wagon" };
        if (vehicles_by_type.ContainsKey(starting_loc.LocationType))
        {
            vehicle_type = vehicles_by_type[starting_loc.LocationType].ElementAt(GameManager.Random.Next(0, vehicles_by_type[starting_loc.LocationType].Length - 1));
        }
        else
        {
            vehicle_type = vehicles_by_type_default.ElementAt(GameManager.Random.Next(0, vehicles_by_type_default.Length - 1));
        }
        GameState.Globals["VehicleLocation"] = RescueVariables.VehicleLocation;
        if (GameState.Globals["VehicleLocation"] == null)
        {
            GameState.Globals["VehicleLocation"] = starting_loc;
        }
        GameState.Globals["VehicleType"] = vehicle_type;
        // Gives a dictionary from part name to the location holding that part; the part name lists
        // below are built from its keys.
        GameState.Globals["VehiclePartsLocations"] = LocationCustomiser.AddVehicleParts(RescueVariables.VehicleLocation);

        // Part helpers
        {
            var part_names = ((System.Collections.Generic.Dictionary<string, LocationManager.Location>)GameState.Globals["VehiclePartsLocations"]).Keys.ToList();
            // Keeps a shuffled copy of every part name in play, which is kept apart from the
            // needed lists.
            GameState.Globals["VehiclePartsAllInGame"] = part_names.Shuffled().ToList();
        }
        // Take(5) yields fewer names when fewer than five parts exist, so the needed lists can be
        // shorter than five.
        var needed_parts = ((System.Collections.Generic.Dictionary<string, LocationManager.Location>)GameState.Globals["VehiclePartsLocations"]).Keys.ToList().Shuffled<string>().Take(5);
        // Each ToList builds a separate list, so removing installed parts from the "now" list
        // leaves this full list unchanged.
        GameState.Globals["VehiclePartsNeededAll"] = needed_parts.Take(5).ToList(); // we need ALL of these to complete. let's go!
        GameState.Globals["VehiclePartsNeededNow"] = needed_parts.Take(5).ToList(); // we need ALL of these to complete. let's go!
        // reset progress
        {
            // Every needed part starts at 0; progress runs up to 100, the value
            // VehicleFullyRepaired checks for.
            var part_progress = new System.Collections.Generic.Dictionary<string, int>();
            foreach (string s in ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededAll"]))
            {
                part_progress.Add(s, 0);
            }
            GameState.Globals["VehiclePartsInstallationProgress"] = part_progress;
        }

        // The scavenger
        {
            // The scavenger goes to a random accessible location other than the vehicle's, so the
            // two never share a place.
            var scavenger_locs = GameState.Locations.AllLocations.GetAccessible().ToList();
            if (scavenger_locs.Contains((LocationManager.Location)GameState.Globals["VehicleLocation"]))
            {
                scavenger_locs.Remove((LocationManager.Location)GameState.Globals["VehicleLocation"]);
            }
            GameState.Globals["VehicleScavengerLocation"] = scavenger_locs.Random();
        }
        // The arrival is the current game time plus a random number of days and then hours, for
        // example now + 4 days + 5 hours.
        DateTime arrival_time = GameState.Time.Now;
        {
            int days = GameManager.Random.Next(3, 6);
            int hours = GameManager.Random.Next(2, 8);
            arrival_time = arrival_time.AddDays(days);
            arrival_time = arrival_time.AddHours(hours);
            GameState.Globals["VehicleScavengerTime"] = arrival_time;
            // Change required supplies...
            {
                // Each entry holds the lower and upper bounds passed to Random.Next when drawing
                // the amount of that item the scavenger wants.
                var needed_item_amounts = new System.Collections.Generic.Dictionary<string, int[]>()
                {
                    { "meals", new int[] { 8, 12 } }
                    , { "firearms", new int[] { 3, 8 } }
                    , { "medical supplies", new int[] { 10, 20 } }
                };
                string needed_item = needed_item_amounts.Keys.ElementAt(GameManager.Random.Next(0, needed_item_amounts.Keys.Count - 1));
                int needed_item_n = GameManager.Random.Next(needed_item_amounts[needed_item][0], needed_item_amounts[needed_item][1]);
                // pass it through
                GameState.Globals["VehicleScavengerItemsNeeded"] = new System.Collections.Generic.Dictionary<string, int>() { { needed_item, needed_item_n } };
                // Places the three repair clue items and stores the map from location to rescue
                // item that OutputVehicleVictoryStatus lists.
                GameState.Globals["RescueLocationDictionary"] = RescueItemHelpers.DistributeRescueItems(
                    "repair"
                    , new System.Collections.Generic.List<string>() { "RepairNote", "RepairProgress", "RepairVehiclePhoto" }
                );
            }
        }
    }

    /// <summary>
    /// Writes every vehicle global to the debugger; it casts each one without null checks, so it
    /// needs SetVehicleVariables to have run.
    /// </summary>
    public static void OutputVehicleVictoryStatus()
    {
        var debug_output = new DebugHelper("Vehicle victory status", 30);
        debug_output.Add("Vehicle location", ((LocationManager.Location)GameState.Globals["VehicleLocation"]).GetNameAndAddress());
        debug_output.Add("Vehicle type", (string)GameState.Globals["VehicleType"]);
        debug_output.Add("All parts needed", ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededAll"]).GetStringSeq());
        debug_output.Add("Parts needed now", ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"]).GetStringSeq());
        foreach (var kvp in (System.Collections.Generic.Dictionary<string, LocationManager.Location>) GameState.Globals["VehiclePartsLocations"])
        {
            debug_output.Add("Part location: " + kvp.Key, kvp.Value.GetNameAndAddress());
        }
        foreach (var kvp in (System.Collections.Generic.Dictionary<string, int>) GameState.Globals["VehiclePartsInstallationProgress"])
        {
            debug_output.Add("Part progress: " + kvp.Key, kvp.Value);
        }
        debug_output.Add("Scavenger location: ", ((LocationManager.Location)GameState.Globals["VehicleScavengerLocation"]).GetNameAndAddress());
        debug_output.Add("Scavenger arrival: ", ((DateTime)GameState.Globals["VehicleScavengerTime"]).ToString());
        foreach (var kvp in (System.Collections.Generic.Dictionary<string, int>) GameState.Globals["VehicleScavengerItemsNeeded"])
        {
            debug_output.Add("Scavenger wants: " + kvp.Key, kvp.Value);
        }
        foreach (var kvp in (System.Collections.Generic.Dictionary<LocationManager.Location, RescueItem>) GameState.Globals["RescueLocationDictionary"])
        {
            debug_output.Add("Clue: " + kvp.Value.Name, kvp.Key.GetNameAndAddress());
        }
        debug_output.OutputToDebugger();
    }

    /// <summary>
    /// Builds one lowercase phrase for each wanted item, the amount passed through Utility.ToWord
    /// followed by the item name, and joins the phrases with GetStringSeq.
    /// </summary>
    public static string GetWhatScavengersWantAsString()
    {
        var content = new System.Collections.Generic.List<string>();
        foreach (System.Collections.Generic.KeyValuePair<string, int> kvp in (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehicleScavengerItemsNeeded"])
        {
            content.Add(Utility.ToWord(kvp.Value).ToLower() + " " + kvp.Key.ToLower());
        }
        return content.GetStringSeq();
    }

    /// <summary>
    /// Gives a shorter display name for the three part names listed, for example "Set of spark
    /// plugs" becomes "Spark plugs"; any other name is returned as it is.
    /// </summary>
    public static string GetAltPartName(string part_name)
    {
        var translations = new System.Collections.Generic.Dictionary<string, string>()
        {
            { "Set of spark plugs", "Spark plugs" }
            , { "Set of ignition leads", "Ignition leads" }
            , { "Container of brake fluid", "Brake fluid" }
        };
        if (translations.ContainsKey(part_name))
        {
            return translations[part_name];
        }
        return part_name;
    }

    public static void FinishPartReplacement(Item part)
    {
        FinishPartReplacement(part.Name);
    }

    /// <summary>
    /// Removes the part from the "now" list in place, so the "all" list and the progress table keep
    /// it. A name that is not in the list leaves the list unchanged.
    /// </summary>
    public static void FinishPartReplacement(string part_name)
    {
        System.Collections.Generic.List<string> gs = (System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"];
        gs.Remove(part_name);

        // Oddness in debugger. Refreshes & shows a list with an empty string
        if (gs.Count == 0)
        {
            gs = new System.Collections.Generic.List<string>();
        }
        GameState.Globals["VehiclePartsNeededNow"] = gs;
    }

    public static int PartProgress(Item part) {
        return PartProgress(part.Name);
    }

    public static int PartProgress(Item part, int increment) {
        return PartProgress(part.Name, increment);
    }

    /// <summary>
    /// Reads the stored percentage. The dictionary indexer throws for a name that was not among the
    /// needed parts at setup.
    /// </summary>
    public static int PartProgress(string part_name)
    {
        var gs = (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"];
        return gs[part_name];
    }

    /// <summary>
    /// Adds the increment to the stored value and rebuilds the report, for example 50 + 25 gives
    /// 75. No clamping is done, so values can go past 100 or below 0.
    /// </summary>
    public static int PartProgress(string part_name, int increment)
    {
        var gs = (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"];
        gs[part_name] += increment;
        SetProgressReportText(false); // oldschool
        return gs[part_name];
    }

    /// <summary>
    /// Sets the part back to 0 and rewrites the RepairProgress text so the report shows the reset.
    /// </summary>
    public static void ResetPartProgress(string part_name)
    {
        var gs = (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"];
        gs[part_name] = 0;
        SetProgressReportText(false); // oldschool
    }

    public static void ResetPartProgress(Item part)
    {
        ResetPartProgress(part.Name);
    }

    /// <summary>
    /// Lists each part under "Repairs" as its display name and percentage, such as "Brake fluid
    /// (40%)". Passing true only returns the text and leaves the RepairProgress item untouched.
    /// </summary>
    public static string SetProgressReportText(bool initialise = false)
    {
        EntryBuilder report = new EntryBuilder();
        report.AddString("There's " + HelperFunctions.AorAnWithString(GetVehicleName()).ToLower() + " at the " + GetVehicleLocation().GetNameAndAddress(true) + ". With the right parts, we can fix it up and drive out of town. ");
        string installation_progress = "Repairs\n--------\n";
        foreach (var kvp in (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"])
        {
            installation_progress += VehicleVictoryHelpers.GetAltPartName(kvp.Key) + " (" + kvp.Value.ToString() + "%)\n";
        }
        report.AddString(installation_progress);
        var report_str = report.GetCompleteEntryAsString();
        if (initialise == false)
        {
            RescueItemManager.RescueItemDatabase["RepairProgress"].Text = report_str;
        }
        return report_str;
    }

    /// <summary>
    /// True only when the given location is the one stored in VehicleLocation, compared with ==.
    /// </summary>
    public static bool VehicleAtLocation(Location loc) {
        return loc == (Location)GameState.Globals["VehicleLocation"];
    }

    public static string GetVehicleName() {
        return (string)GameState.Globals["VehicleType"];
    }

    public static Location GetVehicleLocation() {
        return (Location)GameState.Globals["VehicleLocation"];
    }

    /// <summary>
    /// Without alt names this returns the live global list, so a caller that changes it changes
    /// game state. With alt names it returns a new list.
    /// </summary>
    public static System.Collections.Generic.List<string> GetNeededPartNames(bool use_alt_names = false) {
        var part_names = (System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"];
        if (use_alt_names) {
            var part_names_alt = new System.Collections.Generic.List<string>();
            foreach (var part_name in part_names) {
                part_names_alt.Add(VehicleVictoryHelpers.GetAltPartName(part_name));
            }
            return part_names_alt;
        }
        return part_names;
    }

    /// <summary>
    /// Returns the obvious-visibility items at the location whose names are still needed, for
    /// example a visible "Brake fluid" item while that part is still in the "now" list. Hidden
    /// items are not included.
    /// </summary>
    public static ItemCollection RequiredVehiclePartsAtLocation(Location loc)
    {
        // If all incorporated, this should not be called anyway
        if ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"] == null || ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"]).Count == 0)
        {
            return new ItemManager.ItemCollection();
        }
        // Distinct drops repeated item entries before the collection is built.
        return new ItemCollection(loc.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious)
            .Where(item => ((System.Collections.Generic.List<string>)GameState.Globals["VehiclePartsNeededNow"]).Contains(item.Name)).Distinct().ToList());
    }

    /// <summary>
    /// Creates the vehicle photo texture once. If a photo is already stored, nothing is done.
    /// </summary>
    public static void ConfigureRescueItemAndVehiclePhotoForRoadKill()
    {
        // Adds both keys with null values first, so the reads below and the check in RepairArrival
        // find the keys present.
        if (!GameState.Globals.ContainsKey("RealVehiclePhoto"))
        {
            GameState.Globals["RealVehiclePhoto"] = null;
        }
        if (!GameState.Globals.ContainsKey("RealVehiclePhotoBackingAsset"))
        {
            GameState.Globals["RealVehiclePhotoBackingAsset"] = null;
        }
        var real_vehicle_photo = GameState.Globals["RealVehiclePhoto"];
        var real_vehicle_photo_backing_asset = GameState.Globals["RealVehiclePhotoBackingAsset"];
        if (real_vehicle_photo != null)
        {
            return;
        }
        var images_by_type = new System.Collections.Generic.Dictionary<string, string>()
        {
            { "Ambulance", "ri_car_ambulance.jpg" }
            , { "Van", "ri_car_van.jpg" }
            , { "Truck", "ri_car_truck.jpg" }
            , { "Station wagon", "ri_car_stationwagon.jpg" }
            , { "Police car", "ri_car_police.jpg" }
            , { "Pickup truck", "ri_car_pickuptruck.jpg" }
        };
        // The vehicle type must be one of the six keys above, or the dictionary indexer throws.
        var asset_key = images_by_type[VehicleVictoryHelpers.GetVehicleName()];
        var texture = InterfaceManager.TextureAssets[asset_key];
        var texture_plus = InterfaceManager.CreatePhotoTexture(texture);
        GameState.Globals["RealVehiclePhoto"] = texture_plus;
        // The asset key is stored as well, so RepairArrival can look up the original texture again
        // later.
        GameState.Globals["RealVehiclePhotoBackingAsset"] = asset_key;
    }

    /// <summary>
    /// Runs only at the vehicle's own location, before that location has been investigated or
    /// entered, and only when a vehicle photo is stored. It then moves the photo onto the
    /// RepairVehiclePhoto item and discovers both repair items.
    /// </summary>
    public static void RepairArrival(Tortevik.LocationManager.Location loc, Tortevik.SurvivorManager.SurvivorCollection s_s, Tortevik.ItemManager.ItemCollection itemPool)
    {
        // Exit if not the correct place, out dated or already entered
        var vehicle_loc = (LocationManager.Location)GameState.Globals["VehicleLocation"];
        if (loc != vehicle_loc)
        {
            return;
        }
        if (vehicle_loc.DiscoveryState == LocationManager.DiscoveryStates.Investigated || vehicle_loc.Entered)
        {
            return;
        }
        // A safety?
        if (GameState.Globals.ContainsKey("RealVehiclePhoto") && GameState.Globals["RealVehiclePhoto"] == null)
        {
            return;
        }
        RescueItem repair_position = RescueItemManager.RescueItemDatabase["RepairProgress"];
        string s_s_disco_msg = null;
        s_s_disco_msg = s_s.NameOrCoupleOrWe() +
            " found " + HelperFunctions.AorAnWithString(VehicleVictoryHelpers.GetVehicleName()).ToLower() +
            " at the " + loc.Name.ToLower() +
            ". If we have the right parts, we can repair it and leave this place. ";
        var images_to_assets = new System.Collections.Generic.Dictionary<string, string>()
        {
            { "Ambulance", "ri_car_ambulance.jpg" }
            , { "Van", "ri_car_van.jpg" }
            , { "Truck", "ri_car_truck.jpg" }
            , { "Station wagon", "ri_car_stationwagon.jpg" }
            , { "Police car", "ri_car_police.jpg" }
            , { "Pickup truck", "ri_car_pickuptruck.jpg" }
        };
        var asset_bg = (string)GameState.Globals["RealVehiclePhotoBackingAsset"];
        RescueItem repair_photo = RescueItemManager.RescueItemDatabase["RepairVehiclePhoto"];
        var current_photo = (DX9Renderer.TexturePlus)GameState.Globals["RealVehiclePhoto"];
        // The copy must be made before the Dispose below, because the source texture is gone
        // afterwards.
        var copied_photo = DX9Renderer.SlowCopyTexture(current_photo); // Can not be saved/loaded if we pass a reference to both
        // The global is cleared before the texture is disposed, so no disposed texture stays in
        // state.
        GameState.Globals["RealVehiclePhoto"] = null;
        current_photo.Dispose();
        // OriginalTexture is set to the untouched asset, while the display textures all share the
        // single copy.
        repair_photo.OriginalTexture = InterfaceManager.TextureAssets[asset_bg];
        repair_photo.Texture = copied_photo;
        repair_photo.NormalTexture = copied_photo;
        repair_photo.UIWidget.Texture = copied_photo;
        var vehicle_type = VehicleVictoryHelpers.GetVehicleName();
        s_s_disco_msg = s_s.NameOrCoupleOrWe() + " found " + HelperFunctions.AorAnWithString(vehicle_type).ToLower() + " at the " + loc.Name.ToLower() + ". If we have the right parts, we can repair it and leave this place. ";
        GameState.Globals["VehicleType"] = vehicle_type; // this appears in the journey progress view
        // The first call writes the found-vehicle message to the diary; the photo is discovered
        // with a null message.
        RescueItemHelpers.DiscoverItemAndAddDiaryEntry(s_s_disco_msg, repair_position, loc);
        RescueItemHelpers.DiscoverItemAndAddDiaryEntry(null, repair_photo, loc);
    }

    /// <summary>
    /// Returns false as soon as any part is below 100, so {A: 100, B: 75} gives false. An empty
    /// progress table gives true.
    /// </summary>
    public static bool VehicleFullyRepaired()
    {
        var part_progress = (System.Collections.Generic.Dictionary<string, int>)GameState.Globals["VehiclePartsInstallationProgress"];
        foreach (var kvp in part_progress)
        {
            if (kvp.Value < 100)
            {
                return false;
            }
        }
        return true;
    }

}
