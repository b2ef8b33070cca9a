/*
 * Holds rescue-mode settings as public static fields: day and hour bounds, the rescue and vehicle
 * locations, weather frequencies, rain timing and rumour fade delays. MaxRainDuration and
 * MaxRainDelay are drawn once, when the class is first initialised.
 */
using System;

using Tortevik;
using static Tortevik.LocationManager;

public class RescueVariables {

public static int MinimumDay = 4;
public static int MaximumDay = 7;
public static int MinimumHour = 0;
public static int MaximumHour = 23;
public static Location RescueLocation = null;
public static Location VehicleLocation = null;

    public static float RainFrequency = 0.33f;
    public static float StormFrequency = 0.5f;
    
    public static int MaxRainDuration = GameManager.Random.Next(8, 16);
    public static int MaxRainDelay = GameManager.Random.Next(16, 24);

	public static int rumourFadeDelayMin = 5;
	public static int rumourFadeDelayMax = 7;

    public static String HardwareTestString = null;

}
