using System.Collections.Generic;
using System;
using System.Linq;
using Tortevik;

using Extensions;


public class ZafehouseScript_Dilemma_Caravan
{

    #region Common Variables
    /*!
        Common variables are defined here to help you easily create consistent scripts.
        You may edit these as you please.
    */

    private static LocationManager.Location d_location = null;
    private static ItemManager.Item.GameItemTypes caravan_wants_type;

    private static List<GameManager.GameModes> gameModes = new List<GameManager.GameModes>() {GameManager.GameModes.Survive};
    private static int cooldownHours = 12;
    private static int minCharityBeforeHelp = 3;

    public static bool isHelping()
    {
        if (!GameState.Globals.ContainsKey("Caravan_Charity_Count"))
        {
            return false;
        }

        int charity_count = (int)GameState.Globals["Caravan_Charity_Count"];
        if (charity_count >= minCharityBeforeHelp)
        {
            return true;
        }
        return false;
    }


    public static void forceHelpState(bool helping)
    {
        if (!GameState.Globals.ContainsKey("Caravan_Charity_Count"))
        {
            GameState.Globals["Caravan_Charity_Count"] = 0;
        }

        if (helping)
        {
            GameState.Globals["Caravan_Charity_Count"] = minCharityBeforeHelp;
        }
        else
        {
            GameState.Globals["Caravan_Charity_Count"] = 0;
        }
    }

    public static void OutputDilemmaStatus()
    {
        EntryBuilder entry = new EntryBuilder(null);
        entry.AddString("--- Caravan Status ---");
        entry.AddString("Last visit: " + ((DateTime)GameState.Globals["Caravan_LastVisit"]).ToString());
        entry.AddString("Charity count: " + (int)GameState.Globals["Caravan_Charity_Count"]);
        entry.WriteToDebugger();
    }

    #endregion

    #region Dilemma_Caravan - Initialise

    /*!
        This is the first part of the Dilemma. It returns a List of Dilemma identifiers
        that refer to the rest of this Dilemma.
    */

    public static List<string> Dilemma_Caravan_Initialise(ref EventsManager.Dilemma _d)
    {
        /// Specify answers (the difference lies with the dilemmas that follow
        /// with those identifiers.
        List<string> answers = new List<string>();
        answers.Add("CaravanAnswer");
        answers.Add("CaravanAnswer2");

        GameState.Globals["Caravan_LastVisit"] = GameManager.CurrentDate;
        GameState.Globals["Caravan_Charity_Count"] = 0;
        GameState.Globals["Caravan_Denied"] = 0;
        GameState.Globals["Caravan_Completed"] = false;

        _d.PhotoTexture = InterfaceManager.TextureAssets["caravan_1.jpg"];

        return answers;
    }

    #endregion

    #region Dilemma_Caravan - Conditions

    /*!
        The conditions to set off this Dilemma. If you want to keep the
        calling code simple, your returns to these methods should be
        conditional only and not set Dilemma properties or do anything
        else that is complex.
    */

    public static bool Dilemma_Caravan_Conditions(ref EventsManager.Dilemma _d)
    {

        if (!gameModes.Contains(GameState.GameMode))
        {
            return false;
        }

        bool completed = (bool)GameState.Globals["Caravan_Completed"];
        if (completed == true)
        {
            return false;
        }

        TimeSpan ts1 = GameManager.CurrentDate - (DateTime)GameState.Globals["Caravan_LastVisit"];
        if (ts1.TotalHours < cooldownHours)
        {
            return false;
        }

        d_location = null;
        LocationManager.Location location = GetAttractorLocation();
        if (location == null)
        {
            return false;
        }

        if (location.GetZombieCount() > 0)
        {
            return false;
        }

        float spotChance = 0f;
        string attractType = GetAttractionStrategy(location);
        if (attractType == "attract_flashlight")
        {
            spotChance = 0.003f;
        }
        else if (attractType == "attract_beacon")
        {
            spotChance = 0.03f;
        }

        bool attention = HelperFunctions.DilemmaPass(spotChance, 60);

        if (attention == false)
        {
            return false;
        }

        ItemManager.ItemCollection items_to_attract_banditts = GetItemsForBandits(location, 5);
        if (items_to_attract_banditts.Count < 5)
        {
            return false;
        }

        // we have a match!
        d_location = location;
        _d.Location = location;
        GameState.Globals["Caravan_LastVisit"] = GameManager.CurrentDate;

        return true;
    }

    #endregion

    #region Dilemma_Caravan - ShortDescription

    /*!
        This is the text that appears on the Locations pages, which is clicked
        to pull up the full LongDescription below - you may need to rebalance
        your UI layout after using this if you change its size.
    */

    public static string Dilemma_Caravan_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Caravan";
    }

    #endregion

    #region Dilemma_Caravan - LongDescription

    /*!
        This is where you can describe what's happening in the Dilemma. Since
        Dilemmas don't have buttons to click, the action happens right here.
        You can even run multiple actions, which is useful for including random
        encounters and so on. Look at the RandomEncounter_FoundSomethingNice
        Dilemma for an example of how that's done.

        You could also just display some general information in here instead.
    */

    public static string Dilemma_Caravan_LongDescription(ref EventsManager.Dilemma _d)
    {
        if (d_location == null)
        {
            d_location = GetAttractorLocation();
            if (d_location == null)
            {
                d_location = GameState.Locations.SelectedLocation;
            }
        }
        if (_d.Location == null)
        {
            _d.Location = d_location;
        }

        ItemManager.ItemCollection items_to_attract_banditts = GetItemsForBandits(d_location, 0);

        if (items_to_attract_banditts.Count > 0)
        {
            caravan_wants_type = items_to_attract_banditts[0].PrimaryItemType;
        }

        string type_as_string = GetItemTypeAsString(caravan_wants_type);

        string desc = "A caravan has arrived at the " + d_location.Name.ToLower();
        desc = desc + ". It's full of men, women and some children. They look hungry. Some are carrying weapons, but they don't look hostile. ";
        desc = desc + "\n\nOne stepped forward and asked for some " + type_as_string + ". ";
        desc = desc + "\n\nHe said they might be useful to us in the future if we help. ";

        return desc;
    }

    #endregion

    #region Dilemma_Caravan - OnClick

    /*!
        Comes after the description has been determined. You can run anything
        in here you want to happen when it loads - since there's no buttons
        here, you will probably just add a notification in the user interface
        (turn the toggle on so that you can see an example of how to do that).

        You could also run some kind of action dependent on the preconditions
        set out in the Dilemma_Caravan_Conditions section above.
    */

    public static string Dilemma_Caravan_OnClick(ref EventsManager.Dilemma _d)
    {
        return null;
    }

    #endregion

    #region Dilemma_CaravanAnswer - ShortDescription

    /*!
        This is the text that becomes the button description (depending on which
        Dilemma component you're creating - variables built in here like the
        Location are available if you use them in the same way as the normal
        sections above).

        Please make the short description short - this will keep the formatting
        a lot nicer. More than a paragraph is too long.
    */

    public static string Dilemma_CaravanAnswer_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Give them what they want.";
    }

    #endregion

    #region Dilemma_CaravanAnswer - OnClick

    /*!
        This will be run when you click on the response button. It's what will
        dynamically generate the text in your Diary (this is the default, which
        is already filled out) - against the Location that was passed in. If
        you don't want a diary entry, just remove the whole Diary Entry bit here,
        and useful here for setting off Tasks and so forth.
    */

    public static string Dilemma_CaravanAnswer_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder entry = new EntryBuilder(d_location);
        /// Body text is generated here. It's in a text builder, because you
        /// can have *lots* of body text and multiple paragraphs! This is
        /// what is displayed in the Diary.
        ItemManager.ItemCollection items = GiveItemsToCaravan(caravan_wants_type);

        string bodyText = "A caravan arrived at the " + d_location.Name.ToLower();
        bodyText = bodyText + ". Inside were some men, women and children. They looked hungry and weak. Some were carrying weapons. ";

        if (items.Count > 0)
        {
            int charity_count = (int)GameState.Globals["Caravan_Charity_Count"];
            GameState.Globals["Caravan_Charity_Count"] = charity_count + 1;

            bodyText = bodyText + "\n\nWe gave them " + items.ToGroupedString().ToLower() + " and they moved on. ";
            foreach (ItemManager.Item item in items)
            {
                item.Destroy();
            }
        }
        else
        {
            bodyText = bodyText + "\n\nWe had nothing to offer them. ";
        }

        SetCaravanVisit();

        entry.AddString(bodyText);
        entry.WriteToDiary();

        return null;
    }
    #endregion

    #region Dilemma_CaravanAnswer2 - ShortDescription

    /*!
        This is the text that becomes the button description (depending on which
        Dilemma component you're creating - variables built in here like the
        Location are available if you use them in the same way as the normal
        sections above).

        Please make the short description short - this will keep the formatting
        a lot nicer. More than a paragraph is too long.
    */

    public static string Dilemma_CaravanAnswer2_ShortDescription(ref EventsManager.Dilemma _d)
    {
        return "Refuse.";
    }

    #endregion

    #region Dilemma_CaravanAnswer2 - OnClick

    /*!
        This will be run when you click on the response button. It's what will
        dynamically generate the text in your Diary (this is the default, which
        is already filled out) - against the Location that was passed in. If
        you don't want a diary entry, just remove the whole Diary Entry bit here,
        and useful here for setting off Tasks and so forth.
    */

    public static string Dilemma_CaravanAnswer2_OnClick(ref EventsManager.Dilemma _d)
    {
        EntryBuilder entry = new EntryBuilder(d_location);

        string bodyText = "A caravan arrived at the " + d_location.Name.ToLower();
        bodyText = bodyText + ". Inside were some men, women and children. They looked hungry and weak. Some were carrying weapons. ";

        bodyText = bodyText + "They asked for " + GetItemTypeAsString(caravan_wants_type) + ", but we sent them away. ";

        int denied_count = (int)GameState.Globals["Caravan_Denied"];
        if (denied_count >= 3)
        {
            bodyText = bodyText + "\n\nThis time, they said they won't be back. ";
            GameState.Globals["Caravan_Completed"] = true;
        }
        else
        {
            GameState.Globals["Caravan_Denied"] = (int)GameState.Globals["Caravan_Denied"] + 1;
            /// reset charity count back to 0, so that they have to give again
            GameState.Globals["Caravan_Charity_Count"] = 0;

            bodyText = bodyText + "\n\nThey said they might come back again. Maybe next time they'll have more luck. ";
        }

        d_location.MakeNoise(MapManager.Loudness.High, false);

        SetCaravanVisit();

        entry.AddString(bodyText);
        entry.WriteToDiary();

        return null;
    }
    #endregion


    private static string ResolveCombat(SurvivorManager.SurvivorCollection s_s)
    {
        string battleOutcomes = null;

        DebugHelper deb = new DebugHelper("Caravan Dilemma Combat", 30);
        deb.Add("Location", d_location);
        deb.Add("Survivors at location",  d_location.Survivors);

        int charity_count = (int)GameState.Globals["Caravan_Charity_Count"] * 2;
        int mob_size = charity_count;

        /// Snipe - snipe takedowns
        /// Here we need a secondary threshold - they want to pick off a few,
        ///     but not clean that place out with gunshots. So for every 3-4
        ///     takedowns by snipers, find a threshold to stop.
        TaskManager.Task snipe_task = null;
        foreach (TaskManager.Task this_task in d_location.ActiveTasks)
        {
            if (this_task.Name == "Snipe")
            {
                deb.Add("Snipers present", true);
                snipe_task = this_task;
            }
        }
        if (snipe_task != null)
        {
            if (snipe_task.AssignedSurvivors.Count > 0)
            {
                deb.Add("Snipers", snipe_task.AssignedSurvivors);

                int maxTakedowns = (int)Math.Ceiling((float)mob_size / 5);
                int takedowns = 0;
                deb.Add("Max sniper takedowns possible", maxTakedowns);

                SurvivorManager.SurvivorCollection new_sniping_survivors = new SurvivorManager.SurvivorCollection();


                foreach (SurvivorManager.Survivor sni in snipe_task.AssignedSurvivors)
                {
                    deb.Add("Sniper round", sni);
                    if (!ZafehouseScript_Task_Snipe.AssignWeapons(snipe_task, sni, "AccuracyFar"))
                    {
                        break;
                    }

                    for (int s = 0; s < charity_count; s++)
                    {
                        TaskCalculator calc = new TaskCalculator(snipe_task, 100, 95, 1.0f);
                        calc.AddSurvivorToolBonus(sni, "AccuracyFar", 1.0f);
                        calc.AddSurvivorEffectivenessBonus(sni, 0);
                        float charityDebuff = 0.5f;
                        calc.AddRelationshipPenalty(charityDebuff);
                        bool successful_roll = calc.RollAndAdjustRelationships();
                        if (successful_roll == true)
                        {
                            deb.Add("Sniper attempt", true);
                            takedowns = takedowns + 1;

                            ItemManager.Item sniping_weapon = sni.GetCustomTaskValue<ItemManager.Item>(snipe_task, "!sniping_weapon");
                            snipe_task.Location.MakeNoise(sniping_weapon.NoiseOnUse, true);
                            CombatHelpers.PlaySnipingWeaponSound(ref snipe_task, sniping_weapon);

                            /// Lose ammunition first
                            BattleManager.ConsumeAmmunition(sniping_weapon, 1, d_location.GetAllItems(true));
                            /// Add sniper to new Survivors
                            if (!(new_sniping_survivors.Contains(sni)))
                            {
                                new_sniping_survivors.Add(sni);
                            }
                        }
                        else
                        {
                            deb.Add("Takedown", false);
                        }
                    }
                }

                deb.Add("Total possible takedowns", takedowns);
                deb.Add("Actual takedowns", Math.Min(maxTakedowns, takedowns));

                int true_takedowns = Math.Min(maxTakedowns, takedowns);

                mob_size = mob_size - true_takedowns;
                deb.Add("Reduced mob size from snipers", mob_size);

                if (new_sniping_survivors.Count > 0)
                {
                    battleOutcomes = battleOutcomes + new_sniping_survivors.ToString() + " shot into the caravan, picking off " + (true_takedowns).ToWord().ToLower() + ". ";
                }
                else
                {
                    battleOutcomes = battleOutcomes + new_sniping_survivors.ToString() + " tried to pick them off from a distance, but couldn't get a clear shot. ";
                }
            }
        }
        /// Patrol - Hand to hand takedowns
        /// This will be lower, as the patrol will get out of melee range
        TaskManager.Task patrol_task = null;
        foreach (TaskManager.Task this_task in d_location.ActiveTasks)
        {
            if (this_task.Name == "Patrol")
            {
                deb.Add("Patrollers", true);
                patrol_task = this_task;
            }
        }
        if (patrol_task != null)
        {
            if (patrol_task.AssignedSurvivors.Count > 0)
            {
                deb.Add("Patrollers", patrol_task.AssignedSurvivors);

                int maxTakedowns = (int)Math.Ceiling((float)mob_size / 10);
                int takedowns = 0;
                deb.Add("Max patrol takedowns possible", maxTakedowns);

                foreach (SurvivorManager.Survivor patr in patrol_task.AssignedSurvivors)
                {
                    deb.Add("Patrol round", patr);
                    BattleManager.EquipBestWeaponForSurvivor(patr, d_location, null, BattleManager.SurvivorBattleResult.CombatDistances.Close, false, d_location.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious));

                    for (int s = 0; s < charity_count; s++)
                    {
                        TaskCalculator calc = new TaskCalculator(patrol_task, 100, 95, 1.0f);
                        calc.AddSurvivorToolBonus(patr, "AccuracyNear", 1.0f);
                        calc.AddSurvivorEffectivenessBonus(patr, 0);
                        float charityDebuff = 0.5f;
                        calc.AddRelationshipPenalty(charityDebuff);
                        bool successful_roll = calc.RollAndAdjustRelationships();
                        if (successful_roll == true)
                        {
                            deb.Add("Patrol takedown", true);
                            takedowns = takedowns + 1;
                        }
                        else
                        {
                            deb.Add("Takedown", false);
                        }
                    }
                }

                /// Clean up weapons, we only needed them for battle
                BattleManager.CleanUpAfterImpromptuBattle(patrol_task.AssignedSurvivors);

                deb.Add("Total possible patrol takedowns", takedowns);
                int true_takedowns = Math.Min(maxTakedowns, takedowns);
                deb.Add("Actual patrol takedowns", Math.Min(maxTakedowns, takedowns));

                mob_size = mob_size - true_takedowns;
                deb.Add("Reduced mob size from patrollers", mob_size);

                if (true_takedowns > 0)
                {
                    string our_their = "Their";
                    if (patrol_task.AssignedSurvivors.Count == 1)
                    {
                        our_their = patrol_task.AssignedSurvivors[0].HisHer();
                    }
                    battleOutcomes = battleOutcomes + patrol_task.AssignedSurvivors.ToString() + " rushed back from " + our_their.ToLower() + " patrol and assaulted the caravan, taking down " + (true_takedowns).ToWord().ToLower() + " of them. ";
                }
            }

        }

        /// Disrupt - traps at location
        /// go through traps one-by-one
        int howManyTraps = d_location.GetCurrentTraps();
        {
            int maxTakedowns = (int)Math.Ceiling((float)mob_size / 8);
            int trap_takedowns = 0;
            for (int t = 0; t < howManyTraps; t++)
            {
                /// 10% of injuring each
                if (GameManager.Random.Next(0, 9) == 0)
                {
                    trap_takedowns = trap_takedowns + 1;
                }
            }

            trap_takedowns = Math.Min(maxTakedowns, trap_takedowns);
            if (trap_takedowns > 0)
            {
                AudioManager.Play("com_6_trap_firing", AudioManager.VolumeLevels.Medium);
                mob_size = mob_size - trap_takedowns;
            }
        }

        /// fight against squirt and zombies
        /// what we could do here is have the zombies and the mob fight each other, with some dying instead of always
        /// reducing mob size by the entire number of zombies
        GameManager.Collections.ScoreCollection<ZombieManager.Zombie> zombies_at_location = d_location.GetZombiesInRadiusAroundLocation(2);
        if (zombies_at_location.Count > 0)
        {
            deb.Add("Starting surrounding zombies", zombies_at_location.Count);
            int maxZombieKills = (int)Math.Ceiling((float)zombies_at_location.Count / 2);
            deb.Add("Max possible z kills", maxZombieKills);
            int maxMobKills = (int)Math.Ceiling((float)mob_size / 10);
            deb.Add("Max possible mob kills", maxMobKills);
            int zombie_kills = 0;
            int mob_kills = 0;

            int chances = (int)Math.Ceiling((float)mob_size / ((float)zombies_at_location.Count) * 100);
            deb.Add("Mob chances", chances);
            /// Cap at 95%, leave room for bad luck
            if (chances > 95)
            {
                chances = 95;
            }
            deb.Add("Mob chances adjusted", chances);

            for (int w = 0; w < zombies_at_location.Count; w++)
            {
                if (chances > GameManager.Random.Next(0, 100))
                {
                    zombie_kills++;
                }
                else
                {
                    mob_kills++;
                }
            }

            zombie_kills = Math.Min(zombie_kills, maxZombieKills);
            deb.Add("Zombies killed by mob", zombie_kills);
            mob_kills = Math.Min(mob_kills, maxMobKills);
            deb.Add("Mob killed by zombies", mob_kills);

            for (int z = 0; z < zombie_kills; z++)
            {
                zombies_at_location[z].Kill();
            }
            mob_size = mob_size - mob_kills;

            /// battle outcomes
            if ((zombie_kills + mob_kills) > 0)
            {
                if (battleOutcomes != null)
                {
                    battleOutcomes = battleOutcomes + "\n\n";
                }
                battleOutcomes = battleOutcomes + "As the group got closer to the " + d_location.Name.ToLower() + ", they were attacked by zombies. ";
            }
            if (zombie_kills > 0)
            {
                battleOutcomes = battleOutcomes + "They quickly put down " + zombie_kills.ToWord().ToLower() + " zombies";
            }
            if (mob_kills > 0)
            {
                if (zombie_kills > 0)
                {
                    battleOutcomes = battleOutcomes + ", but lost " + mob_kills.ToWord().ToLower() + " of their own";
                }
                else
                {
                    battleOutcomes = battleOutcomes + "The group lost " + mob_kills.ToWord().ToLower() + " of their number";
                }
            }
            battleOutcomes = battleOutcomes + ". ";
        }

        /// At least 1
        if (mob_size == 0)
        {
            mob_size = 1;
        }
        deb.Add("Mob size", mob_size);

        BattleManager.BattleResult battleResult = BattleManager.DoImpromptuBattleSimulation(s_s, mob_size, 0, BattleManager.EnemyWeaponQualities.Poor, false, d_location, 4);

        string gatheredWeapon = CombatHelpers.DropEnemyWeaponsOnDeath(battleResult, d_location);

        /// Go through remaining mob, and check if any survivors are in the battleresult alive checks.
        SurvivorManager.SurvivorCollection this_location_survivors = new SurvivorManager.SurvivorCollection();
        this_location_survivors.AddRange(battleResult.SurvivorsAlive);
        this_location_survivors.AddRange(battleResult.SurvivorsKilled);

        SurvivorManager.SurvivorCollection this_unknown_survivors = new SurvivorManager.SurvivorCollection();
        this_unknown_survivors.AddRange(battleResult.EnemySurvivorsAlive);
        this_unknown_survivors.AddRange(battleResult.EnemySurvivorsKilled);

        string battle_update = null;
        string our_name = "we";
        if (this_location_survivors.Count == 1)
        {
            our_name = this_location_survivors[0].Name;
        }

        if (battleResult.SurvivorsWon == true)
        {
            battle_update = battle_update + "The ragged bunch were disorganised and inexperienced. It was over quickly - " + our_name + " wiped them out. ";
            battle_update = battle_update + "\n\nHopefully this will send a message to others. ";
        }
        else
        {
            /// they wiped us out
            if (d_location.Survivors.Count == 0)
            {
                /// didn't make it inside
                if (GameState.Survivors.LivingSurvivors.Count > 0)
                {
                    battle_update = battle_update + "They were hungry, weak and disorganised, yet they still managed to wipe us out. ";
                    battle_update = battle_update + "\n\nWe should be careful trying to attract attention. ";
                
                }
            }
            else if (battleResult.SurvivorsAlive.Count > 0)
            {
                /// some survivors made it inside
                battle_update = battle_update + "They made it inside the " + d_location.Name.ToLower() + " but it was over quickly. ";
                battle_update = battle_update + "They were weak and hungry and didn't put up much of a fight. ";

                if (battleResult.SurvivorsKilled.Count > 0)
                {
                    battle_update = battle_update + "\n\nUnfortunately, we lost " + battleResult.SurvivorsKilled.ToString() + ". ";
                }
            }
        }

        string injuryReport = CombatHelpers.GetFinalInjuryReport(battleResult, d_location);

        string weaponGatheredText = null;
        if (gatheredWeapon != null)
        {
            if (d_location.Survivors.Count > 0)
            {
                string findersName = "we";
                if (d_location.Survivors.Count == 1)
                {
                    findersName = d_location.Survivors[0].Name;
                }

                if (gatheredWeapon != null)
                {
                    weaponGatheredText = weaponGatheredText + findersName.ToSentenceCase() + " scavenged " + gatheredWeapon.ToLower() + " from the corpses. ";
                }
            }
        }

        string fullUpdate = null;
        if (battleOutcomes != null)
        {
            fullUpdate = fullUpdate + battleOutcomes + "\n\n";
        }
        if (battle_update != null)
        {
            fullUpdate = fullUpdate + battle_update + "\n\n";
        }
        if (weaponGatheredText != null)
        {
            fullUpdate = fullUpdate + "\n\n" + weaponGatheredText;
        }
        if (injuryReport != null)
        {
            fullUpdate = fullUpdate + "\n\n" + injuryReport;
        }

        // credit whatever weapon was dominant usage
        CombatHelpers.PlayBattleAudioForHumansVHumans(battleResult, this_location_survivors, d_location, true);

        GameState.Globals["Caravan_Completed"] = true;

        return fullUpdate;
    }

    private static ItemManager.ItemCollection GetItemsForBandits(LocationManager.Location d_location, int min_items)
    {
        ItemManager.ItemCollection items_selected = new ItemManager.ItemCollection();

        /// Somewhere with a reasonable amount of resources but no zombies
        /// Food, medical
        /// or Tools
        /// Remove "protected" items as well as general protection gear
        ItemManager.ItemCollection tools = d_location.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Tool, true).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);
        tools = tools.FilterOutProtectionGear();

        ItemManager.ItemCollection medical = d_location.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Medicine, true).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);
        ItemManager.ItemCollection food = d_location.GetAllItems().GetItemsOfType(ItemManager.Item.GameItemTypes.Food, true).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious);

        List<ItemManager.ItemCollection> checking_items = new List<ItemManager.ItemCollection> { food, tools, medical };
        /// we'll go for whatever's the most in this case.
        ItemManager.ItemCollection will_give_this = new ItemManager.ItemCollection();

        foreach (ItemManager.ItemCollection this_c in checking_items)
        {
            if (this_c.Count > will_give_this.Count)
            {
                will_give_this = this_c;
            }
        }
        if (will_give_this.Count >= min_items)
        {
            items_selected = will_give_this;
        }

        return items_selected;
    }

    public static void SetCaravanVisit()
    {
        GameState.Globals["Caravan_LastVisit"] = GameManager.CurrentDate;
        GameState.Globals["Caravan_Visited"] = true;
    }

    public static string GetItemTypeAsString(ItemManager.Item.GameItemTypes item_type)
    {
        string type_as_string = null;

        switch (item_type)
        {
            case ItemManager.Item.GameItemTypes.Tool:
                type_as_string = "tools";
                break;
            case ItemManager.Item.GameItemTypes.Food:
                type_as_string = "food";
                break;
            case ItemManager.Item.GameItemTypes.Medicine:
                type_as_string = "medical supplies";
                break;
        }

        return type_as_string;
    }

    private static ItemManager.ItemCollection GiveItemsToCaravan(ItemManager.Item.GameItemTypes item_type)
    {
        ItemManager.ItemCollection given_items = new ItemManager.ItemCollection();

        ItemManager.ItemCollection items = d_location.GetAllItems().GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(item_type, false);

        items = items.FilterOutProtectionGear();

        /// Halve items found
        int giveItems = (int)Math.Floor((float)items.Count / 2);

        /// Just randomly sort, doesn't really matter which ones we keep
        GameManager.Functions.ShuffleList(ref items);

        for (int i = 0; i < giveItems; i++)
        {
            given_items.Add(items[i]);
            d_location.RemoveItem(items[i]);
        }

        return given_items;
    }

    public static LocationManager.Location GetAttractorLocation()
    {
        List<LocationManager.Location> locations_to_attract_bandits = new List<LocationManager.Location>();
        foreach (SurvivorManager.Survivor sur in GameState.Survivors.LivingSurvivors)
        {
            /// Get locations with survivors who are spotting
            /// More is more, but last one with items will do
            if (sur.Location != null)
            {
                /// must have somewhere in the base

                if (sur.Location.Survivors.Count >= 1)
                {
                    if (sur.Location.GetAdjacentZombies().Count < 20)
                    {
                        if (GetItemsForBandits(sur.Location, 0).Count >= 5)
                        {
                            /// must be spotting
                            foreach (TaskManager.Task tas in sur.Location.ActiveTasks)
                            {
                                if (tas.Name == "Spot")
                                {
                                    if (tas.GetDynamicVariableObject<string>("attract_option") == "attract_flashlight" || tas.GetDynamicVariableObject<string>("attract_option") == "attract_beacon")
                                    {
                                        locations_to_attract_bandits.Add(sur.Location);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        if (locations_to_attract_bandits.Count > 0)
        {
            GameManager.Functions.ShuffleList(ref locations_to_attract_bandits);

            return locations_to_attract_bandits[0];
        }


        return null;
    }

    public static string GetAttractionStrategy(LocationManager.Location loc)
    {
        string attraction_type = null;
        foreach (TaskManager.Task tas in loc.ActiveTasks)
        {
            if (tas.Name == "Spot")
            {
                if (tas.GetDynamicVariableObject<string>("attract_option") == "attract_flashlight" ||
                    tas.GetDynamicVariableObject<string>("attract_option") == "attract_beacon")
                {
                    attraction_type = tas.GetDynamicVariableObject<string>("attract_option");
                    break;
                }
            }
        }

        return attraction_type;
    }
}
