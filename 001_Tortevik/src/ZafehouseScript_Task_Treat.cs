using System;
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.TaskManager;
using static Tortevik.SurvivorManager;
using static Tortevik.LocationManager;
using static Tortevik.ItemManager;
using static Tortevik.DiaryManager;
using static Tortevik.DebugManager;


/// <summary>
/// This class initialises the task and defines run logic.
/// </summary>
class ZafehouseScript_Task_Treat
{

    ////////////////////////////////
    // Tracker variables
    private static TaskTracker tracker;
    private static String tracker_key_injuries = "Injuries treated";
    private static String[] initial_tracker_variables = new string[] { tracker_key_injuries };    // fill in key constants with default values
    /////////////////////////////////


    /// <summary>
    /// Initial parameters for the task. Most are guidelines and impact how the game decided to assign this task, plus what types of survivors to use.
    /// </summary>
    /// <param name="__t"></param>
    public static void Task_Treat_Initialise(ref Int32 tickInterval,
        ref SurvivorManager.SurvivorPersonality personalityRequirements,
        ref SurvivorManager.Survivor.SurvivorStatistics statisticsRequirements,
        ref Boolean isIdleTask,
        ref Dictionary<String, Object> extraParameters)
    {

        tickInterval = 30;

        personalityRequirements = new SurvivorManager.SurvivorPersonality(
            SurvivorManager.SurvivorPersonality.RIASECPriority.Low,
            SurvivorManager.SurvivorPersonality.RIASECPriority.None,
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,
            SurvivorManager.SurvivorPersonality.RIASECPriority.Medium,
            SurvivorManager.SurvivorPersonality.RIASECPriority.High,
            SurvivorManager.SurvivorPersonality.RIASECPriority.High
        );

        statisticsRequirements = new SurvivorManager.Survivor.SurvivorStatistics(
            -1,   // walking
            1,   // stealth
            3,   // combat
            2,   // crafting
            null
        );


        isIdleTask = false;


        // display properties.
        extraParameters.Add("Gerund", "Treating injuries");
        extraParameters.Add("ConditionsText", "Requires a survivor with an untreated injury and appropriate medical supplies.");
        extraParameters.Add("ExertionLevel", Survivor.ExertionLevels.Small);
        extraParameters.Add("AlwaysCheckConditions", true);

    }

    /// <summary>
    ///Task validation. Checks to see whether mission can be selected by player.
    /// </summary>
    /// <param name="__t"></param>
    /// <returns>True on success and false on failure</returns>
    public static Boolean Task_Treat_Conditions(ref Task _t)
    {

        tracker = Trackers.GetTaskTracker(_t);
        // add missing variables
        foreach (String key in initial_tracker_variables)
        {
            tracker.IncrementTaskVariable(key, 0);
        }


        if (GameState.Locations.SelectedLocation.DiscoveryState == LocationManager.DiscoveryStates.Investigated 
            && GetTreatableSurvivors( _t ).Count > 0) {
            return true;
        }

        return false;
    }


    /// <summary>
    /// Short entry for the treatment task.
    /// </summary>
    /// <param name="__t"></param>
    /// <returns></returns>
    public static String Task_Treat_Status(ref Task _t)
    {
        return "Treat %injured_survivor%.";
    }



    /// <summary>
    /// Get list of treatable survivors.
    /// </summary>
    private static SurvivorCollection GetTreatableSurvivors(Task _t)
    {
        Location location = _t.Location;

        GameManager.Collections.ScoreCollection<Survivor> treatableSurvivorCollection = new GameManager.Collections.ScoreCollection<Survivor>();

        foreach( Survivor s in location.Survivors ) {

            List<Injury> treatableInjuryList = new List<Injury>();
            foreach( Item i in location.GetAllItems().GetItemsOfType( Item.GameItemTypes.Medicine ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious ) ) {
                
                treatableInjuryList.AddRange( s.GetInjuriesTreatableByItemOrderedByMagnitude( i ) );
            }

            if( treatableInjuryList.Count > 0 ) {
                treatableSurvivorCollection.Add( s, treatableInjuryList.Count );
            }
        }


        SurvivorCollection treatableSurvivors = new SurvivorCollection();
        foreach( Survivor s in treatableSurvivorCollection ) {
            treatableSurvivors.Add( s );
        }

        return treatableSurvivors;
    }



    /// <summary>
    /// Callback for when a task is assigned. Use this to declare initial task variables and assign dynamic item keys to
    /// selected items.
    /// </summary>
    public static void Task_Treat_DynamicVariable_Custom(ref String tag,
                                                        ref Task.DynamicOption handler,
                                                        ref Task.DynamicOptionPopulator populator,
                                                        ref String defaultValue,
                                                        ref Object defaultObject)
    {


        // set up our list of survivor choices
        tag = "injured_survivor";
        defaultValue = "an injured survivor";
        defaultObject = null;
        populator = new Task.DynamicOptionPopulator(DynamicVariablePopulator);
        // let the game know how to handle selected items.
        handler = new Task.DynamicOption(DynamicVariableHandler);
    }


    /// <summary>
    /// Generates a list of treatable survivors and sorts them by number of treatable injuries (i.e. more
    /// serious injuries first).
    /// </summary>
    /// <param name="_t"></param>
    /// <param name="options"></param>
    /// <returns></returns>
    public static void DynamicVariablePopulator(ref Task _t, ref Dictionary<String, Object> options)
    {

        SurvivorCollection treatableSurvivors = GetTreatableSurvivors( _t );

        foreach( Survivor s in treatableSurvivors ) {
            options.Add( s.Name, s );
        }

    }


    /// <summary>
    /// Handle the selection of a survivor for treatment - set the dynamic object value and get their name.
    /// </summary>
    /// <param name="_t"> Current task.</param>
    public static void DynamicVariableHandler(ref Task _t, ref Object data, ref String newValue)
    {
        Survivor s = (Survivor)data;
        String name = s.Name;

        newValue = name;
    }


    /// <summary>
    /// Logic for the turn tick. Attempts to treat the currently assigned patient. If the patient's
    /// dead or cannot be treated, chooses another one.
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_Treat_OnTurnTick(ref Task _t)
    {

        // debugging
        DebugHelper debugHelper = new DebugHelper( "TREAT DEBUG TURN TICK", 30 );
        EntryBuilder eb = new EntryBuilder( _t.Location );

        // get our current patient.
        Survivor patient = _t.GetDynamicVariableObject<Survivor>( "injured_survivor" );
        debugHelper.Add( "Patient", patient );


        // dead or no survivor set - choose a new one.
        if( patient == null || patient.Dead ) {
            SurvivorCollection treatableSurvivors = GetTreatableSurvivors( _t );
            
            debugHelper.Add( "Potential patients", treatableSurvivors );

            if( treatableSurvivors.Count > 0 ) {
                patient = treatableSurvivors[ 0 ];
                _t.SetDynamicVariableObject( "injured_survivor", patient );
                _t.SetDynamicVariable( "injured_survivor", patient.Name );


                debugHelper.Add( "New patient", patient );
                
            } else {
                // never mind this patient cannot be treated.
                debugHelper.Add( "New patient", "None found" );
                debugHelper.OutputToDebugger( );
                _t.AssignedSurvivors.Clear( );
                return;
            }
        }

        // are they any treatable medicine?
        String untreatableInjuryString = null;
        List<String> untreatableInjuries = new List<String>( );
        List<String> treatableInjuries = new List<String>( );
        foreach( Injury inj in patient.Injuries ) {

            if( !inj.Treated && GatherMedicine( _t, inj ) == null ) {
                if( !untreatableInjuries.Contains( inj.Name ) ) {
                    untreatableInjuries.Add( inj.Name );
                }
            } else if( !inj.Treated && GatherMedicine( _t, inj ) != null ) {
                if( !treatableInjuries.Contains( inj.Name ) ) {
                    treatableInjuries.Add( inj.Name );
                }
            }
        }

        debugHelper.Add( "Treatable injuries", HelperFunctions.GetStringSeq( treatableInjuries ) );
        debugHelper.Add( "Untreatable injuries", HelperFunctions.GetStringSeq( untreatableInjuries ) );


        if( treatableInjuries.Count == 0 && untreatableInjuries.Count > 0 ) {
            String injuryString = HelperFunctions.GetStringSeq( untreatableInjuries );
            untreatableInjuryString = patient.Name + "'s " + injuryString.ToLower( )
                + " cannot be fully treated because the right medical supplies aren't available at the "
                + _t.Location.Name.ToLower( ) + ". ";
        }

        String treatmentString = GetTreatmentString( _t, patient );
        if( treatmentString != null ) {
            eb.AddString( treatmentString );

            if( untreatableInjuryString != null ) {
                eb.AddString( untreatableInjuryString );
            }

        } else if( _t.AssignedSurvivors.Count == 1 && _t.AssignedSurvivors[ 0 ] == patient ) {
            if( untreatableInjuryString == null ) {
                eb.AddString( patient.Name + " is still trying to treat " + patient.HisHer( ).ToLower( ) + " injuries. " );
            } else {
                eb.AddString( untreatableInjuryString );
            }
        } else if( _t.AssignedSurvivors.Count > 0 ) {
            if( untreatableInjuryString == null ) {
                eb.AddString( _t.AssignedSurvivors.ToString( )
                    + " " + _t.AssignedSurvivors.IsAre( ).ToLower( )
                    + " still trying to treat " + patient.Name + "'s injuries. " );
            } else {
                eb.AddString( untreatableInjuryString );
            }
        }

        // remove this survivor from the assigned survivors if they can't be treated any more.
        if( treatableInjuries.Count == 0 && untreatableInjuries.Count == 0 ) {
            eb.AddString( patient.Name + " is all patched up. " );
            debugHelper.Add( "Turn end status", patient.Name + " is fully treated" );
            _t.AssignedSurvivors.Clear( );
        } else if( patient.Dead ) {
            debugHelper.Add( "Turn end status", patient.Name + " is dead" );
            _t.AssignedSurvivors.Clear( );
        } else if( GetTreatableSurvivors( _t ).Count == 0 ) {
            debugHelper.Add( "Turn end status", "No more treatable survivors" );
            _t.AssignedSurvivors.Clear( );
        } else {
            debugHelper.Add( "Turn end status", patient.Name + " is still being treated for some reason. " );
        }

        debugHelper.OutputToDebugger( );


        eb.AddString( TaskRelationshipReporter.GetRelationshipChangesSinceLastTurn( _t ) );

        eb.WriteToDiary( );
    }


    /// <summary>
    /// Generates a string reporting treatments for the turn.
    /// </summary>
    /// <param name="_t"></param>
    /// <returns></returns>
    private static String GetTreatmentString(Task _t, Survivor patient)
    {
        String text = null;

        // nothing treated this turn.
        if( !_t.Location.CustomValues.ContainsKey( "!treated_this_turn" ) ) {
            return null;
        }

        Dictionary<Injury, Item> treatedThisTurn = (Dictionary<Injury, Item>)_t.Location.CustomValues[ "!treated_this_turn" ];

        if( treatedThisTurn.Count == 0 ) {
            return null;
        }

        List<String> injuries = new List<String>( );
        List<String> medicines = new List<String>( );
        foreach( KeyValuePair<Injury, Item> v in treatedThisTurn ) {
            injuries.Add( v.Key.Name );
            medicines.Add( v.Value.Name );
        }
        
        String injuryString = HelperFunctions.GetStringSeq( injuries );
        String medicineString = HelperFunctions.GetStringSeq( medicines );

        SurvivorCollection sc = new SurvivorCollection( );
        sc.AddRange( _t.AssignedSurvivors );

        SurvivorCollection survivors = sc.SortBy( SurvivorManager.SurvivorCollection.SortMethods.Capability, _t );
        if( sc.Contains( patient ) ) {
            survivors.Remove( patient );
        }

        if( survivors.Count > 1 ) {
            Survivor Nurse = null;
            Nurse = survivors[ 0 ];
            survivors.Remove( Nurse );
            text = survivors.ToString( ) + " helped " + Nurse.Name + " treat " + patient.Name + "'s " + injuryString.ToLower( ) + " with a " + medicineString.ToLower( ) + ". ";
        } else if( survivors.Count == 1 ) {
            text = survivors[ 0 ].Name + " treated " + patient.Name + "'s " + injuryString.ToLower( ) + " with a " + medicineString.ToLower( ) + ". ";
        } else {
            text = patient.Name + " treated " + patient.HisHer( ).ToLower( ) + " " + injuryString.ToLower( ) + " with a " + medicineString.ToLower( ) + ". ";
        }

        _t.Location.CustomValues[ "!treated_this_turn" ] = new Dictionary<Injury, Item>( );

        if( medicines.Contains( "Packet of painkillers" ) ) {
            text += "It will offer temporary relief only, but at least " + patient.HeShe( ).ToLower( ) + " will be able to function better. ";
        }

        return text;
    }


    /// <summary>
    /// Adds treated injury to location custom values. Used for the diary entry.
    /// </summary>
    /// <param name="_t"></param>
    /// <param name="inj"></param>
    /// <param name="med"></param>
    private static void AddTreatedThisTurn(Task _t, Injury inj, Item med)
    {
        if( !_t.Location.CustomValues.ContainsKey( "!treated_this_turn" ) ) {
            _t.Location.CustomValues.Add( "!treated_this_turn", new Dictionary<Injury, Item>( ) );
        }

        Dictionary<Injury, Item> treatedThisTurn = (Dictionary<Injury, Item>)_t.Location.CustomValues[ "!treated_this_turn" ];

        if( !treatedThisTurn.ContainsKey( inj ) ) {
            treatedThisTurn[ inj ] = med;
        }

        _t.Location.CustomValues[ "!treated_this_turn" ] = treatedThisTurn;
    }


    /// <summary>
    /// Function that echoes processing. Logic that is to be called once per day within game ticks.
    /// </summary>
    /// <param name="_t"></param>
    public static Boolean Task_Treat_OnSimulationTick(ref Task _t)
    {

        // debugging
        DebugHelper debugHelper = new DebugHelper( "TREAT DEBUG SIM TICK", 30 );


        SurvivorCollection treatableSurvivors = GetTreatableSurvivors( _t );


        if( treatableSurvivors.Count == 0 ) {
            debugHelper.Add( "Stopping sim tick", "No treatable survivors" );
            debugHelper.OutputToDebugger( );
            return false;
        }

        // get our current patient
        Survivor patient = _t.GetDynamicVariableObject<Survivor>( "injured_survivor" );
        
        // no patient? choose a new one
        if( patient == null || patient.Dead ) {
            patient = GetTreatableSurvivors( _t )[ 0 ];
            debugHelper.Add( "Getting new patient", patient );
        }

        debugHelper.Add( "Current patient", patient );

        // remove patient from other tasks
        foreach( Task t in _t.Location.ActiveTasks ) {
            if( t != _t && t.AssignedSurvivors.Contains( patient ) ) {
                t.AssignedSurvivors.Remove( patient );


                if( t.IsIdleTask ) {
                    patient.SuppressIdleTaskAssignmentInHours = 2;
                }


                DiaryManager.AddEntry( new StaticDiaryEntry(

                    patient.Name + " stopped " + t.Gerund.ToLower( ) + " so " + patient.HeShe( ).ToLower( ) + " could be treated. ",
                    _t.Location,
                    DiaryEntry.DiaryEntryPriorities.None

                ) );


                debugHelper.Add( "Removing " + patient.Name + " from idle task", t.Gerund );
            }
        }

        // suppress patient idle status
        if( patient != null ) {
            patient.SuppressIdleTaskAssignmentInHours = 2;
        }

        // doctors who will perform treat operation
        SurvivorCollection doctors = _t.AssignedSurvivors;
        debugHelper.Add( "Doctors", doctors );

        foreach( Survivor doctor in doctors ) {
            debugHelper.Add( "Current doctor", doctor );
            // get viable treatments
            Injury inj = GetWorstTreatableInjury( _t, patient );

            // yes! this is repeated from above but it should hopefully accomodate treating multiple injuries at a hospital
            if( inj != null ) {

                debugHelper.Add( "Injury to treat", inj.Name );


                TaskCalculator calculator = new TaskCalculator( _t, 25, 95, 1 );


                // hospital bonus
                if( _t.Location.LocationType == LocationManager.LocationTypes.Hospital ) {
                    calculator.AddCustomModifier( "Hospital bonus", 0.50f );
                }


                // harder injuries are harder to treat
                float injuryTypeModifier = 0;
                if( inj.InjuryMagnitude == Injury.InjuryMagnitudes.Critical || inj.InjuryMagnitude == Injury.InjuryMagnitudes.Critical ) {
                    injuryTypeModifier = 1.00f;
                } else if( inj.InjuryMagnitude == Injury.InjuryMagnitudes.Serious ) {
                    injuryTypeModifier = 0.90f;
                } else if( inj.InjuryMagnitude == Injury.InjuryMagnitudes.Serious ) {
                    injuryTypeModifier = 0.80f;
                } else if( inj.InjuryMagnitude == Injury.InjuryMagnitudes.Moderate ) {
                    injuryTypeModifier = 0.60f;
                } else if( inj.InjuryMagnitude == Injury.InjuryMagnitudes.Minor ) {
                    injuryTypeModifier = 0.20f;
                }
                calculator.AddCustomModifier( "Injury type modifier", injuryTypeModifier );


                // add survivor task-specific effectiveness
                calculator.AddSurvivorEffectivenessBonus( doctor );
                // add modifier based on number of corpses
                calculator.AddCorpseToRoomRatioModifier( 2.5f );
                // add modifier from rel with other survivors.
                calculator.AddRelationshipPenalty( 0.5f );

                Boolean result = calculator.RollAndAdjustRelationships( );

                if( result ) {
                    TreatInjury( _t, inj, patient );
                }

                debugHelper.Add( calculator.GetChallengeResultSummary() );
            } else {
                debugHelper.Add( "No injury to treat" );
            }
        }


        debugHelper.OutputToDebugger();

        return false;
    }


    /// <summary>
    /// This function evaluates logic to treat an injury and either returns an appropriate
    /// medicine or nulls out if no appropriate injury is available.
    /// </summary>
    /// <param name="task"></param>
    /// <returns></returns>
    private static Item GatherMedicine( Task _t, Injury inj )
    {

        ItemCollection medicineList = _t.Location.GetAllItems().GetItemsOfType( Item.GameItemTypes.Medicine ).GetItemsOfVisibility( Item.ItemDistributionRule.GameItemVisibility.Obvious );

        ItemCollection specificMedicineList = new ItemCollection();
        ItemCollection painkillerList = new ItemCollection();

        foreach( Item med in medicineList ) {

            Item.MedicineProperties mp = med.GetProperty<Item.MedicineProperties>();

            foreach( String treatsInjury in mp.TreatsInjuries ) {
                if( treatsInjury.ToLower() == inj.Name.ToLower() ) {
                    if( med.Name != "Packet of painkillers" ) {
                        specificMedicineList.Add( med );
                    } else {
                        painkillerList.Add( med );
                    }
                }
            }
        }

        if( specificMedicineList.Count > 0 ) {
            return specificMedicineList[ 0 ];
        } else if( painkillerList.Count > 0 ) {
            return painkillerList[ 0 ];
        }

        return null;
    }


    /// <summary>
    /// Treats the given injury.
    /// </summary>
    /// <param name="_t"></param>
    /// <param name="inj"></param>
    private static Boolean TreatInjury( Task _t, Injury inj, Survivor patient )
    {
        Item med = GatherMedicine( _t, inj );
        if( med != null ) {
            patient.TreatInjury( med, inj );

            AddTreatedThisTurn( _t, inj, med );


            tracker.IncrementItemUsage( med );
            tracker.IncrementTaskVariable( tracker_key_injuries );

            return true;
        }
        return false;
    }


    private static Injury GetWorstTreatableInjury(Task _t, Survivor s)
    {
        List<Injury> injuries = s.GetInjuriesOrderedByMagnitude();


        Log.Write( s.Name + "'s injuries: " + injuries.Count );

        foreach( Injury i in injuries ) {

            Log.Write( i.Name + ", treated: " + i.Treated );

            if( !i.Treated && GatherMedicine( _t, i ) != null ) {
                return i;
            }
        }

        return null;
    }



    /// <summary>
    /// Called very first time this task is run (including in save game import).
    /// </summary>
    /// <param name="_t"></param>
    public static void Task_Treat_OnFirstRun(ref Task _t)
    {
        
    }
}
