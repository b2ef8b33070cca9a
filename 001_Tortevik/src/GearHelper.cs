/*
 * Chooses protective gear for survivors and keeps each survivor's head, arms and chest items in a
 * dictionary held in GameState.Globals, so earlier choices carry into later calls. FitSurvivors
 * copies the given items into a working pool and drops dead survivors. It then runs one pass per
 * body slot in which every survivor picks the best unclaimed tool for that slot. FitSurvivor
 * shrinks the shared pool after each pick, and ItemClaimed keeps gear held by other survivors out
 * of reach. FitoutPrepString turns the result into narrative text, and FitOut stores one
 * survivor's slots as location, room and item indices.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;

public class GearHelper {
	/// <summary>
	/// Key under which the survivor-to-FitOut dictionary lives in GameState.Globals.
	/// </summary>
	private static string survivor_gear_key = "SurvivorGearDictionary";
	
	/// <summary>
	/// Working pool that shrinks as survivors take gear during one FitSurvivors call; each
	/// FitSurvivor call replaces it.
	/// </summary>
	private static ItemCollection item_pool;
	
	/// <summary>
	/// Fixed copy of the items passed to FitSurvivors; an already worn item outside this set is
	/// stripped from its slot.
	/// </summary>
	private static ItemCollection all_items_available;
	
	public static void Initialise() {
		if( !GameState.Globals.ContainsKey(survivor_gear_key) ) {
			GameState.Globals[survivor_gear_key] = new Dictionary<Survivor,FitOut>();
		}
	}
	
	public static Dictionary<Survivor,FitOut> GetFitOutDict() {
		Initialise();
		// The cast holds because Initialise has just ensured the entry exists as a
		// Dictionary<Survivor,FitOut>.
		return (Dictionary<Survivor,FitOut>)GameState.Globals[survivor_gear_key];
	}
	
	//List appropriate fit outs for current survivors
	public static void OutputSurvivorFitOuts() {
		DebugHelper dh = new DebugHelper("Survivor fitouts");
		foreach( KeyValuePair<Survivor,FitOut> kvp in GetFitOutDict() ) {
			string name = kvp.Key.Name;
			dh.Add(name+" head", (kvp.Value.head == null ? "None" : kvp.Value.head.Name));
			dh.Add(name+" arms", (kvp.Value.arms == null ? "None" : kvp.Value.arms.Name));
			dh.Add(name+" chest", (kvp.Value.chest == null ? "None" : kvp.Value.chest.Name));
		}
		dh.OutputToDebugger();
	}
	
	public static void FitSurvivors(SurvivorCollection ss, ItemCollection items_used, Location loc, bool favour_melee=true){
		Initialise();
		item_pool = new ItemCollection(items_used);
		all_items_available = new ItemCollection(items_used);
		Dictionary<Survivor,FitOut> fo_dict = GetFitOutDict();
		// remove dead
		foreach( Survivor s in fo_dict.Keys.ToList() ) {
			if( s.Dead ){
				fo_dict.Remove(s);
			}
		}
		
		DebugHelper dh = new DebugHelper("Fitting survivors");
		dh.Add("Survivors", ss.ToString());
		dh.Add("Prot gear", items_used.ToGroupedString());
		
		// Slots are filled chest first, then head, then arms, each as a full pass over all
		// survivors.
		foreach( Item.BodyLocations body_location in new List<Item.BodyLocations>(){Item.BodyLocations.Chest,Item.BodyLocations.Head,Item.BodyLocations.Arms} ) {
			// Survivors are reordered with Shuffled before each slot pass, so the order in which
			// they claim gear can differ from slot to slot.
			ss = new SurvivorCollection(ss.ToList().Shuffled());
			foreach( Survivor s in ss ) {
				FitSurvivor( s, loc, body_location, favour_melee );
			}
		}
		
		dh.OutputToDebugger();
		OutputSurvivorFitOuts();
	}
	
	private static void FitSurvivor( Survivor s, Location loc, Item.BodyLocations body_location, bool favour_melee ) {
		// Prioritise new gear for this slot (ignore gear for other slots)
		List<Item> combined_gear = item_pool.ToList();
		
		// Remove gear claimed by other survivors
		combined_gear = combined_gear.Where( item => !ItemClaimed(s,item) ).ToList();
		
		// Reads the dictionary directly without Initialise, relying on FitSurvivors having created
		// the entry first.
		Dictionary<Survivor,FitOut> fo_dict = GameState.Globals.GetValue<Dictionary<Survivor,FitOut>>(survivor_gear_key);
		if( !fo_dict.ContainsKey(s) ) {
			fo_dict.Add(s, new FitOut());
		}
		
		FitOut f = fo_dict[s];
		// A slot is cleared when its item is not among the items supplied to this fitting. Such
		// gear is dropped rather than kept.
		if( !all_items_available.Contains(f.arms) ) {
			f.arms = null;
		}
		if( !all_items_available.Contains(f.head) ) {
			f.head = null;
		}
		if( !all_items_available.Contains(f.chest) ) {
			f.chest = null;
		}
		
		// The survivor's own gear rejoins the candidates, so keeping a current item competes
		// fairly with pool items. Items for other slots are filtered out below by WornOnBody.
		combined_gear.AddRange( new List<Item>(){f.arms, f.head, f.chest}.Where( gear => gear != null ) );
		
		// Picks the slot's tool with the highest favoured protection bonus and breaks ties on the
		// other bonus. For example, with favour_melee, melee 3/ranged 0 beats melee 2/ranged 5.
		// The result is null when no tool fits.
		Item best = combined_gear.Where( item => item.WornOnBody == body_location && item.PrimaryItemType == Item.GameItemTypes.Tool ).OrderByDescending( item => (favour_melee ? item.GetProperty<Item.ToolProperties>().MeleeProtectionBonus.Value : item.GetProperty<Item.ToolProperties>().RangedProtectionBonus.Value) ).ThenByDescending( item => (favour_melee ? item.GetProperty<Item.ToolProperties>().RangedProtectionBonus.Value : item.GetProperty<Item.ToolProperties>().MeleeProtectionBonus.Value) ).ToList().FirstOrDefault();
		
		switch( body_location ) {
			case Item.BodyLocations.Head:
				if( BetterGear(f.head, best, favour_melee) ) {
					f.head = best;
				}
				break;
			case Item.BodyLocations.Chest:
				if( BetterGear(f.chest, best, favour_melee) ) {
					f.chest = best;
				}
				break;
			case Item.BodyLocations.Arms:
				if( BetterGear(f.arms, best, favour_melee) ) {
					f.arms = best;
				}
				break;
		}
		
		// remove best from the pool
		if( best != null && (best == f.head || best == f.chest || best == f.arms) ) {
			combined_gear.Remove(best);
		}
		item_pool = new ItemCollection(combined_gear);
	}
	
	private static bool ItemClaimed( Survivor s, Item item ) {
		Dictionary<Survivor,FitOut> fo_dict = GetFitOutDict();
		// Every other dictionary entry counts, including survivors not in the current collection,
		// so their gear stays claimed.
		foreach( Survivor other_s in fo_dict.Keys.Where( other_s => other_s != s ) ) {
			if( SurvivorFitOutsAsCollection(other_s).Contains(item) ) {
				return true;
			}
		}
		
		return false;
	}
	
	public static ItemCollection SurvivorFitOutsAsCollection( Survivor s ) {
		Dictionary<Survivor,FitOut> fo_dict = GetFitOutDict();
		ItemCollection ic = new ItemCollection();
		if( fo_dict.ContainsKey(s) ) {
			if( fo_dict[s].arms != null ) {
				ic.Add( fo_dict[s].arms );
			}
			if( fo_dict[s].head != null ) {
				ic.Add( fo_dict[s].head );
			}
			if( fo_dict[s].chest != null ) {
				ic.Add( fo_dict[s].chest );
			}
		}
		return ic;
	}
	
	public static ItemCollection SurvivorFitOutsAsCollection( SurvivorCollection ss ) {
		ItemCollection ic = new ItemCollection();
		foreach( Survivor s in ss ) {
			ic.AddRange(SurvivorFitOutsAsCollection(s));
		}
		return ic;
	}
	
	public static string FitoutPrepString( SurvivorCollection ss ) {
		if( ss.Count == 0 ) {
			return "";
		}
		// A single survivor gets a phrase chosen by item count (1, 2 or 3). Any other count yields
		// an empty string.
		if( ss.Count == 1 && SurvivorFitOutsAsCollection(ss[0]).Count > 0 ) {
			ItemCollection ic = SurvivorFitOutsAsCollection(ss[0]);
			if( ic.Count == 1 ) {
				return ss[0].Name + "'s " + ic.ToGroupedString().ToLower() + " gave " + ss[0].HimHer().ToLower() + " some minor protective benefits. ";
			} else if( ic.Count == 2 ) {
				return ss[0].Name + "'s " + ic.ToGroupedString().ToLower() + " gave " + ss[0].HimHer().ToLower() + " some decent protective coverage. ";
			} else if( ic.Count == 3 ) {
				return ss[0].Name + "'s " + ic.ToGroupedString().ToLower() + " gave " + ss[0].HimHer().ToLower() + " full body coverage. ";
			}
			return "";
		}
		if( ss.Count > 1 && SurvivorFitOutsAsCollection(ss).Count > 0 ) {
			ItemCollection ic = SurvivorFitOutsAsCollection(ss);
			// Average items per survivor, e.g. 5 items across 2 survivors gives 2.5, which selects
			// "moderately protected". One item across 2 survivors gives 0.5 and falls through to
			// "barely protected" with "was".
			float per_surv = (float)SurvivorFitOutsAsCollection(ss).Count / (float)ss.Count;
			if( per_surv >= 3f ) {
				return ss.NameOrCoupleOrThey() + " were covered from head to toe with " + ic.ToGroupedString().ToLower() + ". ";
			} else if( per_surv >= 2f ) {
				return ss.NameOrCoupleOrThey() + " were moderately protected, thanks to their " + ic.ToGroupedString().ToLower() + ". ";
			} else if( per_surv >= 1f ) {
				return ss.NameOrCoupleOrThey() + " had some minor protection, thanks to their " + ic.ToGroupedString().ToLower() + ". ";
			}
			return ss.NameOrCoupleOrThey() + " were barely protected. All they had between them " + (ic.Count == 1 ? "was" : "were") + " " + ic.ToGroupedString().ToLower() + ". But it was better than nothing. ";
		}
		return "";
	}
	
	private static bool BetterGear( Item existing, Item new_item, bool favour_melee ) {
		// An empty slot always takes the new item, even a null one, which leaves it empty.
		if( existing == null ) {
			return true;
		}
		if( new_item == null) {
			return false;
		}
		// Ties keep the existing item. For example, with favour_melee, existing melee 2 against
		// new melee 2 returns false, while new melee 3 returns true. Only the favoured bonus is
		// compared.
		if( favour_melee && existing.GetProperty<Item.ToolProperties>().MeleeProtectionBonus.Value >= new_item.GetProperty<Item.ToolProperties>().MeleeProtectionBonus.Value ) {
			return false;
		}
		if( !favour_melee && existing.GetProperty<Item.ToolProperties>().RangedProtectionBonus.Value >= new_item.GetProperty<Item.ToolProperties>().RangedProtectionBonus.Value ) {
			return false;
		}
		return true;
	}

	/// <summary>
	/// Builds a query of tool items whose melee plus ranged protection is positive, grouped by the
	/// location holding them, and then outputs a debug helper under that title.
	/// </summary>
	public static void OutputProtectionGearByLocation() {
		// Test stuff
		var _ = from c in
		(from loc in GameState.Locations.AllLocations
		from item in loc.GetAllItems()
		select new{loc, item})
		where c.item.ItemTypes.Contains(Item.GameItemTypes.Tool) && c.item.GetProperty<Item.ToolProperties>().MeleeProtectionBonus.Value + c.item.GetProperty<Item.ToolProperties>().RangedProtectionBonus.Value > 0
		group c.item by c.loc into items_by_locs
		select new {Loc = items_by_locs.Key, GroupedItems = items_by_locs};

		DebugHelper dh = new DebugHelper("Prot gear by loc / * = military stash");
		dh.OutputToDebugger();
	}
	
}

/// <summary>
/// Holds one survivor's three slots. A null field means the slot is empty.
/// </summary>
[System.Serializable]
[Tortevik.ExposeToEngine]
public class FitOut { //has to be public for now apparently

	public Item head;
	
	public Item arms;
	
	public Item chest;
	
	//save the items used as an encoded string
	public string ToGlobal() {
		// Slots are encoded in the order head, arms, chest, which FromGlobal's switch relies on to
		// map each segment back.
		Item[] items = new Item[]{head,arms,chest};
		string output = "";
		string item_state;
		foreach( Item item in items ) {
			item_state = "";
			//store state as 3 ints separated by commas: [loc],[room],[item]
			//or -1,-1,-1 if null
			//each gear item ends with | even if null (for separation)
			if( item != null ) {
				foreach( Location loc in GameState.Locations.AllLocations ) {
					foreach( Location.Room room in loc.Rooms ) {
						if( room.Items.Contains(item) ) {
							item_state = GameState.Locations.AllLocations.IndexOf(loc)+"," + loc.Rooms.IndexOf(room) + "," + room.Items.IndexOf(item);
							// This break only leaves the room loop; the length check below then
							// leaves the location loop, so the first location and room holding the
							// item win.
							break;
						}
					}
					if( item_state.Length > 0 ) {
						break;
					}
				}
			}
			if( item_state.Length == 0 ) { //empty
				item_state = "-1,-1,-1";
			}
			// For example, head at location 0, room 2, index 5, no arms, and chest at 1,0,3 gives
			// "0,2,5|-1,-1,-1|1,0,3|".
			output += item_state + "|";
			item_state = "";
		}
		
		return output;
	}
	
	//reload state from the string
	public static object FromGlobal(string state) {
		FitOut f = new FitOut();
		if( !string.IsNullOrEmpty(state) ) {
			// Empty segments are removed, but ToGlobal never writes one, so segment positions stay
			// aligned with head, arms, chest.
			string[] per_gear_item = state.Split(new char[]{'|'},StringSplitOptions.RemoveEmptyEntries);
			for( int i = 0; i < per_gear_item.Length; i++ ) {
				string ref_coded_str = per_gear_item[i];
				// A segment containing "-1" is an empty slot and leaves the field null.
				if( ref_coded_str.Length > 0 && !ref_coded_str.Contains("-1") ) {
					string[] loc_room_item = ref_coded_str.Split(new char[]{','},StringSplitOptions.RemoveEmptyEntries);
					Item item = null;
					// An out-of-range or non-numeric index is swallowed, leaving item null, so the
					// slot ends up empty instead of failing the load.
					try {
						item = GameState.Locations.AllLocations[Convert.ToInt32(loc_room_item[0])].Rooms[Convert.ToInt32(loc_room_item[1])].Items[Convert.ToInt32(loc_room_item[2])];
					} catch {
					}
					switch( i ) {
						case 0:
							f.head = item;
							break;
						case 1:
							f.arms = item;
							break;
						case 2:
							f.chest = item;
							break;		
					}
				}
			}
		}
		return f;
	}
}
