using System;
using System.Collections.Generic;
using Tortevik;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.ItemManager;
using System.Linq;
using static Tortevik.DiaryManager;

/// <summary>
/// This class initialises the task and defines run logic.
/// </summary>
class ZafehouseScript_Task_CollectIngredients
{

    ////////////////////////////////
    // Tracker variables
    private static TaskTracker tracker;
    private static String tracker_key_items_found = "Ingredients collected";
    private static String[] initial_tracker_variables = new String[] { tracker_key_items_found };    // fill in key constants with default values
    /////////////////////////////////




    /// <summary>
    /// Initial parameters for the task. Most are guidelines and impact how the game decided to assign this task, plus what types of survivors to use.
    /// </summary>
    /// <param name="__t"></param>
    public static void Task_CollectIngredients_Initialise(ref Int32 tickInterval, 
        ref SurvivorManager.SurvivorPersonality personalityRequirements, 
        ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements,
        ref Boolean isIdleTask,
        ref Dictionary<String, Object> extraParameters)
    {

        tickInterval = 30;  // how often task events should trigger

        personalityRequirements = new SurvivorManager.SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,     // realistic
            SurvivorManager.SurvivorPersonality.RIASECPriority.None,     // investigative
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,          // Artistic
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,    // social
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,    // enterprising
            SurvivorManager.SurvivorPersonality.RIASECPriority.High     // conventional
        );

        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(
            -1,   // walking
            1,   // stealth
            1,   // combat
            -1,   // crafting
            null
        );


        isIdleTask = false;


        // display properties.
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Small);
        extraParameters.Add("ConditionsText", "Requires a location capable of producing ingredients, and new ingredients ready to collected. ");
        extraParameters.Add("Gerund", "Collecting ingredients");

        extraParameters.Add( "AlwaysCheckConditions", true );

        List<GameManager.GameModes> validGameModes = new List<GameManager.GameModes>( );
        validGameModes.Add( GameManager.GameModes.Survive );
        extraParameters.Add( "ValidGameModes", validGameModes );
    }




    /// <summary>
    /// Short entry for the task.
    /// </summary>
    /// <param name="__t"></param>
    /// <returns></returns>
    public static String Task_CollectIngredients_Status(ref Task _t)
    {
        return "Collect ingredients.";
    }


    /// <summary>
    /// Task validation. Checks to see whether mission can be selected by player.
    /// </summary>
    /// <param name="__t"></param>
    /// <returns></returns>
    public static Boolean Task_CollectIngredients_Conditions(ref Task _t)
    {
        tracker = Trackers.GetTaskTracker( _t );
        // add missing variables
        foreach( String key in initial_tracker_variables ) {
            tracker.IncrementTaskVariable( key, 0 );
        }

        if (FactoryManager.isInitialised()) {
            if (FactoryManager.getFactoryLocationsOfResource(FactoryManager.ResourceTypes.FOOD).Contains(Tortevik.GameState.Locations.SelectedLocation)) {
                if (FactoryManager.getResourceCount(Tortevik.GameState.Locations.SelectedLocation) > 0) {
                    if (FactoryManager.isDiscovered(Tortevik.GameState.Locations.SelectedLocation)) {
                        return true;
                    }
                }
            }

        }

        return false;
    }

    /// <summary>
    /// Function that echoes processing. Logic that is to be called every game tick.
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_CollectIngredients_OnTurnTick(ref Task _t)
    {
        EntryBuilder eb = new EntryBuilder( _t.Location );

        eb.AddString( TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn( _t ) );

        eb.WriteToDiary( );
    }

    /// <summary>
    /// Function that echoes processing. Logic that is to be called once per day within game ticks.
    /// </summary>
    /// <param name="_t"></param>
    public static Boolean Task_CollectIngredients_OnSimulationTick(ref Task _t)
    {
        Single injuryPenalty = 50.0F;
        int rollsAboveCumulative = 0,
            rollsBelowCumulative = 0;


        int availableIngredients = FactoryManager.getResourceCount(_t.Location);

        // handle there being no ingredients left
        if( availableIngredients < 1 ) {
            DiaryManager.AddEntry( _t.Location, new String[] { _t.AssignedSurvivors.ToString( ) + " " + _t.AssignedSurvivors.HasHave( ).ToLower( ) + 
                " gathered all the new ingredients at the " + _t.Location.Name.ToLower() + ". " } );
            _t.AssignedSurvivors.Clear();
        }

        for (int j = 0; j < availableIngredients; j++) {


            foreach( Survivor s in _t.AssignedSurvivors.ToList( ) ) {
                // make some noise
                _t.Location.MakeNoise( MapManager.Loudness.High );

                // make odds calculations
                TaskCalculator calculator = new TaskCalculator( _t, injuryPenalty, 95, 1 );

                // add survivor task-specific effectiveness
                calculator.AddSurvivorEffectivenessBonus( s );
                // add modifier based on number of corpses
                calculator.AddCorpseToRoomRatioModifier( 3f );
                // add modifier from rel with other survivors.
                calculator.AddRelationshipPenalty(0.5f );

                Boolean result = calculator.Roll( );

                if( result ) {
                    rollsAboveCumulative++;
                    FactoryManager.decResourceCount(_t.Location, 1);
                    break;
                } else {
                    rollsBelowCumulative++;
                }
        }
        }


        { 

            // task experience
            Single expIncrement = 1.0f / ( 60 / _t.TickInterval );

            if( rollsAboveCumulative > rollsBelowCumulative ) {
                _t.AssignedSurvivors.ApplyPositiveExperience( expIncrement, _t );
            } else if( rollsBelowCumulative > rollsAboveCumulative ) {
                _t.AssignedSurvivors.ApplyNegativeExperience( expIncrement, _t );
            }

        }



            if ( rollsAboveCumulative > 0 )
            {
                createIngredients(rollsAboveCumulative, _t.Location);

                String text = null;

                SurvivorCollection survivors = _t.AssignedSurvivors.SortBy(SurvivorManager.SurvivorCollection.SortMethods.Capability, _t);
                if (survivors.Count <= 2)
                {
                    SurvivorCollection scc = new SurvivorCollection();
                    scc.AddRange(survivors.ToList().GetRange(0, survivors.Count));
                    text += scc.ToString() + " collected " + rollsAboveCumulative.NounToPluralWithCount("cooking ingredient", "cooking ingredients").ToLower() + ". ";
                }
                else
                {
                        text += "We collected " + rollsAboveCumulative.NounToPluralWithCount("cooking ingredient", "cooking ingredients").ToLower() + ". ";
                }

                DiaryManager.AddEntry( new StaticDiaryEntry(

                    text,
                    _t.Location,
                    DiaryEntry.DiaryEntryPriorities.None

                ) );
                
            }

            tracker.IncrementTaskVariable(tracker_key_items_found, rollsAboveCumulative);

            return false;
    }

    /// <summary>
    /// Called very first time this task is run (including in save game import).
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_CollectIngredients_OnFirstRun(ref Task _t)
    {
        
    }

    /// <summary>
    /// creates a set of cooking ingredients at an appropriate location.
    /// </summary>
    /// <param name="collectedThisTick"></param>
    /// <param name="loc"></param>
    public static void createIngredients(int collectedThisTick, Tortevik.LocationManager.Location loc){
        // create food set
        IEnumerable<Item> ingredientList = ItemManager.ItemDatabase.Where( item => item.PrimaryItemType == Item.GameItemTypes.Food &&
            item.GetProperty<Item.FoodProperties>( ).FoodType == Item.FoodProperties.FoodTypes.Ingredient );

        for( Int32 i = 0; i < collectedThisTick; i++ ) {
            loc.AddItem( ingredientList.Random( ).Clone( true ) );
        }
    }
}
