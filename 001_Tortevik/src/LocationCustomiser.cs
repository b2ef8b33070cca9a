/*
 * Seeds and rebalances the game world once locations exist. It adds fixed stock to named rooms of
 * some location types, strips certain weapons from others, scales zombie numbers, places vehicle
 * parts, and scales medicine, food and ammunition. All methods are static and change
 * GameState.Locations and its rooms in place. The zombie and resource methods take a factor
 * argument, but a GameOptions value of "low", "medium" or "high" replaces it with a fixed number.
 * The resource methods count totals before and after through GetResourceCount and log both.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;
using static Tortevik.ZombieManager;
using static Tortevik.DebugManager;
using static Tortevik.GameManager;

public class LocationCustomiser
{
    #region Location customisation
    /// <summary>
    /// Walks every non-null location, builds a room-name to item-name to count table for its type,
    /// then hands the table to AddItemsToLocation. A null filter means all types. An empty filter
    /// matches no location, since its Count must be above zero. Types without a table (Hotel,
    /// School and the weapon-stripping cases) leave loc_items null, and AddItemsToLocation treats
    /// that as nothing to add.
    /// </summary>
    public static void CustomiseLocations(List<LocationTypes> loc_types_filter = null)
    {
        foreach (Location loc in GameState.Locations.AllLocations)
        {
    	    if (loc != null)
    	    {
                if (loc_types_filter == null || (loc_types_filter.Count > 0 && loc_types_filter.Contains(loc.LocationType)))
                {
					Dictionary<String, Dictionary<String, int>> loc_items = null;
                	
                    switch (loc.LocationType)
                    {
						#region Tavern
                        case LocationTypes.Bar:

                            // Random.Next has an exclusive upper bound, so Next(2, 6) yields 2 to
                            // 5 cues and Next(1, 3) yields 1 or 2 tables. Outer keys must equal
                            // room names exactly to be placed.
                            loc_items = new Dictionary<String, Dictionary<String, int>>() 
							{ 	
                        		{"Main bar", new Dictionary<String, int>()
                            		{ 	  
                                		  { "Pool cue", GameManager.Random.Next(2, 6) }
                                		, { "Pool table", GameManager.Random.Next(1, 3) }
                            		} 
                        		}
                        		,{"Cellar", new Dictionary<String, int>()
                            		{ 	  
                                		  { "Beer keg", GameManager.Random.Next(4, 8) }
                                		, { "Bottle of spirits", GameManager.Random.Next(2, 20) }
                            		} 
                        		}
                    		};

                            break;
                        #endregion
                        
                        #region CoffeeShop
                        case LocationTypes.Diner:

                            loc_items = new Dictionary<String, Dictionary<String, int>>() 
							{ 	
                        		{"Dining area", new Dictionary<String, int>()
                            		{ 	  
                                		  { "Coffee pot", GameManager.Random.Next(2, 6) }
                            		} 
                        		}
                    		};
                            break;
                        #endregion
                        
                        #region Church
                        case LocationTypes.Church:

                            loc_items = new Dictionary<String, Dictionary<String, int>>() 
							{ 	
                            	{"Main hall", new Dictionary<String, int>()
                                	{ 	
                                    	{ "Pew", GameManager.Random.Next(8, 16) }
                                	} 
                            	}
                    		};

                            break;
                        #endregion
                        
                        #region PoliceSub
                        case LocationTypes.Compound:
                        
                        	// Keeps weapons whose tool properties give a positive
                        	// RangedProtectionBonus or ExerciseBonus. The null-conditional makes
                        	// an item without ToolProperties compare as null, which is not greater
                        	// than zero, so that item is kept.
                        	var guns = loc.GetAllItems()
                        		.Where(item => 
                        			item.ItemTypes.Contains(Item.GameItemTypes.Weapon)
                        			&& (
										item.GetProperty<Item.ToolProperties>()?.RangedProtectionBonus.Value > 0
										|| item.GetProperty<Item.ToolProperties>()?.ExerciseBonus.Value > 0
									));
									
							// ToList materialises the matches first, so no item is destroyed while
							// the lazy query is still reading the location's items.
							guns.ToList().ForEach(item => item.Destroy());
							
                            break;
                        #endregion
                        #region PoliceStn
                        case LocationTypes.PoliceStation:
                        
                        	var guns_and_things = loc.GetAllItems()
                        		.Where(item => 
                        			item.ItemTypes.Contains(Item.GameItemTypes.Weapon)
									&& (
										item.GetProperty<Item.ToolProperties>()?.RangedProtectionBonus.Value > 0
										|| item.GetProperty<Item.ToolProperties>()?.ExerciseBonus.Value > 0
									));
									
							guns_and_things.ToList().ForEach(item => item.Destroy());

                            break;
                        #endregion
                        
                        #region SportsPub
                        case LocationTypes.Hotel:
                            break;
                        #endregion
                        
                        #region SportsHall
                        case LocationTypes.School:
                            break;
                        #endregion
                    }
                    
					AddItemsToLocation(loc, loc_items);
                }
    	    }
        }
    }

    /// <summary>
    /// For each table entry, every location room whose name equals the key gets that many fresh
    /// clones of each listed database item. A key matching two rooms fills both, and a key matching
    /// no room adds nothing.
    /// </summary>
    private static void AddItemsToLocation(Location loc, Dictionary<String, Dictionary<String, int>> loc_items = null)
    {
        if (loc == null || loc_items == null || loc_items.Count == 0)
        {
            return;
        }
        
        var addedItems = new ItemCollection();
        foreach (var room in loc_items)
        {
            foreach (var r in loc.Rooms)
            {
                if (room.Key == r.Name)
                {
                	foreach (var item_name in room.Value)
                	
					for (var i = 0; i < item_name.Value ; i++) 
					{
						// One clone per unit of the count, so a count of 3 puts three separate
						// Item objects in the room.
						var item = ItemDatabase.GetItemWithName(item_name.Key).Clone(true) as Item;
						r.Items.Add(item);
					}
                }
            }
        }
        
        if (addedItems.Count > 0)
        {
            Log.Write("Items added to " + loc.Name + ": " + addedItems.ToGroupedString());
        }
    }
    #endregion
    
    #region Zombie customisation
    #region Load ranges
    /// <summary>
    /// Applies one multiplier to every location of the given type; adjustZombieCountInLocation
    /// itself skips null or inaccessible locations.
    /// </summary>
    public static void adjustZombieCountByLocation(LocationTypes locType, float multiplier)
    {
    	var locations = GameState.Locations.AllLocations.ToList().GetLocationsByType(locType);
    	foreach (var loc in locations)
    	{
            adjustZombieCountInLocation(loc, multiplier);
        }
    }
    
    public static void adjustZombieCountByLocation(LocationTypes locType, int min, int max)
    {
    	var locations = GameState.Locations.AllLocations.ToList().GetLocationsByType(locType);
    	foreach (var loc in locations)
    	{
	        if (loc == null || loc.Inaccessible)
	        {
	            continue;
	        }
			loc.GetZombies();
	        
	        // Draws an integer multiplier per location from min up to max - 1; for example min 1
	        // and max 3 give 1 or 2. It is still replaced if ZombiesInLocation is set to one of
	        // the three levels.
	        float multiplier = (float)GameManager.Random.Next(min, max);
	        
	        adjustZombieCountInLocation(loc, multiplier);
        }
    }
    #endregion

    public static void adjustZombieCountInAllLocations(float multiplier)
    {
        foreach (Location loc in GameState.Locations.AllLocations.ToList())
        {
            adjustZombieCountInLocation(loc, multiplier);
        }
    }

    /// <summary>
    /// Scales the location's zombie total and spreads the change across rooms at random. With 10
    /// zombies and multiplier 0.5, newCount is 5 and zombieCount is -5, so the loop removes the
    /// first zombie of a random occupied room five times. With multiplier 2 it instead adds ten new
    /// zombies to random rooms.
    /// </summary>
    public static void adjustZombieCountInLocation(Location loc, float multiplier)
    {
        if (loc == null || loc.Inaccessible)
        {
            return;
        }

        // Any other option value keeps the caller's multiplier.
        switch (GameOptions.ZombiesInLocation)
        {
            case "low":
                multiplier = 0.5f;
                break;
            case "medium":
                multiplier = 1f;
                break;
            case "high":
                multiplier = 2f;
                break;
        }

        var zombies = loc.GetZombies();
        // Floor rounds down, so 3 zombies at 0.5 become 1.
        int newCount = (int)Math.Floor(zombies.Count * multiplier);
        int zombieCount = newCount - zombies.Count();
        
        for (int i = Math.Abs(zombieCount) - 1; i >= 0; i--)
        {
            if (zombieCount < 0)
            {
                // Picking only among rooms that still hold zombies keeps each RemoveAt(0) on a
                // non-empty list.
                loc.Rooms.Where(r => r.Zombies.Count() > 0).Random().Zombies.RemoveAt(0);
            }
            else if (zombieCount > 0)
            {
                loc.Rooms.Random().Zombies.Add(new Zombie());
            }
        }
    }
    #endregion 
    
    /// <summary>
    /// Places one copy of every special item whose SpecialUse is "Vehicle part", in shuffled order,
    /// and returns each part's name mapped to its location. Without forced_location, each part goes
    /// to a location drawn by score-weighted chance; with it, every part goes there. Dictionary.Add
    /// throws if two parts share a name.
    /// </summary>
    public static Dictionary<String, Location> AddVehicleParts(Location forced_location = null)
    {
        var locations = HelperFunctions.GetLocationsWeightedForVehiclesAndParts();

        var partsToAdd = from item in ItemDatabase
        				 where (item.IsSpecial && item.SpecialUse == "Vehicle part")
        				 orderby GameManager.Random.Next()
        				 select item;
        Dictionary<String, Location> result = new Dictionary<String, Location>();
        
        foreach (Item i in partsToAdd.ToList())
        {
            var item = ItemDatabase.GetItemWithName(i.Name).Clone(true) as Item;
            Location loc = null;
            
            // if there wasn't a location specified, select one randomly weighted by contents
            if (forced_location == null)
			{
				loc = locations.GetRandomElementViaScoreProbability();
			}
			else
			{
				loc = forced_location;
			}
			
			Location.Room addTo = null;
			// Garages and loading docks are preferred, and any room is the fallback when the
			// location has neither.
			List<Location.Room> garages = loc.Rooms.Where(room => room.Name == "Garage" || room.Name == "Loading dock").ToList();
        	
        	if (garages.Count() > 0)
        	{
        		addTo = garages.Random();
        	} else
        	{
        		addTo = loc.Rooms.Random();
        	}

			// Set to Obvious whatever visibility the database entry carries.
			item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious;
		        	        	
        	addTo.Items.Add(item);
			result.Add(item.Name, loc);
			
			Log.Write("Adding "+i+" to "+loc.GetNameAndAddress());
        }     
        return result;
    }

    
    /// <summary>
    /// Scales medicine per room and per item name. Counts go into medsAllLocations before any
    /// change, so items added or destroyed later do not feed back into the tally.
    /// </summary>
    public static void BoostMed(float factor)
    {
        switch (GameOptions.MedicineDistribution)
        {
            case "low":
                factor = 0.5f;
                break;
            case "medium":
                factor = 1.25f;
                break;
            case "high":
                factor = 3f;
                break;
        }

        Dictionary<Location.Room, Dictionary<String, int>> medsAllLocations = new Dictionary<Location.Room, Dictionary<String, int>>();
        
        foreach (var loc in GameState.Locations.AllLocations.GetAccessible())
        foreach (var r in loc.Rooms)
        {
        	var medsInRoom = r.Items.GetItemsOfType(Item.GameItemTypes.Medicine) as ItemCollection;
        	// Rooms without medicine get no entry.
        	if (medsInRoom.Count() > 0) 
        	{
        		medsAllLocations.Add(r, new Dictionary<String, int>());
        		foreach (var med in medsInRoom)
        		{
        			var dict = medsAllLocations[r];
        			if (!dict.ContainsKey(med.Name))
        			{
        				dict.Add(med.Name, 0);	
        			}
        			dict[med.Name] += 1;
        		}
        	}
        }
        
        float originalCountMeds = GetResourceCount(Item.GameItemTypes.Medicine);
        
        foreach (KeyValuePair<Location.Room, Dictionary<String, int>> item in medsAllLocations)
        {
        	var location = item.Key;
        	var dict = item.Value;
        	foreach (var itemCount in dict)
        	{
        		var medName = itemCount.Key;
        		int amount = itemCount.Value;
        		
	            // Ceiling rounds up. Three of a medicine at 1.25 give Ceiling(3.75) = 4, adding
	            // one, and at 0.5 give Ceiling(1.5) = 2, destroying one. A single item at 0.5
	            // stays at 1, so scaling down never empties a room of a medicine.
	            int newAmount = (int)Math.Ceiling((float)amount * factor);
	            int difference = newAmount - amount;
	            
	            if (difference < 0)
	            {
	            
	 				// Destroys the first matching items in the room's order.
	 				location.Items.Where(i => i.Name == medName).Take(Math.Abs(difference)).ToList().ForEach(i => i.Destroy());
				
	            } else {
		            for (var i = 0; i < difference ; i++) {
		            	// Each new copy clones a random existing copy of the same name in that
		            	// room and takes its visibility. The query runs again on each pass, so it
		            	// can also pick copies added earlier.
		            	var randomMedicine = (from med in location.Items
									where med.Name == medName
									select med).Random();
		            	var newMedicine = randomMedicine.Clone(true) as Item;
						location.Items.Add(newMedicine);
						newMedicine.CurrentVisibility = randomMedicine.CurrentVisibility;
					}
        		}
        	}
        }
        
        var newCountMeds = GetResourceCount(Item.GameItemTypes.Medicine);
        
        // originalCountMeds is a float, so the logged ratio is float division.
        Log.Write("Global med adj: "+originalCountMeds+"/"+newCountMeds + "(factor: " + (newCountMeds/ originalCountMeds) + ")");
    }
    
    /// <summary>
    /// Uses the same per-room rounding as BoostMed, but groups by food type rather than item name.
    /// New copies come from ItemDatabase by the name of a random existing item in the room.
    /// </summary>
    public static void BoostFood(Item.FoodProperties.FoodTypes food_type, float factor)
    {
        switch (GameOptions.FoodDistribution)
        {
            case "low":
                factor = 0.5f;
                break;
            case "medium":
                factor = 1.5f;
                break;
            case "high":
                factor = 3f;
                break;
        }
		// Pairs each room of the accessible locations with a list of its food of the requested
		// FoodType. Each inner list is materialised, so items added to the room later are never
		// drawn as templates.
		var food = GameState.Locations.AllLocations.GetAccessible().SelectMany(loc => loc.Rooms, (loc, r) => new { room = r, food = (from f in r.Items.GetItemsOfType(Item.GameItemTypes.Food)
															where ((Item.FoodProperties)f.GetProperty<Item.FoodProperties>()).FoodType == food_type
															select f).ToList() });
        
        float originalCountFoods = GetResourceCount(food_type);
        
        foreach (var r in food.Where(r => r.food.Count() > 0))
        {
            int count = r.food.Count();
            // For example, 4 items at 1.5 give Ceiling(6) = 6, adding two, and 1 item at 0.5 stays
            // at 1.
            int new_count = (int)Math.Ceiling(count * factor);
            int difference = new_count - count;
            if (difference < 0)
            {
				r.food.Take(Math.Abs(difference)).ToList().ForEach(f => f.Destroy());
			} else {
	            for (int i = 0 ; i < difference; i++) {
	            	var rand_food = r.food.Random();
	            	var orig_vis = rand_food.CurrentVisibility;
	            	var new_food = ItemDatabase.GetItemWithName(rand_food.Name).Clone(true) as Item;
					r.room.Items.Add(new_food);
					// Visibility is copied from the template item after the clone is placed in the
					// room.
					new_food.CurrentVisibility = orig_vis;
				}
			}
        }
        
        var newCountFoods = GetResourceCount(food_type);
        Log.Write("Global " + food_type.ToString() + " adj: " + originalCountFoods + "/" + newCountFoods + "(factor: " + (newCountFoods / originalCountFoods) + ")");
    }
    
    /// <summary>
    /// Scales ammunition by stack size rather than by item count: a stack of 5 at 1.5 becomes
    /// Ceiling(7.5) = 8. It walks all locations, while the before and after counts cover accessible
    /// locations only.
    /// </summary>
    public static void BoostAmmo(float factor)
    {
        switch (GameOptions.AmmoDistribution)
        {
            case "low":
                factor = 0.5f;
                break;
            case "medium":
                factor = 1.5f;
                break;
            case "high":
                factor = 3f;
                break;
        }
        
        float originalCountAmmo = GetResourceCount(Item.GameItemTypes.Ammunition);
        foreach (var loc in GameState.Locations.AllLocations)
        foreach (var r in loc.Rooms)
        foreach (var i in r.Items)
        {
            if (i.PrimaryItemType == Item.GameItemTypes.Ammunition)
            {
                i.Quantity = (int)Math.Ceiling(i.Quantity * factor);
            }
        }
        var newCountAmmo = GetResourceCount(Item.GameItemTypes.Ammunition);
        Log.Write("Global ammo adj: " + originalCountAmmo + "/" + newCountAmmo + "(factor: " + (newCountAmmo / originalCountAmmo) + ")");
    }
    
    /// <summary>
    /// Ammunition is measured by summing Quantity over the items of accessible locations, because
    /// BoostAmmo changes stack sizes. Any other type is measured by item count.
    /// </summary>
    private static int GetResourceCount(Item.GameItemTypes itemType)
    {
    	if (itemType == Item.GameItemTypes.Ammunition)
    	{
    		return (from c in GameState.Locations.AllLocations
				.GetAccessible()
				.SelectMany(loc => loc.GetAllItems(), (loc, item) => new { loc = loc, item = item }) 
					where c.item.ItemTypes.Contains(itemType) 
					select c.item.Quantity).Sum();
    	}
    	
        return (from c in GameState.Locations.AllLocations
				.GetAccessible()
				.SelectMany(loc => loc.GetAllItems(), (loc, item) => new { loc = loc, item = item }) 
					where c.item.ItemTypes.Contains(itemType) 
                	select c.item).Count();
    }
    
    /// <summary>
    /// Counts food items in accessible locations whose FoodProperties carry the given food type.
    /// </summary>
    private static int GetResourceCount(Item.FoodProperties.FoodTypes foodType)
    {
        return (from c in GameState.Locations.AllLocations
				.GetAccessible()
				.SelectMany(loc => loc.GetAllItems(), (loc, item) => new { loc = loc, item = item }) 
            	where c.item.ItemTypes.Contains(Item.GameItemTypes.Food) && ((Item.FoodProperties)c.item.GetProperty<Item.FoodProperties>()).FoodType == foodType 
            	select c.item).Count();
    }
}
