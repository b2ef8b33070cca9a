/*
 * Runs a recurring trader event, and the player chooses to trade with her, attack her or send her
 * away. The event's state is kept in GameState.Globals: whether she has visited, her last visit,
 * her delay in days, her visiting hour and whether she is dead. The conditions check picks a house
 * with enough tradeable items and stores it in d_location. The long description then fixes what
 * she wants and offers, and records the visit. Each answer handler reads those static fields, so
 * the long description must run before any answer is clicked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.ItemManager;


public class ZafehouseScript_Dilemma_Trader
{				
	/// <summary>
	/// House where the current visit happens. The conditions check or the long description sets it,
	/// and every answer handler and GetItemsFromTrader add items to it or write diary entries for
	/// it.
	/// </summary>
	private static LocationManager.Location d_location = null;
	/// <summary>
	/// Category of the items the trader hands over. It is chosen in the long description, and the
	/// trade and attack answers read it.
	/// </summary>
	private static Item.GameItemTypes trader_is_offering;
	/// <summary>
	/// Category the trader asks for. It is taken from the house's largest tradeable category in the
	/// long description, and the trade answer uses it to pick which items to give away.
	/// </summary>
	private static Item.GameItemTypes trader_wants_type;

	/// <summary>
	/// Per-dilemma tracker, fetched once at setup. It is told the location when the description is
	/// built and each choice when an answer is clicked.
	/// </summary>
	private static DilemmaTracker tracker;

	//-----------------------------------------------------------------------------------------------------------------
	// Debugging
	//-----------------------------------------------------------------------------------------------------------------
	public static void OutputDilemmaStatus()
	{
		// Passing a null survivor gives an entry that is only written to the debugger, never to a
		// location's diary.
		EntryBuilder eb = new EntryBuilder(null /* survivor */);

		eb.AddString("--- Trader Status ---");
		eb.AddString("Has visited: " + GameState.Globals["Trader_Visited"]);
		eb.AddString("Trader killed: " + GameState.Globals["Trader_Dead"]);
		eb.AddString("Last visit: " + GameState.Globals["Trader_LastVisit"]);
		eb.AddString("Next visit (days): " + GameState.Globals["Trader_Delay_Day"]);
		eb.AddString("Visiting hour: " + GameState.Globals["Trader_Delay_Hour"]);
		
		eb.WriteToDebugger();
	}
	
	//-----------------------------------------------------------------------------------------------------------------
	// DILEMMA TRADER - MAIN
	//-----------------------------------------------------------------------------------------------------------------	
			
	/****************************************************************************************************/
	//
    //		Dilemma_Trader_Initialise
	//
	//		This is only called on game setup, and loaded before OnLoad is called.  If your dilemma has any one-time-only 
	//		requirements, such as adding variables, you may put them here.
	//
	/****************************************************************************************************/
	public static List<string> Dilemma_Trader_Initialise( ref EventsManager.Dilemma _d ) 
	{
		// The tracker is looked up by the dilemma's short description, so it is shared by every
		// static handler below.
		tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);					
		
		List<string> tmpAnswerList = new List<string>() ;
		    
		// These keys name the answer handlers, e.g. "TraderAnswer2" maps to
		// Dilemma_TraderAnswer2_ShortDescription and Dilemma_TraderAnswer2_OnClick.
		tmpAnswerList.Add("TraderAnswer");
		tmpAnswerList.Add("TraderAnswer2");
		tmpAnswerList.Add("TraderAnswer3");
		tmpAnswerList.Add("TraderAnswer4");
		
		// A default DateTime is never read here, because the last visit is only used once
		// Trader_Visited is true.
		GameState.Globals["Trader_LastVisit"] = new DateTime(); 
		// Next(0, 2) yields 0 or 1, so the first visit can come on the starting day or one day
		// later.
		GameState.Globals["Trader_Delay_Day"] = GameManager.Random.Next( 0, 2 ); 
		// Next(6, 17) yields an hour from 6 to 16, and the trader only appears during that exact
		// hour.
		GameState.Globals["Trader_Delay_Hour"] = GameManager.Random.Next( 6, 17 ); 
		GameState.Globals["Trader_Visited"] = false; 
		GameState.Globals["Trader_Dead"] = false; 

		_d.PhotoTexture = InterfaceManager.TextureAssets["trader_1_trolley.jpg"];		
					
		return(tmpAnswerList);
	}
	
	/****************************************************************************************************/
	//
    //		Dilemma_Trader_Conditions
	//
	//		Called each day and used to determine whether the dilemma should be triggered on that day.  Also called randomly 
	//		while the game is loading to find a new date for this dilemma.
	//
	/****************************************************************************************************/
	private static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>() {GameManager.GameModes.Rescue, GameManager.GameModes.Repair, GameManager.GameModes.Survive};
	/// <summary>
	/// The checks go in order of cost: game mode, death flag, elapsed days, then hour. The costly
	/// location search runs only when all of those pass.
	/// </summary>
	public static bool Dilemma_Trader_Conditions( ref EventsManager.Dilemma _d )
	{		
		if (!gameModes.Contains(GameState.GameMode)) return false;

		// Cleared first so a failed check leaves no stale location behind for the long
		// description.
		d_location = null;
		
		if( (bool) GameState.Globals[ "Trader_Dead" ] )
			return( false );
		
		TimeSpan ts = default( TimeSpan );
		
		if( !(bool) GameState.Globals[ "Trader_Visited" ] )
		{
			// Before any visit, time is counted from the game start. Afterwards it is counted from
			// SetTraderVisit's timestamp.
			ts = GameManager.CurrentDate - GameManager.StartDate;
		}
		else
		{
			ts = GameManager.CurrentDate - (DateTime) GameState.Globals[ "Trader_LastVisit" ];
		}
								
		// For example, with a delay of 1 and a last visit at 14:00 the day before, ts.Days is 0
		// until 24 hours have passed, so she only returns the next day at the stored hour.
		if( ts.Days < (int) GameState.Globals[ "Trader_Delay_Day" ] )
			return( false );
							
		if( GameManager.CurrentDate.Hour != (int) GameState.Globals[ "Trader_Delay_Hour" ] )
			return( false );
		
		LocationManager.Location tmpLocation = GetTraderLocation();
		
		// The chosen house must also have no zombies inside, on top of GetTraderLocation's limit
		// on adjacent zombies.
		if( tmpLocation != null && tmpLocation.GetZombieCount() == 0 )
		{
			d_location = tmpLocation;
			_d.Location = tmpLocation;

			// After her first appearance the delay becomes a fixed one day. The visiting hour
			// stays the one rolled at setup.
			GameState.Globals["Trader_Delay_Day"] = 1;
			return( true );
		}
							
		return( false );
	}
	
	/****************************************************************************************************/
	//
    //		Dilemma_Trader_ShortDescription
	//
	//		If your dilemma has a background illustration shape on the dilemma screen, this function provides the header text.
	//
	/****************************************************************************************************/
	public static string Dilemma_Trader_ShortDescription( ref EventsManager.Dilemma _d )
	{
		return( "Trader" );
	}
	
	/****************************************************************************************************/
	//
    //		Dilemma_Trader_LongDescription
	//
	//		This string is displayed in the dilemma screen.  
	//
	/****************************************************************************************************/
	public static string Dilemma_Trader_LongDescription( ref EventsManager.Dilemma _d )
	{
		// If the conditions check did not set a location, the code searches again and finally
		// falls back to the player's selected location.
		if( d_location == null )
		{
			d_location = GetTraderLocation();
			
			if( d_location == null )
				d_location = GameState.Locations.SelectedLocation;
		}
		
		if( _d.Location == null )
			_d.Location = d_location;
		
		ItemCollection trader_items = GetItemsForTrader( d_location, 0 );
		// She asks for the category the house holds most of. With no tradeable items at all, she
		// asks for weapons.
		trader_wants_type = trader_items.Count > 0 ? trader_items[ 0 ].PrimaryItemType : Item.GameItemTypes.Weapon;
		
		string trader_wants_string = GetItemTypeAsString( trader_wants_type );

		List<Item.GameItemTypes> types = new List<Item.GameItemTypes>() { Item.GameItemTypes.Tool, Item.GameItemTypes.Medicine, Item.GameItemTypes.Weapon };
		// Removing the wanted category means she never offers the same kind she asks for.
		types.Remove( trader_wants_type );
		
		trader_is_offering = types[ GameManager.Random.Next( 0, types.Count - 1 ) ];
		string trader_is_offering_string = GetItemTypeAsString( trader_is_offering );
		
		string tmpString = "A woman pushing a shopping trolley has arrived at the " + d_location.Name.ToLower();
		tmpString += ". She's offering to trade " + trader_is_offering_string + " for our " + trader_wants_string + ". ";
		
		// Recording the visit here resets the delay counter that the conditions check uses.
		SetTraderVisit();
		
        tracker.Initialise(d_location);

		return( tmpString );
	}
	
	public static string Dilemma_Trader_OnClick( ref EventsManager.Dilemma _d )
	{
		return( null );
	}
	
    public static string Dilemma_TraderAnswer_ShortDescription( ref EventsManager.Dilemma _d )
	{   		
		return( "Trade items." );
	}
	
	public static string Dilemma_TraderAnswer_OnClick( ref EventsManager.Dilemma _d )
	{   			
		string tmpString = "A woman pushing a shopping trolley arrived, offering to trade with us. ";
		
		// Up to 15 of the house's own items of the wanted type are taken. The count is capped by
		// how many eligible items exist.
		ItemCollection traded_items = GiveItemsToTrader( trader_wants_type, 15 );
		// Items given back match the number handed over, e.g. 4 items given in return for 4
		// received.
		ItemCollection result_items	= GetItemsFromTrader( trader_is_offering, System.Math.Min( traded_items.Count, 15 ) );

		tmpString += "We gave her " + traded_items.ToGroupedString() + " and she gave us " + result_items.ToGroupedString() + ". ";

		// The diary text above has already named the items, so destroying them afterwards does not
		// affect the message.
		foreach( Item i in traded_items.ToList() )
		{
			i.Destroy();
		}

		DiaryManager.StaticDiaryEntry de = new DiaryManager.StaticDiaryEntry( tmpString, d_location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None );		
		DiaryManager.AddEntry( de );

        tracker.StoreChoice(_d.ShortDescription);

        return( null );
	}
	
	public static string Dilemma_TraderAnswer2_ShortDescription( ref EventsManager.Dilemma _d )
	{   		
		return( "Attack the trader." );
	}
	
	public static string Dilemma_TraderAnswer2_OnClick( ref EventsManager.Dilemma _d )
	{   
		EntryBuilder eb = new EntryBuilder( d_location );
		string tmpString = "A woman pushing a shopping trolley arrived, offering to trade with us. ";
		
		// Next(2, 15) gives 2 to 14 looted items, and they are added to the house regardless of
		// what happens to the trolley.
		ItemCollection result_items	= GetItemsFromTrader( trader_is_offering, GameManager.Random.Next( 2, 15 ) );

		tmpString += "She wailed loudly, but wasn't much of a fighter. ";
		
		if( GameManager.Random.Next( 0, 1 ) == 0 )
		{
			tmpString += "We took her trolley. Inside, we found " + result_items.ToGroupedString() + ". ";
			Item new_item = ItemDatabase.GetItemWithName( "Shopping trolley" ).Clone( true );
			d_location.AddItem( new_item );
		}
		else
		{
			tmpString += "We scavenged " + result_items.ToGroupedString() + ", but her trolley was broken during the fight. ";
		}
		
		eb.AddString( tmpString );
		
		// The fight is loud, which can draw zombies toward the house.
		d_location.MakeNoise( MapManager.Loudness.High );

		// Setting this flag makes the conditions check return false from now on, so the trader
		// never comes back.
		GameState.Globals["Trader_Dead"] = true;
		
		// Survive mode is excluded because the switch only gives a rescue-item name for Rescue and
		// Repair, the other two allowed modes.
		if( GameState.GameMode != GameManager.GameModes.Survive && GameManager.Random.Next( 0, 1 ) == 0 )
		{
			string found_item = null;
			string note_type = null;
			string note_extra = null;
			
			switch( GameState.GameMode )
			{
				case GameManager.GameModes.Rescue:
					found_item = " found a radio buried in the trader's trolley. We can use this to contact the rescue chopper when it arrives. ";
					note_type = "Radio";
					note_extra = " found a note buried in the trader's trolley. It contains details about the rescue operation. ";
					break;
				case GameManager.GameModes.Repair:
					found_item = " found a map buried in the trader's trolley. We can use this to safely leave the town once we find a vehicle. ";
					note_type = "RepairMap";
					note_extra = " found a note buried in the trader's trolley. It contains details about recent scavenging operation. ";
					break;
			}
		
			RescueItemManager.RescueItem rescue_item = RescueItemManager.RescueItemDatabase[ note_type ];

			// The first time, the mode's own rescue item is given. If it has already been found, a
			// random rescue item is given instead, which may return null when nothing is left.
			if( !RescueItemManager.DiscoveredRescueItems.Contains( rescue_item ) )
			{
				RescueItemHelpers.DiscoverItemAndAddDiaryEntry( null, rescue_item, d_location );
				// Survivors[0] relies on the house having at least one survivor, which
				// GetTraderLocation requires.
				eb.AddString( d_location.Survivors[0].Name + found_item ); 
                tracker.StoreResultVariables("Victory item received", note_type);
			}
			else
			{
				RescueItemManager.RescueItem rescue_extra = RescueItemHelpers.DiscoverRandomItemAndAddDiaryEntry( null, d_location );
				
				if( rescue_extra != null )
				{
					eb.AddString( d_location.Survivors[0].Name + note_extra ); 
                    tracker.StoreResultVariables("Victory item received", "note");
                }
			}
		}
		
		eb.WriteToDiary( DiaryManager.DiaryEntry.DiaryEntryPriorities.None );
        tracker.StoreChoice(_d.ShortDescription);

        return( null );
	}
	
	public static string Dilemma_TraderAnswer3_ShortDescription( ref EventsManager.Dilemma _d )
	{   		
		return( "Send her away." );
	}
	
	public static string Dilemma_TraderAnswer3_OnClick( ref EventsManager.Dilemma _d )
	{   			
		string tmpString = "A woman pushing a shopping trolley arrived, offering to trade with us.  ";
		tmpString += "We sent her away. ";
		
		DiaryManager.StaticDiaryEntry de = new DiaryManager.StaticDiaryEntry( tmpString, d_location, DiaryManager.DiaryEntry.DiaryEntryPriorities.None );		
		DiaryManager.AddEntry( de );

        tracker.StoreChoice(_d.ShortDescription);

        return( null );
	}
	
	//-----------------------------------------------------------------------------------------------------------------
	// Others
	//-----------------------------------------------------------------------------------------------------------------
	private static ItemCollection GetItemsForTrader( LocationManager.Location d_location, int min_items )
	{
		ItemCollection traded_items = new ItemCollection();
		
		// grab existing items from the location
		ItemCollection weapons = d_location.GetAllItems().GetItemsOfType( Item.GameItemTypes.Weapon, true ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious );
		
		// assume we're only giving non-worn things
		ItemCollection gear = d_location.GetAllItems().GetItemsOfType( Item.GameItemTypes.Tool, true ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious );
		// Protection gear is removed so worn items like armour do not count toward the tools
		// total.
		gear = gear.FilterOutProtectionGear();

		ItemCollection meds = d_location.GetAllItems().GetItemsOfType( Item.GameItemTypes.Medicine, true ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious );

		List<ItemCollection> checklist = new List<ItemCollection>() { weapons, gear, meds };
		ItemCollection biggest = new ItemCollection();
		
		foreach( ItemCollection ic in checklist )
		{
			if( ic.Count > biggest.Count )
				biggest = ic;
		}
		
		if( biggest.Count > 0 )
			traded_items = biggest;

		return( traded_items );
	}
	
	public static void SetTraderVisit()
	{
		// Stores the visit time and marks her as visited. The conditions check measures later
		// delays from this time instead of from the game start.
		GameState.Globals[ "Trader_LastVisit" ] = GameManager.CurrentDate;
		GameState.Globals[ "Trader_Visited" ] = true;
	}
	
	/// <summary>
	/// Gives the text used in the dilemma and diary strings. Any category other than these three
	/// returns null.
	/// </summary>
	public static string GetItemTypeAsString( Item.GameItemTypes item_type )
	{
		string item_string = null;
		
		switch( item_type )
		{
			case Item.GameItemTypes.Tool:
				item_string = "tools";
				break;
			case Item.GameItemTypes.Weapon:
				item_string = "weapons";
				break;
			case Item.GameItemTypes.Medicine:
				item_string = "medical supplies";
				break;
		}

		return( item_string );
	}

	private static ItemCollection GiveItemsToTrader( Item.GameItemTypes item_type, int max_items )
	{
		// Only obvious, non-special items that are not worn on the body can be given away.
		List<Item> trade_items = d_location.GetAllItems().GetItemsOfType( item_type, false ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious ).Where( i => i.IsSpecial == false && i.WornOnBody == Item.BodyLocations.None ).ToList();
		ItemCollection traded_items = new ItemCollection();

		// The number of picks is capped by how many items are eligible. For example, with max 15
		// and 4 eligible items, 4 picks are made.
		max_items = System.Math.Min( max_items, trade_items.Count );
		
		for( int iLoop = 0; iLoop < max_items; iLoop++ )
		{
			traded_items.Add( trade_items[ GameManager.Random.Next( 0, trade_items.Count - 1 ) ] );
		}
		
		return( traded_items );
	}
	
	/// <summary>
	/// Builds a list of distinct names of non-temporary, non-special database items of the
	/// requested type. The two named high-value items are always left out. It then clones randomly
	/// chosen names into d_location, so d_location must already be set.
	/// </summary>
	private static ItemCollection GetItemsFromTrader( Item.GameItemTypes item_type, int max_items )
	{
		List<string> preferred_specifics = new List<string>() { "High-powered rifle", "Motion sensor" };
		List<string> specific_items = new List<string>();
		
		ItemCollection result_items = new ItemCollection();
		
		using( IEnumerator<Item> item_enumerator = ItemDatabase.GetEnumerator() )
		{
			while( item_enumerator.MoveNext() )
			{
				Item i = item_enumerator.Current;
				
				if( i.Temporary == false && i.PrimaryItemType == item_type && i.IsSpecial == false && specific_items.Contains( i.Name ) == false && preferred_specifics.Contains( i.Name ) == false )
				{
					specific_items.Add( i.Name );
				}
			}
		}
		
		// The list is shuffled before random picks, and the same name can be picked more than
		// once.
		GameManager.Functions.ShuffleList<string>( ref specific_items );
		
		for( int iLoop = 0; iLoop < max_items; iLoop++ )
		{
			Item tmpItem = ItemDatabase.GetItemWithName( specific_items[ GameManager.Random.Next( 0, specific_items.Count - 1 ) ] ).Clone( true );
			result_items.Add( tmpItem );
			d_location.AddItem( tmpItem );
			
		}
		
		return( result_items );
	}
	
	/// <summary>
	/// Each living survivor's location is a candidate if it is a house with fewer than 20 adjacent
	/// zombies and at least 5 items in its largest tradeable category. A house holding several
	/// survivors is added once per survivor, which makes it more likely to be chosen after the
	/// shuffle.
	/// </summary>
	public static LocationManager.Location GetTraderLocation()
	{
		List<LocationManager.Location> interesting_locations = new List<LocationManager.Location>();
		
		foreach( SurvivorManager.Survivor s in GameState.Survivors.LivingSurvivors )
		{			
			if( s.Location != null
			    && s.Location.Survivors.Count >= 1
			    && s.Location.GetAdjacentZombies( LocationManager.Location.ZombieFilters.All ).Count < 20
			    && s.Location.LocationType == LocationManager.LocationTypes.House
			    && GetItemsForTrader( s.Location, 0 ).Count >= 5
			  )
			{
				interesting_locations.Add( s.Location );
			}
		}
		
		if( interesting_locations.Count > 0 )
		{
			// Shuffling and taking the first entry picks one candidate at random. When no house
			// qualifies, null is returned so the conditions check fails.
			GameManager.Functions.ShuffleList<LocationManager.Location>( ref interesting_locations );
			return( interesting_locations[ 0 ] );
		}
	
		return( null );
	}
}
