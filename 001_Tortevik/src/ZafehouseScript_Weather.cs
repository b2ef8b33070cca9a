using System;
using System.Linq;
using System.Collections.Generic;
using System.Windows.Forms;
using Tortevik;

/// <summary>
/// Set globals for rain behaviour
/// </summary>
public class ZafehouseScript_Weather
{
    public static void PeriodicEvent_Weather_Initialise(ref DateTime first_trigger_date)
    {
        // set to check once an hour
        first_trigger_date = first_trigger_date.AddHours(1);

        GameState.Environment.SetWeather(GameState.Environment.WeatherStates.Normal);

        // number of consecutive hours it's rained
        if (!GameState.Globals.ContainsKey("RainDuration")) GameState.Globals["RainDuration"] = 0;
        // number of consecutive hours it's been clear (used for checking against rain start chance)
        if (!GameState.Globals.ContainsKey("LastRainfall")) GameState.Globals["LastRainfall"] = 24;
        // hour of the day at which rain may start

        if (!GameState.Globals.ContainsKey("RainStartHour")) GameState.Globals["RainStartHour"] = Tortevik.GameManager.Random.Next(0, 23);
    }

    public static void PeriodicEvent_Weather_OnTrigger(ref DateTime next_trigger_date)
    {
        // set to check once an hour
        next_trigger_date = next_trigger_date.AddMinutes(60);

        // get the location with the most survivors
        var chosen_loc = GameState.Locations.AllLocations.ToList().OrderByDescending(loc => loc.Survivors.Count).First();

        // set up an error reporter for missing values
        Tortevik.DebugManager.ErrorReporter testing = new Tortevik.DebugManager.ErrorReporter("PeriodicEvent_Weather_OnTrigger");

        //check the location and globals are actually there
        testing.SubmitForNullCheck("Reporting location", chosen_loc);
        testing.SubmitForNullCheck("RainDuration", GameState.Globals["RainDuration"]);
        testing.SubmitForNullCheck("LastRainfall", GameState.Globals["LastRainfall"]);
        testing.SubmitForNullCheck("RainDays", GameState.Globals["RainDays"]);
        testing.SubmitForNullCheck("StormNights", GameState.Globals["StormNights"]);
        testing.SubmitForNullCheck("MaxRainDuration", GameState.Globals["MaxRainDuration"]);
        testing.SubmitForNullCheck("MaxRainDelay", GameState.Globals["MaxRainDelay"]);
        testing.SubmitForNullCheck("RainStartHour", GameState.Globals["RainStartHour"]);

        //check for errors loading the globals
        testing.GenerateReportAndThrowError();

        //get data about the current time in game
        int days_since_start = (int)(GameManager.CurrentDate - GameManager.StartDate).TotalDays;
        int hour_of_day = GameManager.CurrentDate.Hour;

        //get data about the current level of rain
        int consecutive_days_of_rain = (int)GameState.Globals["RainDuration"];
        int consecutive_hours_of_clear = (int)GameState.Globals["LastRainfall"];

        if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Raining || GameState.Environment.Weather == GameState.Environment.WeatherStates.Storming)
        {
            consecutive_days_of_rain += 1;
            GameState.Globals["RainDuration"] = consecutive_days_of_rain;

            consecutive_hours_of_clear = 0;
            GameState.Globals["LastRainfall"] = consecutive_hours_of_clear;
        }
        else if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Normal)
        {
            consecutive_hours_of_clear += 1;
            GameState.Globals["LastRainfall"] = consecutive_hours_of_clear;

            consecutive_days_of_rain = 0;
            GameState.Globals["RainDuration"] = consecutive_days_of_rain;
        }

        // rain and storm chances and durations
        Dictionary<int, bool> days_might_rain = (Dictionary<int, bool>)GameState.Globals["RainDays"];
        Dictionary<int, bool> nights_might_storm = (Dictionary<int, bool>)GameState.Globals["StormNights"];

        /// Stop the rain / storm if we're fed up
        if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Raining || GameState.Environment.Weather == GameState.Environment.WeatherStates.Storming)
        {
            // the rain clears up
            if (consecutive_days_of_rain > (int)GameState.Globals["MaxRainDuration"])
            {
                // be clear
                GameState.Environment.SetWeather(GameState.Environment.WeatherStates.Normal);

                // log it
                if (chosen_loc != null)
                {
                    var weather_image = InterfaceManager.WeatherPhotos[GameState.Environment.WeatherStates.Normal];

                    if (!GameState.Time.IsDay)
                        weather_image = InterfaceManager.WeatherPhotos[GameState.Environment.WeatherStates.NormalNight];

                    DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(weather_image, chosen_loc));
                    DiaryManager.AddEntry(chosen_loc, "The rain is easing up. It'll be easier to move around now. ");
                }
            }
            /// Start a storm
            else if (nights_might_storm.ContainsKey(days_since_start) && nights_might_storm[days_since_start] && !GameState.Time.IsDay && GameState.Environment.Weather != GameState.Environment.WeatherStates.Storming)
            {
                GameState.Environment.SetWeather(GameState.Environment.WeatherStates.Storming);

                if (chosen_loc != null)
                {
                    DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(InterfaceManager.WeatherPhotos[GameState.Environment.WeatherStates.Storming], chosen_loc));
                    DiaryManager.AddEntry(chosen_loc, "A storm is coming. Zombies won't care, but hopefully it'll dissuade others from attacking us. ");
                }
            }
        }
        /// Start more rain
        else
        {
            if (GameState.Environment.Weather == GameState.Environment.WeatherStates.Normal && consecutive_hours_of_clear > (int)GameState.Globals["MaxRainDelay"] && days_might_rain.ContainsKey(days_since_start) && (int)GameState.Globals["RainStartHour"] == hour_of_day)
            {
                // start raining if today is a rain day, and pick the hour for the next rainfall
                if (days_might_rain[days_since_start])
                {
                    GameState.Globals["RainStartHour"] = Tortevik.GameManager.Random.Next(0, 23);
                    GameState.Environment.SetWeather(GameState.Environment.WeatherStates.Raining);

                    if (chosen_loc != null)
                    {
                        DiaryManager.AddEntry(new DiaryManager.PhotoDiaryEntry(InterfaceManager.WeatherPhotos[GameState.Environment.WeatherStates.Raining], chosen_loc));
                        DiaryManager.AddEntry(chosen_loc, "It's starting to rain. It'll be harder to move around and our visibility is limited, but at least the rain will dampen the noise from the house. ");
                    }
                }
            }
        }
    }
}
