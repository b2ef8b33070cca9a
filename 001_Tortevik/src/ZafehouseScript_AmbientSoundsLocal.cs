/*
 * Every 60 game minutes, plays a zombie ambience clip for the selected location if it has
 * survivors. The clip depends on how many zombies are inside and next to that location. The volume
 * depends on whether any zombies are inside and whether it is day. Initialise delays the first
 * trigger by an hour, and OnTrigger reschedules itself by the same hour each time.
 */
using System;
using Tortevik;

public class ZafehouseScript_AmbientSoundsLocal
{
	public static void PeriodicEvent_AmbientSoundsLocal_Initialise (ref DateTime first_trigger_date)
	{
		first_trigger_date = first_trigger_date.AddMinutes (60);
	}
	
	public static void PeriodicEvent_AmbientSoundsLocal_OnTrigger (ref DateTime next_trigger_date)
	{
		foreach (var l in GameState.Locations.AllLocations) 
		{
			// Only the selected location with at least one survivor gets a sound; every other
			// location is skipped.
			if (l == GameState.Locations.SelectedLocation && l.Survivors.Count > 0)
			{
				PlayZombieSound(l);
			}
		}
		next_trigger_date = next_trigger_date.AddMinutes (60);
	}

	static void PlayZombieSound(LocationManager.Location loc)
	{
		// Adjacent zombies plus those at this location; e.g. 3 adjacent and 8 inside gives 11,
		// which picks the medium clip.
		var zCount = loc.GetAdjacentZombies(LocationManager.Location.ZombieFilters.All).Count;
		zCount += loc.GetZombieCount ();
		string s = null;

		if (zCount >= 2 && zCount < 10) {
			s = "amb_5_zom_sm";
		} else if (zCount >= 10 && zCount < 20) {
			s = "amb_3_zom_med";
		} else if (zCount >= 20) {
			s = "amb_4_zom_high";
		}

		// Fewer than two zombies leave s null, so nothing plays.
		if (s != null) 
		{
			// Zombies inside play loud; otherwise adjacent ones play at medium volume by day and
			// low by night.
			if (loc.GetZombieCount () > 0) 
			{
				AudioManager.Play (s, AudioManager.VolumeLevels.High);
			} 
			else if (GameState.Time.IsDay) 
			{
				AudioManager.Play (s, AudioManager.VolumeLevels.Medium);
			}
			else 
			{
				AudioManager.Play (s, AudioManager.VolumeLevels.Low);
			}
		}
	}
}
