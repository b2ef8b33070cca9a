/*
 * Holds global balance values as public static fields for other code to read. These cover zombie
 * stat ranges, noise dampening multipliers, hourly survivor stat changes and starting survivor
 * counts. The per-location-type zombie seed modifiers start empty and are filled only by
 * SetupTweakables.
 */
using System.Collections.Generic;
using System.Linq;
using Tortevik;
using static Tortevik.LocationManager;

public class Tweakables  {
    
    public static int MinimumZombieStrength = 6; // from 0
    public static int MaximumZombieStrength = 10; // to 10
    
    public static int MinimumZombieAccuracy = 40; // from 0
    public static int MaximumZombieAccuracy = 60; // up to 100
    
    public static int MinimumZombieSpeed = 80; // from 70
    public static int MaximumZombieSpeed = 95; // up 95

    public static int MaximumZombieLimbHealth = 30; // up to 100%
    public static int MinimumZombieAttacksBeforeCriticalInjuries = 2; // at least 2
    
    public static bool DisableDeveloperMode = false;
    public static bool SpecialDebugMode = false;
    public static int StartingSurvivors = 5;
    public static float DampenNoiseSecuredBonus = 0.25f;
    public static float DampenNoiseFortifiedBonus = 0.5f; // multiplies the loudness; lowers it by 50%

    public static float StaminaLossPerHour = 0.0f;
    public static float HungerLossPerHour = 2.7f;
    public static float FilthGainPerHour = 1.0f;

    public static int SoleSurvivorMinSurvivorPoolCount = 9;
    public static int SoleSurvivorMaxSurvivorPoolCount = 9;

    public static float ZombieSeedModifierForSurviveGameModeBase = 1.0f;

    public static Dictionary<LocationTypes, float> ZombieSeedModifierForSurviveGameModeByLocationType = new Dictionary<LocationManager.LocationTypes, float>();
    
    /// <summary>
    /// Uses Dictionary.Add, so a second call throws ArgumentException on the repeated keys.
    /// Location types not added here have no entry in the map, so a lookup for them must handle a
    /// missing key.
    /// </summary>
    public static void SetupTweakables()
    {
        ZombieSeedModifierForSurviveGameModeByLocationType.Add(LocationManager.LocationTypes.House, 0.1f);
        ZombieSeedModifierForSurviveGameModeByLocationType.Add(LocationManager.LocationTypes.Hotel, 0.5f);
        ZombieSeedModifierForSurviveGameModeByLocationType.Add(LocationManager.LocationTypes.Warehouse, 0.5f);
    }

}
