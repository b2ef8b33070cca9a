/*
 * Runs a Rescue-mode dilemma in which one powerful zombie strikes a location where survivors have
 * stayed, and offers three answers: fight, run, or burn the place. Its state lives in
 * GameState.Globals under MobyDick_* keys. Initialise resets those keys, Conditions decides
 * whether and when the strike fires and reschedules the next one, and the answer handlers either
 * record a refusal or set the killed flag. The static d_location and tracker carry state between
 * calls, so Initialise must run before anything that uses tracker, and LongDescription must run
 * before the answer handlers and QuickCombat, which read d_location. QuickCombat simulates the
 * fight and turns the result into diary text through the ranking and lookup helpers below it.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Tortevik;
using System.Windows.Forms;
using Location = Tortevik.LocationManager.Location;
using Survivor = Tortevik.SurvivorManager.Survivor;
using Injury = Tortevik.SurvivorManager.Injury;
using Item = Tortevik.ItemManager.Item;
using BattleNarrativeParser = Tortevik.BattleManager.BattleNarrativeParser;

/// <summary>
/// Every member is static, so the location and tracker below persist between the separate dilemma
/// callbacks.
/// </summary>
public class ZafehouseScript_Dilemma_MobyDickStrike
{
	
	/// <summary>
	/// LongDescription sets this field. Answer3's label, every OnClick, QuickCombat and the helpers
	/// that walk d_location.Survivors then read it, and it is null until LongDescription runs.
	/// </summary>
	static Location d_location = null;
	/// <summary>
	/// Fetched in Initialise. Every answer handler and QuickCombat store their choice and battle
	/// data in it.
	/// </summary>
	static DilemmaTracker tracker = null;
	
	/// <summary>
	/// Conditions returns false for any mode not in this list, so the dilemma can only appear in
	/// Rescue.
	/// </summary>
	static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>(){GameManager.GameModes.Rescue};
	
	/// <summary>
	/// Writes the MobyDick_* globals to the debugger as one entry. Each cast assumes the key
	/// already holds a value of that type.
	/// </summary>
	public static void OutputDilemmaStatus()
	{
		EntryBuilder diary_entry = new EntryBuilder();
		diary_entry.AddString("--- MobyDickStrike Status ---");
		diary_entry.AddString("Moby Dick killed: "+(bool)GameState.Globals["MobyDick_Killed"]);
		diary_entry.AddString("Refusals: "+(int)GameState.Globals["MobyDick_Refusals"]);
		diary_entry.AddString("Last refusal: "+((DateTime)GameState.Globals["MobyDick_Refusal_Date"]).ToString());
		diary_entry.AddString("Strike delay (days): "+(int)GameState.Globals["MobyDick_StrikeDelay"]);
		diary_entry.AddString("Strike hour: "+(int)GameState.Globals["MobyDick_StrikeHour"]);
		string target = "No target";
		// The target can be null here because Conditions clears it at the start of every call and
		// sets it only when a location qualifies.
		if(GameState.Globals["MobyDick_TargetLocation"] != null){
			target = ((Location)GameState.Globals["MobyDick_TargetLocation"]).GetNameAndAddress();
		}
		diary_entry.AddString("Target location: "+target);
		diary_entry.AddString("Spotted: "+(bool)GameState.Globals["MobyDick_Spotted"]);
		diary_entry.WriteToDebugger();
	}
	
	/// <summary>
	/// Looks up the tracker, resets the strike state and returns the three answer keys. Each key
	/// matches a Dilemma_&lt;key&gt;_ShortDescription and _OnClick pair further down.
	/// </summary>
	public static List<string> Dilemma_MobyDickStrike_Initialise(ref EventsManager.Dilemma _d)
	{
		tracker = Trackers.GetDilemmaTracker(_d.ShortDescription);
		
		List<string> answers =  new List<string>() {  "MobyDickStrikeAnswer", "MobyDickStrikeAnswer2", "MobyDickStrikeAnswer3" };
		
		// Clear all Moby Dick vars
		GameState.Globals["MobyDick_Killed"] = false;
		GameState.Globals["MobyDick_Refusals"] = 0;
		// These are the starting delay in days and the strike hour. Conditions later lengthens the
		// delay, subtracts refusals from it, and can move the hour.
		GameState.Globals["MobyDick_StrikeDelay"] = GameManager.Random.Next(5, 7);
		GameState.Globals["MobyDick_StrikeHour"] = GameManager.Random.Next(12, 22);
		GameState.Globals["MobyDick_TargetLocation"] = null;
		GameState.Globals["MobyDick_Spotted"] = false;
		
		_d.PhotoTexture = InterfaceManager.TextureAssets["mobydickfight_2_door.jpg"];
		return answers;
	}
	
	public static bool Dilemma_MobyDickStrike_Conditions(ref EventsManager.Dilemma _d)
	{
		if(!gameModes.Contains(GameState.GameMode)){
			return false;
		}
		
		// Set to null immediately, then set inside the for loop - this stops the dilemma firing when no 
		// target is available
		GameState.Globals["MobyDick_TargetLocation"] = null;
		
		// She could be killed before we find her
		if((bool)GameState.Globals["MobyDick_Killed"]){ return false; }
		
		// She doesn't exist until the preceding encounter has been completed
		if(!(bool)GameState.Globals["MobyDick_Completed"]){ return false; }
		
		// When the window is open, Spotted is cleared before any location is checked. It is
		// cleared again just before returning true.
		if(HelperFunctions.AttackWindowOpen((int)GameState.Globals["MobyDick_StrikeDelay"],(int)GameState.Globals["MobyDick_StrikeHour"])){
			GameState.Globals["MobyDick_Spotted"] = false;
		}
		
		// Pick the first location where survivors have stayed for three days.
		foreach(Location l in GameState.Locations.AllLocations.GetLocationsByCurrentDurationStayed(3).Take(1)){
		
			// Take(1) means only the first location with the required stay is examined. Any
			// continue below ends the loop, so the method returns false rather than trying another
			// location.
			if(l.Survivors.Count < 1){ continue; }
			
			if(l.GetZombieCount() > 0){ continue; }
			
			// Bail if any survivor is in combat mode
			if(l.Survivors.Where(s=>s.BreachingCombatMode).Count()>0){ continue; }
			
			// The target is recorded before the chance roll, so it stays set even when the roll or
			// the window check below returns false.
			GameState.Globals["MobyDick_TargetLocation"] = (Location)l;
			
			// Calculate base chance
			float dilemma_success_modifier = 1f-(FortificationManager.GetFortificationTypeLevelAsProportion(l,FortificationManager.FortificationTypes.FENCE));

			// The modifier falls as the fence improves. A fence at 0.25 of its level gives 0.75,
			// and a full fence gives 0. This modifier and 60 go into DilemmaPass, and a failed
			// roll ends this call with false.
			if(HelperFunctions.DilemmaPass(dilemma_success_modifier,60) == false){ return false; }
			
			// Is it a good time?
			if(!HelperFunctions.AttackWindowOpen((int)GameState.Globals["MobyDick_StrikeDelay"],(int)GameState.Globals["MobyDick_StrikeHour"])){ return false; }
			
			// Shorten subsequent strike intervals if refused
			GameState.Globals["MobyDick_StrikeDelay"] = Math.Max(0,(int)GameState.Globals["MobyDick_StrikeDelay"]+GameManager.Random.Next(2, 5)-(int)GameState.Globals["MobyDick_Refusals"]);
			
			// Change the time for Moby Dick to strike on the 59th minute of the current hour
			
			if(GameManager.CurrentDate.Minute > 0 && GameManager.CurrentDate.Minute%59 == 0){				
				// The delay line above adds a random step and subtracts the refusal count, with a
				// floor of 0: delay 5, step 3 and two refusals give 6. This branch runs only at
				// minute 59, the only minute from 1 to 59 divisible by 59, and it moves the strike
				// hour.
				int post_strike_hour = GameManager.Random.Next(12, 20);
				// If the drawn hour equals the current hour, it is pushed later by a small random
				// step. For example, a draw of 15 at 15:59 with a step of 1 becomes 16.
				if(post_strike_hour == GameManager.CurrentDate.Hour){
					post_strike_hour = post_strike_hour + GameManager.Random.Next(1, 3);
				}
				GameState.Globals["MobyDick_StrikeHour"] = post_strike_hour;
			}
			
			GameState.Globals["MobyDick_Spotted"] = false; 
			return true;
		}
		// Reached when no location has the required stay, or when the first one was skipped by a
		// continue above.
		return false;
	}
	
	public static string Dilemma_MobyDickStrike_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "MobyDickStrike";
	}
	
	/// <summary>
	/// Chooses d_location and _d.Location: the first location with survivors that equals the
	/// target, or the first with survivors if no target is set. If nothing matches, d_location
	/// keeps its earlier value. The method also initialises the tracker for that location, so it
	/// must run before any answer is handled.
	/// </summary>
	public static string Dilemma_MobyDickStrike_LongDescription(ref EventsManager.Dilemma _d)
	{
		foreach(Location l in GameState.Locations.AllLocations){
			if(l.Survivors.Count >= 1 && (GameState.Globals["MobyDick_TargetLocation"] == null || l == (Location)GameState.Globals["MobyDick_TargetLocation"])){
				d_location = l;
				_d.Location = l;
				break;
			}
		}
		
		string dilemma_text = "";
		
		// The wording changes after the first refusal, that is, once the group has already run
		// from the zombie.
		if((int)GameState.Globals["MobyDick_Refusals"] < 1){
			dilemma_text = dilemma_text+"A large zombie is approaching the "+d_location.Name.ToLower()+".";
		} else {
			dilemma_text = dilemma_text+"That large zombie the Stranger told us about is quickly approaching the "+d_location.Name.ToLower()+".";
		}
		
		// Appends a line predicting the outcome, based on simulated battles against the chosen
		// location's survivors.
		dilemma_text = dilemma_text + CalculateSuccessChance(_d.Location);
		
		// The tracker is re-initialised with the chosen location every time this text is built.
		tracker.Initialise(d_location);
		
		return dilemma_text;
	}
	
	/// <summary>
	/// Builds the same single zombie that QuickCombat fights, with 60 in each of its four values.
	/// The loop runs i from 0 to 10, giving eleven simulations with ImpromptuBattleSimulationMode
	/// on. The odds that DilemmaPredictor reads from the last simulated battle are then mapped to a
	/// sentence, and any odds value not listed returns an empty string.
	/// </summary>
	private static string CalculateSuccessChance(Location l)
	{
	
		string success_text = "";
		
		ZombieManager.ZombieCollection z = new ZombieManager.ZombieCollection();
		for(int i = 0; i < 1; i++)
		{
			float power = 60;
			z.Add(new ZombieManager.Zombie(power,power,power,power));
		}
		
		BattleManager.BattleResult ex_zb = new BattleManager.BattleResult();
		 
		BattleManager.ImpromptuBattleSimulationMode = true;
		for(int i = 0; i <= 10; i++){
			BattleManager.DoImpromptuBattleSimulation(l.Survivors,z,l,-1,false,0);
		}
		// The mode is set back to false after the loop, before any real battle is run through
		// QuickCombat.
		BattleManager.ImpromptuBattleSimulationMode = false;
		
		DilemmaPredictor.Odds odds = DilemmaPredictor.PredictOddsFromLastSimulatedBattle();
				
		if(odds == DilemmaPredictor.Odds.Fantastic){
			success_text = "\n\nEven without the Stranger's help, the creature stands no chance against us.";
		} else if(odds == DilemmaPredictor.Odds.Excellent){
			success_text = "\n\nThe group is ready to take this thing on, but someone could die.";
		} else if(odds == DilemmaPredictor.Odds.Average){
			success_text = "\n\nThere's no telling if we can kill it or not, it's really a toss of the coin.";
		} else if(odds == DilemmaPredictor.Odds.Poor){
			success_text = "\n\nIt's caught us totally off guard, we're as good as dead if we stay.";
		}
		
		return success_text;
	}
	
		
	public static string Dilemma_MobyDickStrike_OnClick(ref EventsManager.Dilemma _d)
	{
		return null;
	}
	
	public static string Dilemma_MobyDickStrikeAnswer_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "Stand and fight.";
	}
	
	/// <summary>
	/// This answer always fights. QuickCombat writes the outcome, and the dilemma's short
	/// description is stored as the choice.
	/// </summary>
	public static string Dilemma_MobyDickStrikeAnswer_OnClick(ref EventsManager.Dilemma _d)
	{
		EntryBuilder diary_entry = new EntryBuilder(d_location);
		
		diary_entry.AddString("A large zombie, faster and more powerful than any we've seen, attacked the "+d_location.Name.ToLower()+". ");
		
		diary_entry.AddString(QuickCombat(d_location.Survivors));

		diary_entry.WriteToDiary();
		
		tracker.StoreChoice(_d.ShortDescription);
	
		return null;
	}
	
	public static string Dilemma_MobyDickStrikeAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
	{
		return "Run.";
	}
	
	public static string Dilemma_MobyDickStrikeAnswer2_OnClick(ref EventsManager.Dilemma _d)
	{
		EntryBuilder diary_entry = new EntryBuilder(d_location);
		bool scattered = false;
		
		diary_entry.AddString("A large zombie, faster and more powerful than any we've seen, attacked the "+d_location.Name.ToLower()+". ");
		
		// Run away....  
		int run_away = GameManager.Random.Next(0,100);
		// The escape threshold is 100 minus 10 per refusal. With no refusals it is 100, and with
		// two it is 80, so escaping gets harder each time the group has already fled.
		if(run_away < 100-(10*(int)GameState.Globals["MobyDick_Refusals"]))
		{
			diary_entry.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We")+" ran, leaving everything behind. ");
			diary_entry.AddString("The monster is still out there somewhere. ");
			// A successful escape scatters everyone and counts as a refusal. That raises the
			// penalty on this roll next time and shortens the next StrikeDelay in Conditions.
			HelperFunctions.ScatterSurvivors(d_location.Survivors,d_location);
			scattered = true;
			MobyDickRefusal();
		}
		// If the escape failed, we have to stand and fight
		else 
		{
			// HeShe() here is the Survivor's own method, not the static HeShe helper at the end of
			// this class.
			diary_entry.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We")+" tried to run, but the thing was too fast. "+(d_location.Survivors.Count == 1 ? d_location.Survivors[0].HeShe() : "We")+" had no choice but to stay and fight. ");
			
			diary_entry.AddString(QuickCombat(d_location.Survivors));
		}
		
		diary_entry.WriteToDiary();
		
		tracker.StoreChoice(_d.ShortDescription);
		// Records whether the group fled: true after an escape, false when it had to stay and
		// fight.
		tracker.StoreResultVariables("Scattered",scattered.ToString());
		
		return null;
	}
	
	public static string Dilemma_MobyDickStrikeAnswer3_ShortDescription(ref EventsManager.Dilemma _d)
	{
		// The option is offered only when the location is a bar or holds more than five obvious
		// cans of gasoline; otherwise null is returned instead of a label. It reads d_location, so
		// it depends on LongDescription having run.
		if(d_location.LocationType == LocationManager.LocationTypes.Bar || d_location.GetItemsByName("Can of gasoline").GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious).Count > 5){
			return "Set fire to the "+d_location.Name.ToLower()+" and run. ";
		} else {
			return null;
		}
	}
	
	public static string Dilemma_MobyDickStrikeAnswer3_OnClick(ref EventsManager.Dilemma _d)
	{
		EntryBuilder diary_entry = new EntryBuilder(d_location);
		
		diary_entry.AddString("A large zombie, faster and more powerful than any we've seen, attacked the "+d_location.Name.ToLower()+". ");
		
		// Set fire to the location
		if(d_location.LocationType == LocationManager.LocationTypes.Bar){
			diary_entry.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We")+" acted quickly, setting fire to the bar. ");
		} else {
			diary_entry.AddString((d_location.Survivors.Count == 1 ? d_location.Survivors[0].Name : "We")+" acted quickly, setting a trap with the cans of gasoline we had lying around. ");
		}
		// DoLocationDestroyAndScatter supplies the rest of the entry. This answer then marks the
		// zombie killed without any battle, which makes Conditions return false from then on.
		diary_entry.AddString(HelperFunctions.DoLocationDestroyAndScatter(d_location,d_location.Survivors,"monster",true));
		
		diary_entry.WriteToDiary();
		
		GameState.Globals["MobyDick_Killed"] = true;
		
		// The stored choice is a fixed label, unlike the other answers, which store
		// _d.ShortDescription.
		tracker.StoreChoice("Destroy location");		
		tracker.StoreResultVariables("Scattered","True");
		
		return null;
	}
	
	/// <summary>
	/// Increments the refusal count and records the current game date. Answer2 calls it only after
	/// a successful escape.
	/// </summary>
	public static void MobyDickRefusal()
	{
		// Note that he's refused help...
		int refused = (int)GameState.Globals["MobyDick_Refusals"];
		refused++;
		GameState.Globals["MobyDick_Refusals"] = refused;
		GameState.Globals["MobyDick_Refusal_Date"] = GameManager.CurrentDate;
	}
	
	
	
	
	
	
	
	
	
	/* ---------------- COPYPASTA DILEMMA BATTLE LOGIC ---------------- */
	
	public static string QuickCombat(SurvivorManager.SurvivorCollection s_coll)
	{	
		// Records the location's obvious items, then runs one impromptu battle between s_coll and
		// a single zombie. The result becomes diary text in parts: battle_text for the outcome,
		// text_a for named survivors, text_b for infection and aftermath, and text_c for a found
		// rescue item. A win sets MobyDick_Killed, a loss with survivors scatters them, and the
		// results are stored in the tracker.
		tracker.StorePreBattleItemLoadout(d_location.GetAllItems().GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious));
		
		ZombieManager.ZombieCollection zombies = new ZombieManager.ZombieCollection();
		for(int i = 0; i < 1; i++)
		{
			float power = 60; // This is a high but feasibly attainable value
			zombies.Add(new ZombieManager.Zombie(power,power,power,power));
		}
		// z is kept so that the blow lookups below count only hits on this zombie.
		ZombieManager.Zombie z = zombies[0];
				
		HelperFunctions.SetFuzzyImpromptuDeathCap();
				
		BattleManager.ImpromptuBattleCauseOfDeath = "Dilemma | Fighting the super zombie alone";
		
		BattleManager.BattleResult battle_result = BattleManager.DoImpromptuBattleSimulation(s_coll,zombies,d_location,-1,false,0);
		
		BattleManager.CleanUpAfterImpromptuBattle(s_coll);
		
		// Both stay null when their lists are empty, and the text below checks for that before
		// naming anyone.
		Survivor most_damaged_survivor = null;
		Survivor slain_survivor = null;
		
		// Pick a living survivor who did the most damage.
		if(battle_result.SurvivorsAlive.Count > 0){
			// The list is ranked with reverse true, so element 0 is the survivor who dealt the
			// most raw damage. The count checks prevent indexing an empty list.
			most_damaged_survivor = SurvivorThatDidMostDamage(battle_result,battle_result.SurvivorsAlive)[0];
		}
		
		// If there's survivors killed, pick the one who did the most damage
		if(battle_result.SurvivorsKilled.Count > 0){
			slain_survivor = SurvivorThatDidMostDamage(battle_result,battle_result.SurvivorsKilled)[0];
		}
		
		// Bundle up survivors
		SurvivorManager.SurvivorCollection involved_survivors = new SurvivorManager.SurvivorCollection();
		// Living and dead survivors together, used for battle audio and for relationship changes
		// after deaths.
		involved_survivors.AddRange(battle_result.SurvivorsAlive);
		involved_survivors.AddRange(battle_result.SurvivorsKilled);
		
		BattleNarrativeParser bnp = new BattleNarrativeParser(battle_result,d_location);
		
		// Write out battle
		bool survivors_hurt = false;
		
		string battle_text = null;
		string text_a = null;
		string text_b = null;
		string text_c = null;		
		
		bool scatter = false;
		
		// The grim narrative is used only when more survivors died than lived: 1 alive and 2 dead
		// takes it, while 2 alive and 2 dead does not.
		if(battle_result.SurvivorsAlive.Count < battle_result.SurvivorsKilled.Count){
			survivors_hurt = true;
		}
		
		if(survivors_hurt == true)
		{
			if(battle_result.SurvivorsWon)
			{
				battle_text = battle_text + "We eventually beat the thing, but we lost "+battle_result.SurvivorsKilled.ToString()+". ";
			}
			// Surprised survivors are removed from the living survivor list - if there's no living survivors, everyone died
			else if(battle_result.SurvivorsAlive.Count == 0)
			{
				battle_text = battle_text+"It wiped everyone out. ";
			}
			else 
			{
				battle_text = battle_text + "We lost the fight and the thing is still out there. "+battle_result.SurvivorsKilled.ToString()+" all perished in the battle. ";
			}
			
			// Get the survivor who got dogpiled the most 
			Survivor suffering_survivor = GetVictim(battle_result,true);
			
			// The victim is the dead survivor who received the most attacks. Naming them is
			// skipped when only one survivor took part.
			if(suffering_survivor != null && battle_result.SurvivorsKilled.Count+battle_result.SurvivorsAlive.Count > 1){
				text_a = text_a + "It focused its attention on "+suffering_survivor.Name;
				// Get the injuries they suffered
				string focused_on_injury = GetMajorBlowsOnSurvivor(battle_result,suffering_survivor);
				if(focused_on_injury != null){
					text_a = text_a + ", who ended up with a "+focused_on_injury.ToLower()+". ";
				} else {
					text_a = text_a + ". ";
				}
			}
			
			if(slain_survivor != null){
				// If the top damage dealer among the dead is also the most attacked survivor, the
				// text continues with a pronoun instead of naming someone new.
				if(slain_survivor == suffering_survivor){
					text_a = text_a+HeShe(slain_survivor)+" may have died, but "+HeShe(slain_survivor).ToLower()+" didn't go down without a fight. ";
				} else {
					text_a = text_a+slain_survivor.Name+" put in a heroic effort before "+HeShe(slain_survivor).ToLower()+" perished. ";
				}
				
				string slain_weapon = GetWeaponName(battle_result,slain_survivor);
				// GetWeaponName returns every distinct weapon used, joined into one phrase, or
				// null, in which case a neutral opening is used.
				text_a = text_a + (slain_weapon != null ? "Using a "+slain_weapon.ToLower()+", " : "In the struggle, ");

				string slain_backstabbed = GetMajorBlowsOnZombie(battle_result,slain_survivor,z);
				
				if(slain_backstabbed != null){
					text_a = text_a+HeShe(slain_survivor).ToLower()+" landed some major hits to the zombie's "+slain_backstabbed.ToLower()+". ";
				} else {
					text_a = text_a+HeShe(slain_survivor).ToLower()+" chipped away at the thing, slowing it down a little. ";
				}
			}
		}
		else {
					
			// In this branch at least as many survivors lived as died.
			if(battle_result.SurvivorsWon && battle_result.SurvivorsKilled.Count == 0){
				battle_text = battle_text+"But we were prepared - we took it down before it was able to kill any of us. ";
			} else if(battle_result.SurvivorsWon && battle_result.SurvivorsKilled.Count > 0){
				battle_text = battle_text+"We beat the thing eventually, but we lost "+battle_result.SurvivorsKilled.ToString()+". ";
			} else if(!battle_result.SurvivorsWon && battle_result.SurvivorsAlive.Count > 0) {
				battle_text = battle_text+"We almost had it, but the thing was too powerful. ";
			}
			
			// Get the survivor who got dogpiled the most 
			Survivor dogpiled = GetVictim(battle_result,false);
			
			// dogpiled is the most-attacked survivor among the living and dead. The sentence about
			// its focus needs more than one participant, but the injury sentence does not.
			if(dogpiled != null){
				if(battle_result.SurvivorsKilled.Count+battle_result.SurvivorsAlive.Count > 1){
					text_a = text_a + "While it was focusing its attention on "+dogpiled.Name+" the zombie left itself open to attack. ";
				}
				
				string dogpile_injury = GetMajorBlowsOnSurvivor(battle_result,dogpiled);
				
				if(dogpile_injury != null){
					text_a = text_a + "But it didn't take it lying down. It ripped into "+dogpiled.Name+", giving "+dogpiled.HimHer().ToLower()+" a "+dogpile_injury.ToLower()+". ";
				}
			}
			
			// Now the heroic effort - who hurt it the most?
			if(most_damaged_survivor != null){		
				// The hero is the living survivor who dealt the most damage, as chosen above.
				string heroic_backstabbed = GetMajorBlowsOnZombie(battle_result,most_damaged_survivor,z);
				string heroic_weapon = GetWeaponName(battle_result,most_damaged_survivor);
				
				text_a = text_a + "The real hero was "+most_damaged_survivor.Name;
				if(heroic_weapon != null){
					text_a = text_a+". Wielding a "+heroic_weapon.ToLower()+", "+HeShe(most_damaged_survivor).ToLower();}
				else {
					text_a = text_a+", who";
				}
				
				if(heroic_backstabbed != null){
					text_a = text_a+" caused major damage to the zombie's "+heroic_backstabbed.ToLower()+". ";
				} else {
					text_a = text_a+" chipped away at the thing, slowing it down and giving us the edge. ";
				}
			}
		}
		
		// Did anyone get infected as a result?
		
		SurvivorManager.SurvivorCollection infected_survivors = GetInfectedAlive(battle_result);
		
		// Infection is reported only for survivors still alive, via GetInfectedAlive.
		if(battle_result.SurvivorsWon){	
			if(infected_survivors.Count > 0){
				text_b = text_b + "Our victory came at a heavy price: "+infected_survivors.ToString()+" "+infected_survivors.WasWere().ToLower()+" infected. ";
			} else {
				text_b = text_b + "We're lucky no-one was infected. ";
			}
			
			// A win is what marks the zombie killed, and that makes Conditions return false from
			// then on.
			GameState.Globals["MobyDick_Killed"] = true;
			
			string rescue_string = RescueItemHelpers.ReceiveRescueItem(d_location);
			
			if(rescue_string != null){
				text_c = text_c+"We also found"+rescue_string;
			}
		}
		else if(!battle_result.SurvivorsWon && battle_result.SurvivorsAlive.Count > 0) 
		{
			// SurvivorsAlive here are the survivors who lived through the lost fight.
			text_b = text_b + battle_result.SurvivorsAlive.ToString()+" managed to escape. The thing is out there somewhere. ";
			
			if(infected_survivors.Count == 1){
				text_b = text_b + "Worst of all, "+infected_survivors.ToString()+" was infected. ";
			} else if(infected_survivors.Count > 1){
				text_b = text_b + "Worst of all, "+infected_survivors.ToString()+" were infected. ";
			} else {
				text_b = text_b + "We're lucky no-one was infected. ";
			}
			
			// Only the surviving survivors are scattered. scatter feeds the tracker's Scattered
			// value.
			HelperFunctions.ScatterSurvivors(battle_result.SurvivorsAlive,d_location);
			scatter = true;
		}
		else if(!battle_result.SurvivorsWon && battle_result.SurvivorsAlive.Count == 0 && GameState.Survivors.LivingSurvivors.Count > 0) {
			// Reached when everyone at this location died but living survivors remain elsewhere in
			// the game.
			text_b = text_b + "The massacre may bear some fruit. We should head back to the "+d_location.Name.ToLower()+" to scavenge useful items from the stranger's body. ";
		}
		
		if(battle_result.SurvivorsWon && battle_result.SurvivorsAlive.Count > 0){
			// The achievement needs a win with at least one survivor still standing.
			SteamManager.FastCompleteAchievement("ZD_DILEMMA_BEATZOMBIEALONE");
		}

		// Battle audio
		CombatHelpers.PlayBattleAudio(battle_result,bnp,involved_survivors,d_location,true);
		
		// text_a, text_b and text_c start as null, and C# concatenation treats null as empty. So
		// any part that received text is non-null and gets added after a blank line, while
		// untouched parts are left out.
		string combined_text = battle_text;
		if(text_a != null){
			combined_text = combined_text + "\n\n"+text_a;
		}
		if(text_b != null){
			combined_text = combined_text + "\n\n"+text_b;
		}
		if(text_c != null){
			combined_text = combined_text + "\n\n"+text_c;
		}
		
		// Each death adjusts relationships among everyone who fought, and any message returned is
		// appended.
		foreach(Survivor s in battle_result.SurvivorsKilled){
			// Print out nice messages about stress changes from deaths
			string stress_string = involved_survivors.AdjustRelationshipsOnDeathWithString(s);
			if(stress_string != null){ combined_text = combined_text + "\n\n"+stress_string; }
		}
		
		tracker.StoreBattleResultVariables(battle_result,bnp);
		tracker.StoreResultVariables("Scattered",scatter.ToString());		
		
		
		return combined_text;
	}
	
	/* ---------------- END: COPYPASTA DILEMMA BATTLE LOGIC ---------------- */
	
	
	
	
	
	
	
	
	
	
	// List management
	
	public static void Swap<T>(List<T> to_sort,int pos1,int pos2)
	{ 
		// Exchanges two entries in place. The ranking helpers below use it on adjacent pairs.
		T temp = to_sort[pos1];
		to_sort[pos1] = to_sort[pos2];
		to_sort[pos2] = temp;
	}
	
	public static int GetWeaponScore(Item wep){
		int attack_score = 0;
		Item.WeaponProperties wpn_prop = wep.GetProperty<Item.WeaponProperties>();
		// Scores a weapon as the sum of its close and near accuracy and its close and near damage.
		attack_score = wpn_prop.AccuracyClose + wpn_prop.AccuracyNear + wpn_prop.DamageClose + wpn_prop.DamageNear;
		return attack_score; 
	}
	
	public static int GetSurvivorScore(Survivor s){
		// Scores a survivor as the sum of the full values of its four statistics.
		int survivor_score = (s.Statistics.Vigour.Full + s.Statistics.Acumen.Full + s.Statistics.Wits.Full + s.Statistics.Grit.Full);
		return survivor_score;
	}
	
	public static List<ZombieManager.Zombie> AttackedZombies(BattleManager.BattleResult br){
				
		// Collects each distinct zombie hit by any survivor at d_location, in the order of first
		// hit. Because it walks d_location.Survivors, it depends on the location chosen in
		// LongDescription.
		List<ZombieManager.Zombie> zombies = new List<ZombieManager.Zombie>();
		
		foreach(Survivor s in d_location.Survivors){
			BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
			foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
				if(!zombies.Contains(dr.Zombie)){
					zombies.Add(dr.Zombie);
				}
			}
		}
		
		return zombies;
	}
		
	// Use reverse to return the highest or the lowest 
	public static Dictionary<List<ZombieManager.Zombie>,double> ZombieWithMostAttacks(BattleManager.BattleResult br,bool reverse = true,bool stddev = false){
		
		// Orders the attacked zombies by how many past damage results each holds, most first when
		// reverse is true. It logs the counts and their standard deviation, then returns the
		// ordered list as the only key of a dictionary.
		List<ZombieManager.Zombie> zombies = AttackedZombies(br);
		
		List<double> results = new List<double>();
		
		bool swap = true;

		// Passes repeat until one finds no pair to exchange, so the loop ends only when every
		// neighbour is in order. With reverse true, an entry with a higher count moves ahead of
		// the entry before it.
		while(swap){
			swap = false;
			for(int i = 1; i < zombies.Count; i++){
				
				int cmp_count = zombies[i].PastDamageResults.Count;
				int cmp_count_lt = zombies[i-1].PastDamageResults.Count;
				
				// On the first pair the count at index 0 is also recorded, so results gathers
				// every count read during a pass, and gathers them again on every further pass.
				if(i==1){results.Add((double)cmp_count_lt);}
				results.Add((double)cmp_count);

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(zombies,i,i-1);
				}
			}
		}
		
		foreach(ZombieManager.Zombie z in zombies){
			DebugManager.Log.Write("Z: "+z.PastDamageResults.Count);
		}
		
		// The deviation is written to the log only and does not affect the return value.
		double std_dev = (double)GetStdDev(results);
		
		
		
		string nums = "";
		
		foreach(double n in results){
			double dbl = (double)n;
			nums = nums + dbl.ToString() + ", ";
		}
		
		DebugManager.Log.Write(nums);
		DebugManager.Log.Write("StDev: "+std_dev.ToString());
		
		Dictionary<List<ZombieManager.Zombie>,double> ret = new Dictionary<List<ZombieManager.Zombie>,double>();
		// The value stored with the list is always 1.
		ret.Add(zombies,1);
		
		return ret;
	}
	
	
	public static List<ZombieManager.Zombie> ZombieWithMostAttackers(BattleManager.BattleResult br,bool reverse = true){
		
		// Orders the attacked zombies by how many different survivors hit each one, using the same
		// exchange passes as above.
		List<ZombieManager.Zombie> zombies = AttackedZombies(br);
		
		bool swap = true;

		while(swap){
			swap = false;
			for(int i = 1; i < zombies.Count; i++){
				
				int cmp_count = GetNumberOfSurvivorsThatAttackedZombie(br,zombies[i]);
				int cmp_count_lt = GetNumberOfSurvivorsThatAttackedZombie(br,zombies[i-1]);
				

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(zombies,i,i-1);
				}
			}
		}
		
		foreach(ZombieManager.Zombie z in zombies){
			DebugManager.Log.Write("Z: "+GetNumberOfSurvivorsThatAttackedZombie(br,z));
		}
		
		return zombies;
	}
	
	public static List<ZombieManager.Zombie> ZombieThatReceivedMostDamage(BattleManager.BattleResult br,bool reverse = true){
		
		// Orders the attacked zombies by the total raw damage each took from survivors at
		// d_location.
		List<ZombieManager.Zombie> zombies = AttackedZombies(br);
		
		bool swap = true;

		while(swap){
			swap = false;
			for(int i = 1; i < zombies.Count; i++){
				
				int cmp_count = GetTotalDamageAgainstZombie(br,zombies[i]);
				int cmp_count_lt = GetTotalDamageAgainstZombie(br,zombies[i-1]);
				

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(zombies,i,i-1);
				}
			}
		}
		
		foreach(ZombieManager.Zombie z in zombies){
			DebugManager.Log.Write("Z: "+GetTotalDamageAgainstZombie(br,z));
		}
		
		return zombies;
	}
	
	public static List<Survivor> SurvivorThatDidMostDamage(BattleManager.BattleResult br,SurvivorManager.SurvivorCollection s_s,bool reverse = true){
		
		// Orders the given survivors by the raw damage they dealt. QuickCombat takes element 0 as
		// the top damage dealer. Both totals are recomputed for every comparison.
		List<Survivor> survivors = s_s.ToList();
		
		bool swap = true;
		
		while(swap){
			swap = false;
			for(int i = 1; i < survivors.Count; i++){
				
				int cmp_count = GetTotalDamageFromSurvivor(br,survivors[i]);
				int cmp_count_lt = GetTotalDamageFromSurvivor(br,survivors[i-1]);
				

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(survivors,i,i-1);
				}
			}
		}
		
		foreach(Survivor s in survivors){
			DebugManager.Log.Write(s.Name+": "+GetTotalDamageFromSurvivor(br,s));
		}
	
		return survivors;
	}
	
	public static List<Survivor> SurvivorThatAttackedMostZombies(BattleManager.BattleResult br,bool reverse = true){
			
		// Orders d_location's survivors by how many distinct zombies each one hit.
		List<Survivor> survivors = d_location.Survivors.ToList();
		
		bool swap = true;
		
		while(swap){
			swap = false;
			for(int i = 1; i < survivors.Count; i++){
				
				int cmp_count = GetTotalZombiesAttackedBySurvivor(br,survivors[i]);
				int cmp_count_lt = GetTotalZombiesAttackedBySurvivor(br,survivors[i-1]);
				

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(survivors,i,i-1);
				}
			}
		}
		
		foreach(Survivor s in survivors){
			DebugManager.Log.Write(s.Name+": "+GetTotalZombiesAttackedBySurvivor(br,s));
		}
	
		return survivors;
	}
	
	public static List<Survivor> SurvivorThatReceivedMostAttacks(BattleManager.BattleResult br,SurvivorManager.SurvivorCollection s_s,bool reverse = true){
	
		// Orders the given survivors by the number of attacks they received. GetVictim takes
		// element 0.
		List<Survivor> survivors = s_s.ToList();
		
		bool swap = true;
		
		while(swap){
			swap = false;
			for(int i = 1; i < survivors.Count; i++){
				
				int cmp_count = GetAttacksOnSurvivor(br,survivors[i]);
				int cmp_count_lt = GetAttacksOnSurvivor(br,survivors[i-1]);
				

				if(!reverse){
					if(cmp_count < cmp_count_lt){swap = true;}
				}
				else{					
					if(cmp_count > cmp_count_lt){swap = true;}
				}
				
				if(swap){
					Swap(survivors,i,i-1);
				}
			}
		}
		
		foreach(Survivor s in survivors){
			DebugManager.Log.Write(s.Name+": "+GetAttacksOnSurvivor(br,s));
		}
	
		return survivors;
	}
		
	// SurvivorBattleResults - get total targets attacked & total damage
	public static int GetNumberOfSurvivorsThatAttackedZombie(BattleManager.BattleResult br,ZombieManager.Zombie z){
		
		// Counts survivors, not hits. The break stops after a survivor's first hit on z, so three
		// hits from one survivor count as one.
		int total_att = 0;
		
		foreach(Survivor s in d_location.Survivors){
			BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
			foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
				if(dr.Zombie == z){
					total_att = total_att + 1;
					break;
				} 
			}
		}
		
		return total_att;
	}

		
	public static int GetTotalDamageAgainstZombie(BattleManager.BattleResult br,ZombieManager.Zombie z){
		
		// Sums the RawDamage of every hit on z by survivors at d_location.
		int total_att = 0;
		
		foreach(Survivor s in d_location.Survivors){
			BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
			foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
				if(dr.Zombie == z){
					total_att = total_att + dr.RawDamage;
				} 
			}
		}
		
		return total_att;
	}
	
	public static int GetTotalDamageFromSurvivor(BattleManager.BattleResult br,Survivor s){
		
		int total_att = 0;
		
		// Sums RawDamage over all of s's attacks, whichever zombie they struck.
		BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
		foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
			total_att = total_att + dr.RawDamage;
		}
		
		return total_att;
	}

	public static int GetTotalZombiesAttackedBySurvivor(BattleManager.BattleResult br,Survivor s){
		
		// Counts the distinct zombies s hit; repeated hits on one zombie count once.
		List<ZombieManager.Zombie> z_total = new List<ZombieManager.Zombie>();
		
		BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
		foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
			if(!z_total.Contains(dr.Zombie))
			{
				z_total.Add(dr.Zombie);
			}
		}
		
		return z_total.Count;
	}
	
	public static int GetAttacksOnSurvivor(BattleManager.BattleResult br,Survivor s){
		
		int attacks = 0;

		// Counts one entry per attack s received.
		BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
		foreach(Survivor.DamageResult dr in sbr.AttacksFromZombiesResults){
			attacks = attacks + 1;
		}
		
		return attacks;
	}


	public static string GetMajorBlowsOnSurvivor(BattleManager.BattleResult br,Survivor s){

		// Collects the distinct names of Critical, Serious or Fatal injuries s received. It
		// returns one name, several names joined by GetStringSeq, or null when there are none.
		// Each attack result is cast to BattleManager.DamageResult to reach its injuries.
		BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
	
		List<string> most_injured_losers = new List<string>();
		
		foreach(Survivor.DamageResult dr in sbr.AttacksFromZombiesResults){
			foreach(Injury i in ((BattleManager.DamageResult)dr).Injuries){
				if(i.InjuryMagnitude == Injury.InjuryMagnitudes.Critical ||
					i.InjuryMagnitude == Injury.InjuryMagnitudes.Serious ||
					i.InjuryMagnitude == Injury.InjuryMagnitudes.Fatal){
						
					if(!most_injured_losers.Contains(i.Name)){
						most_injured_losers.Add(i.Name);
					}
				}
			}
		}
		
		if(most_injured_losers.Count > 1){
			return GetStringSeq(most_injured_losers);
		} else if (most_injured_losers.Count == 1) {
			return most_injured_losers[0];
		} else {
			return null;
		}
	}
	
	public static string GetMajorBlowsOnZombie(BattleManager.BattleResult br,Survivor s,ZombieManager.Zombie z){
		
		// Collects the distinct limb names where s dealt Large damage to z, and returns one name,
		// a joined list, or null.
		List<string> zombie_injuries = new List<string>();

		foreach(ZombieManager.Zombie.DamageResult drz in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
		{
			if(drz.Zombie == z)
			{
				// Find a bad injury
				foreach(BattleManager.DamageResult.LimbDamageResult ldr in ((BattleManager.DamageResult)drz).AffectedLimbs){
					if(ldr.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large ||
						ldr.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large){
							if(!zombie_injuries.Contains(ldr.DamagedLimb.Name)){
								zombie_injuries.Add(ldr.DamagedLimb.Name);
							}
					}
				}
			}
			
		}
		
		if(zombie_injuries.Count > 1){
			return GetStringSeq(zombie_injuries);
		} else if (zombie_injuries.Count == 1) {
			return zombie_injuries[0];
		} else {
			return null;
		}
	}
	
	public static string GetMajorBlowsOnZombieByAnyone(BattleManager.BattleResult br,ZombieManager.Zombie z){
		
		// Unlike GetMajorBlowsOnZombie, this accepts Large or Small damage from every survivor,
		// alive or dead, keeps repeated limb names, and logs each limb it checks.
		List<string> zombie_injuries = new List<string>();

		// Survivors dead or alive
		SurvivorManager.SurvivorCollection all_survivors = new SurvivorManager.SurvivorCollection();
		all_survivors.AddRange(br.SurvivorsAlive);
		all_survivors.AddRange(br.SurvivorsKilled);
		
		foreach(Survivor s in all_survivors){
			foreach(ZombieManager.Zombie.DamageResult drz in br.SurvivorBattleResults[s].AttacksAgainstZombiesResults)
			{
				if(drz.Zombie == z)
				{
					// Find any injury, and worry about severity if ANY injuries are recorded
					foreach(BattleManager.DamageResult.LimbDamageResult ldr in ((BattleManager.DamageResult)drz).AffectedLimbs){
						if(ldr.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large ||
							ldr.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Large ||
							ldr.DamageMagnitude == BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude.Small){
								zombie_injuries.Add(ldr.DamagedLimb.Name);
								DebugManager.Log.Write("ZOMBIE INJURY: "+ldr.DamagedLimb.Name);
						} else {
							DebugManager.Log.Write("NO INJURY: "+ldr.DamagedLimb.Name);
						}
					}
				}
			}
		}
		
		
		if(zombie_injuries.Count > 1){
			return GetStringSeq(zombie_injuries);
		} else if (zombie_injuries.Count == 1) {
			return zombie_injuries[0];
		} else {
			return null;
		}
	}
		
	public static string GetWeaponName(BattleManager.BattleResult br,Survivor s){
		
		// Collects the distinct names of weapons s used against zombies, skipping attacks made
		// without a weapon, and returns null when there are none.
		List<string> wep_names = new List<string>();

		BattleManager.SurvivorBattleResult sbr = br.SurvivorBattleResults[s];
		foreach(ZombieManager.Zombie.DamageResult dr in sbr.AttacksAgainstZombiesResults){
			string wep_name = null;
			if(((BattleManager.DamageResult)dr).WeaponUsed != null){
				wep_name = ((BattleManager.DamageResult)dr).WeaponUsed.Name;
			}
			if(wep_name != null && !wep_names.Contains(wep_name)){
				wep_names.Add(wep_name);
			}
		}
		if(wep_names.Count>0){return GetStringSeq(wep_names);}
		
		return null;
	}
	
	
	public static double GetStdDev(List<double> nums)
	{
		// Keeps a running mean and a running sum of squared deviations. n starts at 1 and ends one
		// past the count, so the division is by the count, which gives a population deviation. For
		// 2 and 4: mean 3, sum 2, and sqrt(2/2) = 1. An empty list gives 0.0/0, which is NaN.
		double mean = 0.0;
		double sum_of_squares = 0.0;
		int n = 1;
        foreach (double num in nums)
        {
			double dbl = (double)num;
			double old_mean = mean;
			mean += (dbl - old_mean) / n;
			sum_of_squares += (dbl - old_mean) * (dbl - mean);
			n++;
        }
        return Math.Sqrt(sum_of_squares / (n - 1));
		
	}
	
	public static string GetStringSeq(List<string> str_list){
		
		// Appends separators to the elements of the given list in place, so the caller's list is
		// changed. The second-to-last element gets " and " and earlier ones get ", ": arm, leg,
		// head becomes "arm, leg and head". A single item comes back unchanged, and an empty list
		// gives an empty string.
		for(int i = 0; i < str_list.Count; i++){
			if(i == str_list.Count-2){
				str_list[i] = str_list[i]+" and ";
			} else if(i < str_list.Count-2){
				str_list[i] = str_list[i]+", ";
			}
		}
		
		string new_str = "";
		foreach(string s in str_list){
			new_str += s;
		}
	
		return new_str;
	}
	
	// If you're only after killed survivors, set dead_only to true
	public static Survivor GetVictim(BattleManager.BattleResult br,bool dead_only = false){
		
		// With dead_only, only killed survivors are ranked; otherwise the living and then the
		// killed are. Returns the most-attacked survivor, or null when the set is empty.
		SurvivorManager.SurvivorCollection survivors = new SurvivorManager.SurvivorCollection();
		Survivor victim = null;
		
		if(dead_only)
		{
			survivors = br.SurvivorsKilled;
		}
		else
		{
			if(br.SurvivorsAlive.Count > 0){
				survivors.AddRange(br.SurvivorsAlive);
			}
			if(br.SurvivorsKilled.Count > 0){
				survivors.AddRange(br.SurvivorsKilled);
			}
		}
		
		List<Survivor> sorted_survivors = SurvivorThatReceivedMostAttacks(br,survivors);
		
		// Who was worst attacked??
		if(sorted_survivors.Count > 0){
			victim = sorted_survivors[0];
		}
		
		return victim;
	}
	
	public static string HeShe(Survivor s){
		// Any gender other than Female yields "He".
		if(s.Gender == SurvivorManager.Gender.Female){
			return "She";
		} else {
			return "He";
		}
	}
	
	public static SurvivorManager.SurvivorCollection GetInfectedAlive(BattleManager.BattleResult br){
		// Returns the infected survivors who did not die in this battle.
		SurvivorManager.SurvivorCollection survivors = new SurvivorManager.SurvivorCollection();
		foreach(Survivor s in br.SurvivorsInfected){
			if(!br.SurvivorsKilled.Contains(s)){
				survivors.Add(s);
			}
		}
		return survivors;
	}
}
