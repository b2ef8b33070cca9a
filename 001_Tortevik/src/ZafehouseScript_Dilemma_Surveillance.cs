using System;
using System.Collections.Generic;
using System.Linq;

using Tortevik;
using static Tortevik.LocationManager;
using static Tortevik.SurvivorManager;
using static Tortevik.EventsManager;
using static Tortevik.GameManager;
using static Tortevik.ItemManager;
using static Tortevik.MapManager;
using static Tortevik.TaskManager;
using static Tortevik.AudioManager;

public class ZafehouseScript_Dilemma_Surveillance
{
	// SETTINGS
	// - The number of sensors to activate if the player is successful.
	private static int numSensors = 5;

	// - The number of locations to make massively loud if the player fails.
	private static int numNeighbours = 3;

	// - Loudness at the original location
	private static Loudness centreLocLoudness = Loudness.VeryHigh;
	
	// - Loudness at neighbouring locations
	private static Loudness neighbourLoudness = Loudness.VeryHigh;

	// -The location type that the dilemma must trigger at.
	private static LocationTypes dilemmaLocType = LocationTypes.PoliceStation;

	// - The location types in which the sensors may activate.
	private static List<LocationTypes> acceptableLocationTypesForSensors = new List<LocationTypes>() {
		LocationTypes.House, 
		LocationTypes.Store, 
		LocationTypes.Store, 
		LocationTypes.Factory,
		LocationTypes.Compound, // bunker
		LocationTypes.Bank
	};
	
	// - The game modes in which the dilemma can occur
	private static List<GameModes> gameModes = new List<GameModes> {
		GameManager.GameModes.Rescue,
		GameManager.GameModes.Repair, 
		GameManager.GameModes.Survive
	};
	
		// - The base chance of a random dilemma occuring, making no changes to 
	// the base chance.
	// This is a final probability -- that is, after passing the test,
	// the dilemma has teh specificed chance of firing.
	private static float baseChance = 0.005f;
	
	// - Boost the chance of an event if an Exploration task is active at any 
	// location. The boost based on how many people are searching, and how
	// effective they are.
	private static bool searchBoost = true;
	
	// - The names of tasks that might boost the chance of an event firing
	private static List<string> searchTaskNames = new List<string> {"SearchRooms", "Explore"};
	
	// -Changes the way that dilemmas are calculated.
	// if "true" then the probability that a dilemma will fire approaches 1 as
	// the survivor's stay increases. Otherwise, as time rolls on the survivors
	// have the same probability of stumbling on the dilemma (baseChance)
	private static bool probabilityApproachesOne = true;
	
	// If the above is true, then the Stay Duration of a survivor determines
	// whether the dilemma occurs. The maximum time the survivor may stay, in 
	// hours, that is needed for the dilemma to fire at probability 1.
	private static int maxTimeNeededInHours = 7 * 24;
	
	// if the above is true, then the dilemma probability does not increase in
	// a linear fashion. The probability is calculated as (totaltime / maxtime)^c
	// -- if "1", it is linear.
	// -- if "0", the probability jumps to the maximum as soon as the Survivor
	// Stay Duration exceeds 0
	// -- if "2", the probability will be proportional to the square of the survivor
	// -- if "3" the probability will be proportional to the cube of the survivor
	// -- etc.
	private static double powerCurve = 3.0;
	
	// Settings for the hack
	// - The maximum stat score that can be attained 
	// (lower the value, the better the chance)
	private static int skillCeiling = 10;
	
	// - Should the chance be affected by survivors' relationships?
	private static bool factorRelationships = true;
	
	// If the above is true, what is the impact, between 0 and 1, of this.
	private static float relationshipImpact = 0.5f; 
	

	public static List<string> Dilemma_Surveillance_Initialise(ref Dilemma _d)
	{
		List<string> _l = new List<string>();
		_l.Add("SurveillanceAnswer");
		_l.Add("SurveillanceAnswer2");

		// This flag prevents the dilemma from firing again
		GameState.Globals["Surveillance_Completed"] = false;
		
		_d.PhotoTexture = InterfaceManager.TextureAssets["dilemma_surveillance_1.jpg"];
		
		return _l;
	}
	
	public static bool Dilemma_Surveillance_Conditions(ref Dilemma _d)
	{
		// Only fire if the game mode matches the dilemma settings
		if(!gameModes.Contains(GameState.GameMode)) {
			return false;
		}
		
		if((bool)GameState.Globals["Surveillance_Completed"]) {
			return false; // Already fired earlier
		}
		
		// Only fire at 45 minutes past the hour
		if(GameManager.CurrentDate.Minute != 45) {
			return false;
		}

		// We need a security office in which there is at least one survivor
		// and no zombies.
		Location _loc = GameState.Locations.AllLocations.Where(delegate(Location loc) {
			return loc != null &&
				loc.LocationType == dilemmaLocType &&
				loc.Survivors.Count > 0 &&
				loc.GetZombieCount() <= 0; 
		}).FirstOrDefault();
		
		if(_loc == null) {
			// No suitable security office -- fail straight away.
			return false;
		}

		// now we run the probability tests
		
		float _chance = baseChance;
		
		if(probabilityApproachesOne) {
			_chance = (float)Math.Pow(_loc.TotalStayDuration/60f, powerCurve) / (float)Math.Pow(maxTimeNeededInHours, powerCurve);
		}

		if(searchBoost) {
			float _exploration = _loc.ActiveTasks.Where(delegate(Task t) { 
				return searchTaskNames.Contains(t.Name);
			}).Select(delegate(Task t) {
				return t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(t);
			}).DefaultIfEmpty(1f).Average();
			
			_chance *= Math.Max(1f, _exploration);
		} 
		
		DebugManager.Log.Write("TIME :  " +(_loc.TotalStayDuration/60f));
		DebugManager.Log.Write("CHANCE: " + _chance);
		
		// Roll the dice
		float _roll = (float)GameManager.Random.NextDouble();
		
		DebugManager.Log.Write("ROLL:   "+ _roll);
		
		if(_roll < _chance) {
			_d.Location = _loc;
			GameState.Globals["Surveillance_Completed"] = true;
			return true;
		}
		
		return false;
	}
	
	public static string Dilemma_Surveillance_ShortDescription(ref Dilemma _d)
	{
		return "Surveillance";
	}
	
	public static string Dilemma_Surveillance_LongDescription(ref Dilemma _d)
	{
		if(_d.Location == null) {
			_d.Location = GameState.Locations.SelectedLocation;
		}

		EntryBuilder entryBuilder = new EntryBuilder(_d.Location);

		string _we = _d.Location.Survivors.Count() > 1 ? "We" : _d.Location.Survivors.First().HeShe();

		entryBuilder.AddString(_d.Location.Survivors.Random().Name+" stumbled on a security system at the "+_d.Location.Name.ToLower()+". ");
		entryBuilder.AddString("The system is about to lock down for good, but if "+_we.ToLower()+" "+(_d.Location.Survivors.Count() > 1 ? "act" : "acts") +" now, "+_we.ToLower()+" might be able to activate sensors around the town. ");
		entryBuilder.AddString("If "+_we.ToLower()+" "+(_d.Location.Survivors.Count() > 1 ? "fail" : "fails") +", who knows what will happen. ");
		
		Survivor _s1 = _d.Location.Survivors.OrderByDescending(delegate(Survivor s) { return s.Statistics.Wits.Full; }).First();
		float _chance = CalculateChance(_d.Location.Survivors);
		
		string _st = "an even chance of success";
		
		if(_chance > 0.7f) {
			_st = "a good chance of hacking in";
		} else if(_chance < 0.3) {
			_st = "a low chance of hacking in";
		}
		
		entryBuilder.AddString(_s1.Name +" has "+_st+". ");

		return entryBuilder.GetCompleteEntryAsString();
	}
	
	public static string Dilemma_Surveillance_OnClick(ref Dilemma _d)
	{
		return null;
	}

	public static string Dilemma_SurveillanceAnswer_ShortDescription(ref Dilemma _d)
	{
		return "Try to activate sensors.";
	}
	
	public static string Dilemma_SurveillanceAnswer_OnClick(ref Dilemma _d)
	{
		EntryBuilder entryBuilder = new EntryBuilder(_d.Location);
		entryBuilder.AddString(GetDiaryIntro(ref _d));
		
		Survivor _smostwits = _d.Location.Survivors.OrderByDescending(delegate(Survivor s) { return s.Statistics.Wits.Full; }).First();
		bool _hackOutcome = IsHackSuccessful(_d.Location.Survivors);
		
		string _st = "It was now or never. "+_smostwits.Name+" tried to hack into the system. ";
		
		if(_hackOutcome) {
			_st += "After a few long minutes, "+_smostwits.HeShe().ToLower()+" was in. ";
			
			List<Location> _sensorLocs = GetSensorLocations();

			DistributeSensors(_sensorLocs);

			_st += Utility.ToWord(_sensorLocs.Count)+" sensors are now active, showing us the location of zombies. ";
		} else {
			_st += "After a few long minutes, it was clear "+_smostwits.HeShe().ToLower()+" wasn't going to get in. ";
			
			_st += "Before the system shutdown completely, an alarm sounded. The whole area will be crawling with zombies in an hour. ";
			
			List<Location> _neighbours = GetNeighbours(_d.Location);
			
			MakeMassiveNoiseInVicinity(_neighbours, _d.Location);
			
			AudioManager.Play("dilemma_surveillance_alarm", VolumeLevels.Full); 
		}
		
		entryBuilder.AddString(_st);
		
		entryBuilder.WriteToDiary();
		
		return null;
	}

	public static string Dilemma_SurveillanceAnswer2_ShortDescription(ref Dilemma _d)
	{
		return "Leave it alone.";
	}

	public static string Dilemma_SurveillanceAnswer2_OnClick(ref Dilemma _d) {
		EntryBuilder entryBuilder = new EntryBuilder(_d.Location);
		entryBuilder.AddString(GetDiaryIntro(ref _d));

		entryBuilder.WriteToDiary();
		return null;
	}
	
	private static float CalculateChance(SurvivorCollection ss) {
		
		Survivor _smostwits = ss.OrderByDescending(delegate(Survivor s) { return s.Statistics.Wits.Full; }).First();
		float _clampedWits = _smostwits.Statistics.Wits.Full.Clamp(0, skillCeiling);
		
		float _skill = (_clampedWits / skillCeiling);
		
		if(factorRelationships) {
			float _relChange = ((ss.GetAverageRelationshipScore()/5f) * _skill) - _skill;
			
			_relChange *= relationshipImpact;
			
			_skill += _relChange;
		}
		
		return _skill.Clamp(0f, 1f);
	}
	
	private static bool IsHackSuccessful(SurvivorCollection ss) {
		return GameManager.Random.NextDouble() < CalculateChance(ss);
	}
	
	private static List<Location> GetSensorLocations() {
		return GameState.Locations.AllLocations.Where(delegate(Location loc) { 
			return loc != null && 
				!loc.Inaccessible && 
				acceptableLocationTypesForSensors.Contains(loc.LocationType); 
		}).OrderBy(delegate(Location loc){
			return GameManager.Random.NextDouble();
		}).Take(numSensors).ToList();
	}
	
	private static void DistributeSensors(List<Location> locs) {
		
		foreach(Location l in locs) {
			// clone a sensor
			Item _item = ItemDatabase.GetItemWithName("Motion sensor").Clone(true);
			_item.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious;			
			l.AddItem(_item);
			
			if(l.GetMapSymbolState() == Location.MapSymbolStates.None) {
				l.SetMapSymbolState(Location.MapSymbolStates.Dashed);
			}
			
			if(!l.GetQuestionMarkState() && !l.GetCrossMarkState()) {
				l.SetQuestionMarkState(true);
			}

			if(l.TooltipText.Length > 0) {
				l.TooltipText += "\n\n";
			}
			l.TooltipText += "A motion sensor was activated at this location.";
			
			l.ShowTooltip = true;
		}
	}
		
	private static List<Location> GetNeighbours(Location centreLocation) {
		return LocationManager.GetRandomLocationsFromLocationByDistance(centreLocation, LocationSearchDistance.Neighbour)
			.Take(numNeighbours).ToList();
	}
	
	private static void MakeMassiveNoiseInVicinity(List<Location> neighbours, Location centreLoc) {
		
		centreLoc.MakeMassiveNoise(centreLocLoudness);
		
		neighbours.ForEach(delegate(Location loc) {
			loc.MakeMassiveNoise(neighbourLoudness);
		});
	}
	
	private static string GetDiaryIntro(ref Dilemma _d) {
		EntryBuilder _eb = new EntryBuilder(_d.Location);
		
		string _we = _d.Location.Survivors.Count() > 1 ? "We" : _d.Location.Survivors.First().HeShe();

		_eb.AddString(_d.Location.Survivors.Random().Name+" stumbled on a security system at the "+_d.Location.Name.ToLower()+". ");
		_eb.AddString("The system was about to lock down for good, but if "+_we.ToLower()+" acted quickly, "+_we.ToLower()+" had a chance to activate sensors around the town. ");
	

		return _eb.GetCompleteEntryAsString();
	}
	
	public static void DebugForce24Hour() {
		maxTimeNeededInHours = 24;
	}
}
