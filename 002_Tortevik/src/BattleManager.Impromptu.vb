' Runs a fight between a survivor party and generated NPC enemies, minute by minute, and converts
' worn protective tools into shared defense bonuses. DoImpromptuBattleSimulation either swaps the
' inputs for PredictorStore copies (simulation mode) or uses the real survivors. It arms the
' enemies, builds an interleaved turn order and calls CalculateDefenseBonuses before the loop. The
' loop runs until one side is wiped out, the survivor death cap is hit or the time limit passes.
' Shared state read or reset here includes ImpromptuBattleSimulationMode,
' SurvivorDeathCapForNextImpromptuBattle, ImpromptuResults and ImpromptuBattleCauseOfDeath.
Imports GameManager.Collections
Imports Tortevik.SurvivorManager
Imports Tortevik.ItemManager
Imports Tortevik.LocationManager

Partial Public Class BattleManager

#Region "Impromptu battles"

    ''' <summary>
    ''' Simulates combat between a party of survivors and a number of enemies. No actual data will be modified, unless ImpromptuBattleSimulationMode has been turned OFF. 
    ''' </summary>
    ''' <param name="rangedEnemiesPercentage">A percentage value specifying the percentage of enemies that will use ranged weapons.</param>
    ''' <param name="atLocation">The location where the battle is taking place.</param>
    ''' <param name="enemyHandicap">Applies a multiplier to the hit damage of the enemies. I.E.: 0.5 will lower the amount of hit damage by half.</param>
    ''' <param name="useMeleeOnly">Forces survivors to use melee weapons only.</param>
    ''' <param name="distance">The ranged combat distance, if appliable.</param>
    Public Shared Function DoImpromptuBattleSimulation(ByVal survivors As SurvivorCollection, ByVal enemiesCount As Integer, ByVal rangedEnemiesPercentage As Integer, ByVal weaponQuality As EnemyWeaponQualities, ByVal useUnorthodoxWeapons As Boolean, Optional ByVal atLocation As Location = Nothing, Optional ByVal MaxCombatDurationInMinutes As Integer = -1, Optional ByVal enemyHandicap As Single = 1, Optional ByVal useMeleeOnly As Boolean = False, Optional ByVal distance As SurvivorBattleResult.CombatDistances = SurvivorBattleResult.CombatDistances.Close, Optional ByVal items As ItemManager.ItemCollection = Nothing) As BattleResult

        ' Pool of items handed to CalculateDefenseBonuses; filled after the turn order is built.
        Dim itemsPool As ItemCollection

        ' In simulation mode the store is rebuilt from scratch, and the later reassignments point
        ' survivors and atLocation at the copies. Attacks, deaths and position changes below
        ' therefore land on the copies, not on game objects.
        If ImpromptuBattleSimulationMode Then

            'Data initialization
            PredictorStore.Reset()
            ' Survivors are copied together with the game's relationship data, so the copies keep
            ' the same relationships.
            PredictorStore.CopySurvivors(survivors, GameState.Survivors.Relationships)
            If atLocation IsNot Nothing Then
                ' Only items marked Obvious at the location are considered, and of those only
                ' weapons and ammunition are copied into the store.
                Dim obviousItems As ItemCollection = atLocation.GetAllItems.GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious)
                PredictorStore.CopyItems(obviousItems.GetItemsOfType(Item.GameItemTypes.Weapon, False))
                PredictorStore.CopyItems(obviousItems.GetItemsOfType(Item.GameItemTypes.Ammunition, False))
            End If
            If items IsNot Nothing Then PredictorStore.CopyItems(items)
            'Assignments (to avoid unwanted modifications to original objects)
            survivors = PredictorStore.Survivors
            ' The copied location replaces the real one only when a location was given; otherwise
            ' atLocation stays Nothing.
            If atLocation IsNot Nothing Then atLocation = PredictorStore.Location

        Else
            'Simulate combat fatigue
            For Each survivor In survivors
                ' Outside simulation mode, each survivor gains 5 Filth before the fight starts.
                survivor.Filth += 5
            Next
        End If

        Dim result As New BattleResult
        ' survivorsSet is the working list that enemies target and that the victory check counts;
        ' dead survivors are removed from it, while survivors itself is left unchanged.
        Dim survivorsSet As SurvivorCollection = GetSurvivorsOrderedByBestCombatants(survivors)

        result.SurvivorsAlive.AddRange(survivorsSet)

        ' Keeps the percentage between 0 and 100 before any counts are derived from it.
        rangedEnemiesPercentage = HelperFunctions.Clamp(rangedEnemiesPercentage, 100, 0)
        Dim meleeEnemiesPercentage As Integer = 100 - rangedEnemiesPercentage
        ' Example: 25% of 10 enemies gives 2.5, which CInt rounds to the even value 2, leaving 8
        ' melee enemies.
        Dim rangedEnemiesCount As Integer = CInt(CSng(rangedEnemiesPercentage / 100) * enemiesCount)
        ' Any non-zero percentage yields at least one ranged enemy, e.g. 5% of 3 enemies gives
        ' 0.15, which rounds to 0 and is raised to 1.
        If rangedEnemiesCount = 0 And rangedEnemiesPercentage > 0 Then rangedEnemiesCount = 1
        Dim meleeEnemiesCount As Integer = enemiesCount - rangedEnemiesCount

        Dim enemySet As New SurvivorCollection
        Dim rangedWeapons As New ItemCollection
        Dim meleeWeapons As New ItemCollection
        Dim allowedGameItemValues As New List(Of ItemManager.Item.GameItemValues)

        ' Each quality tier allows a window of three item value grades, and neighbouring tiers
        ' overlap by one or two grades.
        Select Case weaponQuality
            Case EnemyWeaponQualities.Poor
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.None)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.VeryLow)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Low)
            Case EnemyWeaponQualities.Average
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Low)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Average)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Good)
            Case EnemyWeaponQualities.Good
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Average)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Good)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Great)
            Case EnemyWeaponQualities.Excellent
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Good)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Great)
                allowedGameItemValues.Add(ItemManager.Item.GameItemValues.Fantastic)
        End Select

        ' The second argument passed is the negation of useUnorthodoxWeapons.
        Dim weaponsPool As ItemCollection = ItemDatabase.GetItemsOfType(Item.GameItemTypes.Weapon, (Not useUnorthodoxWeapons))
        For Each weapon In weaponsPool
            ' Weapons that cannot be equipped, are special or are temporary are skipped. A weapon
            ' named "handgun" (any letter case) passes even when its value grade is outside the
            ' window.
            If weapon.CannotBeEquipped = False AndAlso weapon.IsSpecial = False AndAlso weapon.Temporary = False AndAlso (allowedGameItemValues.Contains(weapon.ItemValue) Or weapon.Name.ToLower = "handgun") Then
                Dim prop As Item.WeaponProperties = DirectCast(weapon.GetProperty(Item.GameItemTypes.Weapon), Item.WeaponProperties)
                If prop.IsMelee = True Then
                    meleeWeapons.Add(weapon)
                Else
                    rangedWeapons.Add(weapon)
                End If
            End If
        Next

        If rangedWeapons.Count > 0 Then
            For i As Integer = 1 To rangedEnemiesCount
                Dim survivor As Survivor = CreateNewNPCSurvivor()
                ' Each ranged enemy draws a random weapon from the current ranged pool.
                Dim weapon As Item = rangedWeapons(Core.RND.Next(0, rangedWeapons.Count - 1))
                Dim prop As Item.WeaponProperties = weapon.GetProperty(Of Item.WeaponProperties)()
                ' A drawn shotgun-ammo weapon is taken out of the pool while another ranged weapon
                ' remains, so later enemies draw from the rest; the last remaining weapon is never
                ' removed.
                If prop.AmmunitionType = Item.WeaponProperties.AmmunitionTypes.Shotgun AndAlso rangedWeapons.Count > 1 Then
                    rangedWeapons.Remove(weapon)
                End If
                Dim ammo As Item = Nothing
                Dim ammoType As Item.WeaponProperties.AmmunitionTypes = weapon.GetProperty(Of Item.WeaponProperties).AmmunitionType
                Dim ammoQuantity As Integer = 0
                ' Uses the first ammunition item listed for the weapon's ammunition type.
                ammo = AllAmmunitionTypes.GetAmmunitionOfType(ammoType)(0)
                ' Ammunition types not listed here leave the quantity at 0.
                Select Case ammoType
                    Case Item.WeaponProperties.AmmunitionTypes.Pistol
                        ammoQuantity = 30
                    Case Item.WeaponProperties.AmmunitionTypes.Rifle
                        ammoQuantity = 60
                    Case Item.WeaponProperties.AmmunitionTypes.Shotgun
                        ammoQuantity = 20
                    Case Item.WeaponProperties.AmmunitionTypes.Crossbow
                        ammoQuantity = 20
                End Select
                ' The weapon is cloned, so enemies don't share one item instance. The indexes 0
                ' and 1 below depend on the weapon being added first and the ammunition second to
                ' the new NPC's items.
                survivor.Items.Add(weapon.Clone(True))
                survivor.BattleProperties.AssignedWeapon = survivor.Items(0)
                survivor.Items.AddQuantity(ammo, ammoQuantity)
                survivor.BattleProperties.AssignedAmmunition = survivor.Items(1)
                enemySet.Add(survivor)
            Next
        Else
            ' When no ranged weapon qualifies, the ranged quota is added to the melee enemies, and
            ' the ranged count becomes 0 for the defense weighting.
            meleeEnemiesCount += rangedEnemiesCount
            rangedEnemiesCount = 0
        End If

        For i As Integer = 1 To meleeEnemiesCount
            Dim survivor As Survivor = CreateNewNPCSurvivor()
            ' Melee enemies get a random melee weapon and no ammunition.
            Dim weapon As Item = meleeWeapons(Core.RND.Next(0, meleeWeapons.Count - 1))
            survivor.Items.Add(weapon.Clone(True))
            survivor.BattleProperties.AssignedWeapon = survivor.Items(0)
            enemySet.Add(survivor)
        Next

        result.EnemySurvivorsAlive.AddRange(enemySet)

        Dim turnOrder As New List(Of SurvivorInitiativeElement)
        ' Both sides are scored by full Acumen to decide who acts first.
        Dim survivorsInitiative As New ScoreCollection(Of Survivor)
        Dim enemiesInitiative As New ScoreCollection(Of Survivor)

        For Each survivor In survivors
            survivorsInitiative.Add(survivor, survivor.Statistics.Acumen.Full)
            Dim surRes As New SurvivorBattleResult
            surRes.Survivor = survivor
            result.SurvivorBattleResults.Add(survivor, surRes)
        Next

        For Each survivor In enemySet
            enemiesInitiative.Add(survivor, survivor.Statistics.Acumen.Full)
            ' Enemy stats are forced by the quality tier. Only Excellent enemies holding a ranged
            ' weapon may hit 2 targets; all others hit 1.
            Select Case weaponQuality
                Case EnemyWeaponQualities.Poor
                    survivor.BattleProperties.ForcedAccuracy = 55
                    survivor.BattleProperties.ForcedDamage = 35
                    survivor.BattleProperties.ForcedMaxTargets = 1
                Case EnemyWeaponQualities.Average
                    survivor.BattleProperties.ForcedAccuracy = 65
                    survivor.BattleProperties.ForcedDamage = 45
                    survivor.BattleProperties.ForcedMaxTargets = 1
                Case EnemyWeaponQualities.Good
                    survivor.BattleProperties.ForcedAccuracy = 75
                    survivor.BattleProperties.ForcedDamage = 55
                    survivor.BattleProperties.ForcedMaxTargets = 1
                Case EnemyWeaponQualities.Excellent
                    survivor.BattleProperties.ForcedAccuracy = 85
                    survivor.BattleProperties.ForcedDamage = 65
                    survivor.BattleProperties.ForcedMaxTargets = If(survivor.BattleProperties.AssignedWeapon IsNot Nothing AndAlso survivor.BattleProperties.AssignedWeapon.GetWeaponType = Item.WeaponType.Ranged, 2, 1)
            End Select
            Dim surRes As New SurvivorBattleResult
            surRes.Survivor = survivor
            result.EnemySurvivorBattleResults.Add(survivor, surRes)
        Next

        ' cnt cycles through the survivors' initiative order while enemies are placed.
        Dim cnt As Integer = 0

        ' Tracks survivors not yet given a slot, so they can be appended after the interleaving.
        Dim survivorsLeftOut As New List(Of Survivor)(survivors)

        ' Each enemy is preceded by the next survivor in initiative order, wrapping around.
        ' Example: survivors A, B and enemies X, Y, Z give A X B Y A Z, so A gets two turns per
        ' minute. With survivors A, B, C and enemy X the order is A X, then B and C are appended.
        For Each survivor In enemiesInitiative
            If survivorsInitiative.Count > 0 Then
                Dim survElem As New SurvivorInitiativeElement
                survElem.Survivor = survivorsInitiative.GetItemAtIndex(cnt)
                survivorsLeftOut.Remove(survElem.Survivor)
                turnOrder.Add(survElem)
                If cnt >= survivorsInitiative.Count - 1 Then
                    cnt = 0
                Else
                    cnt += 1
                End If
            End If
            Dim elem As New SurvivorInitiativeElement
            elem.Survivor = survivor
            turnOrder.Add(elem)
        Next

        For Each survivor In survivorsLeftOut
            Dim survElem As New SurvivorInitiativeElement
            survElem.Survivor = survivor
            turnOrder.Add(survElem)
        Next

        ' Protective items come from the location (the copy in simulation mode), else from the
        ' given items, else from tools the survivors carry.
        itemsPool = New ItemCollection

        If atLocation IsNot Nothing Then
            itemsPool = atLocation.GetAllItems
        ElseIf items IsNot Nothing Then
            itemsPool = items
        Else
            For Each survivor In survivors
                itemsPool.AddRange(survivor.Items.GetItemsOfType(Item.GameItemTypes.Tool, False))
            Next
        End If

        ' Defense items are weighted toward whichever enemy type is in the majority; a tie applies
        ' no weighting.
        If meleeEnemiesCount > rangedEnemiesCount Then
            CalculateDefenseBonuses(survivors, itemsPool, DefensePreferenceWeights.Melee, result)
        ElseIf meleeEnemiesCount < rangedEnemiesCount Then
            CalculateDefenseBonuses(survivors, itemsPool, DefensePreferenceWeights.Ranged, result)
        Else
            CalculateDefenseBonuses(survivors, itemsPool, DefensePreferenceWeights.None, result)
        End If

        ' Each loop iteration is one minute of combat, in which every live entry in the turn order
        ' acts once.
        Do
            result.BattleDurationInMinutes += 1
            For Each survivorElem As SurvivorInitiativeElement In turnOrder
                ' The element's Dead flag is set by the sweep below, so dead fighters lose their
                ' remaining turns.
                If survivorElem.Dead = False Then
                    'Survivor attacks
                    Dim survivor As Survivor = survivorElem.Survivor
                    Dim survivorResult As SurvivorBattleResult
                    ' The IsNPC flag decides which side's result dictionary records this attacker.
                    If survivor.IsNPC Then
                        survivorResult = result.EnemySurvivorBattleResults(survivor)
                    Else
                        survivorResult = result.SurvivorBattleResults(survivor)
                    End If
                    Dim weapon As Item = Nothing
                    Dim combatDistance As SurvivorBattleResult.CombatDistances = distance
                    ' Enemies always use their pre-assigned weapon. A party survivor is equipped
                    ' only when it has no assigned weapon yet, so equipping happens on its first
                    ' turn only.
                    If survivor.IsNPC Then
                        weapon = survivor.BattleProperties.AssignedWeapon
                    ElseIf survivor.IsNPC = False And survivor.BattleProperties.AssignedWeapon Is Nothing Then
                        ' In simulation mode without a location, the weapon comes from the
                        ' predictor store's items; otherwise from the given items, or from
                        ' whatever the equip routine finds with Nothing.
                        If ImpromptuBattleSimulationMode = True And atLocation Is Nothing Then
                            EquipBestWeaponForSurvivor(survivor, atLocation, Nothing, combatDistance, useMeleeOnly, PredictorStore.AvailableItems)
                        Else
                            If items IsNot Nothing Then
                                EquipBestWeaponForSurvivor(survivor, atLocation, Nothing, combatDistance, useMeleeOnly, items)
                            Else
                                EquipBestWeaponForSurvivor(survivor, atLocation, Nothing, combatDistance, useMeleeOnly, Nothing)
                            End If
                        End If
                        weapon = survivor.BattleProperties.AssignedWeapon
                    End If
                    ' Melee users are pinned to position 0. Ranged users roll their move chance
                    ' each turn to step the position up (max 4), and on a failed roll step it down
                    ' (min 0).
                    If survivor.BattleProperties.AssignedWeapon.GetProperty(Of Item.WeaponProperties).IsMelee = True Then
                        survivor.BattleProperties.BattlePosition = 0
                    Else
                        Dim moveChance As Integer = survivor.GetSurvivorMoveChance
                        If GameManager.Functions.Roll(moveChance) Then
                            survivor.BattleProperties.BattlePosition = Math.Min(4, survivor.BattleProperties.BattlePosition + 1)
                        Else
                            survivor.BattleProperties.BattlePosition = Math.Max(0, survivor.BattleProperties.BattlePosition - 1)
                        End If
                    End If
                    Dim pick As SurvivorCollection
                    If survivor.IsNPC Then
                        ' Each side picks targets only from the other side's live list, and the
                        ' sweep below keeps both lists current.
                        pick = SurvivorPickTargetsFromSurvivors(survivor, survivorsSet)
                    Else
                        pick = SurvivorPickTargetsFromSurvivors(survivor, enemySet)
                    End If
                    If pick.Count > 0 Then
                        Dim handicap As Single = 1
                        ' The enemy handicap scales only NPC attacks; party survivors always
                        ' attack at 1.
                        If survivor.IsNPC Then handicap = enemyHandicap
                        SurvivorAttackSurvivors(result, survivorResult, survivor, pick, combatDistance, atLocation, Nothing, Nothing, Nothing, handicap)
                    End If

                End If

                ' After every single turn the whole order is swept, so a fighter killed mid-minute
                ' is removed before the next attacker picks targets. Duplicate entries for one
                ' survivor are all marked, and the Contains checks keep the killed lists free of
                ' repeats.
                For Each survivorElem2 As SurvivorInitiativeElement In turnOrder
                    If survivorElem2.Dead = False Then
                        Dim survivor As Survivor = survivorElem2.Survivor
                        If survivor.Dead = True Then
                            survivorElem2.Dead = True
                            If survivor.IsNPC = True Then
                                enemySet.Remove(survivor)
                                result.EnemySurvivorsAlive.Remove(survivor)
                                If result.EnemySurvivorsKilled.Contains(survivor) = False Then result.EnemySurvivorsKilled.Add(survivor)
                            Else
                                survivorsSet.Remove(survivor)
                                result.SurvivorsAlive.Remove(survivor)
                                If result.SurvivorsKilled.Contains(survivor) = False Then result.SurvivorsKilled.Add(survivor)
                            End If
                        End If
                    End If
                Next

            Next

            'If the max combat duration has been set and reached, leave the loop and return the result
            If MaxCombatDurationInMinutes > 0 AndAlso result.BattleDurationInMinutes >= MaxCombatDurationInMinutes Then
                ' The time limit is checked before the win and loss conditions, so a fight
                ' reaching its limit leaves SurvivorsWon unset by this routine even if a side was
                ' wiped out in that minute.
                result.MaxDurationReached = True
                Exit Do
            End If

            'Victory & defeat conditions
            If survivorsSet.Count = 0 Then

                ' Losing all survivors ends the fight as a defeat.
                result.SurvivorsWon = False ' Prevent an eventual victory variable reset

                'If we reach this point, it means that by ending the fight we exit the loop

                Exit Do

            ElseIf enemySet.Count = 0 Then

                ' Killing every enemy ends the fight as a victory.
                result.SurvivorsWon = True ' Prevent an eventual defeat variable reset

                'If we reach this point, it means that by ending the fight we exit the loop

                Exit Do

            ElseIf SurvivorDeathCapForNextImpromptuBattle > -1 AndAlso result.SurvivorsKilled.Count >= SurvivorDeathCapForNextImpromptuBattle Then

                ' Reaching the death cap ends the fight and counts as a victory; a cap of -1 turns
                ' this check off.
                result.SurvivorsWon = True ' Prevent an eventual defeat variable reset

                'If we reach this point, it means that by ending the fight we exit the loop

                Exit Do

            End If

            'Any code reaching this point WILL continue the current loop iteration to the next one

        Loop

        ' The death cap applies to one battle only and is switched off again here.
        SurvivorDeathCapForNextImpromptuBattle = -1

        If ImpromptuBattleSimulationMode Then

            ' Clearing the store discards the copies used in this run.
            PredictorStore.Reset()

            'Prepare simulation results
            ImpromptuResults.TotalFights += 1
            If survivorsSet.Count > 0 Then ImpromptuResults.Victories += 1
            ' Adds this fight's loss percentage to the running total, e.g. 1 of 4 survivors killed
            ' adds 25.
            ImpromptuResults.AverageSurvivorsKilled += (result.SurvivorsKilled.Count / survivors.Count) * 100D
            ' Adds the percentage of enemies killed, e.g. 10 enemies with 3 left adds 70.
            ImpromptuResults.AverageEnemiesKilled += (enemiesCount - enemySet.Count) / enemiesCount * 100D

        Else

            'Inflict filthiness to all survivors and reset bonuses
            CleanUpAfterBattle(atLocation, survivorsSet)

        End If

        ' The cause-of-death text is cleared after every battle.
        ImpromptuBattleCauseOfDeath = ""

        Return result

    End Function

#End Region

#Region "Defense bonuses algorithm"

    ''' <summary>
    ''' Calculates the average final combat bonuses for all the incoming survivors, assigning them MeleeDefenseBonus and RangedDefenseBonus properties. The BattleProperties.DefenseBonusesSet will be set to true once the bonuses are calculated.
    ''' </summary>
    ''' <param name="preferenceWeight">If set to anything other than None, then a prefence weight will be applied on items with a melee or ranged score, based in the specified value, when calculating the score.</param>
    Public Shared Sub CalculateDefenseBonuses(ByVal survivors As SurvivorCollection, ByVal itemPool As ItemCollection, Optional ByVal preferenceWeight As DefensePreferenceWeights = DefensePreferenceWeights.None, Optional ByVal battleResult As BattleResult = Nothing)

        ' With no survivors or no items the routine does nothing, and survivors keep whatever
        ' bonuses they already had.
        If survivors IsNot Nothing AndAlso survivors.Count > 0 AndAlso itemPool IsNot Nothing AndAlso itemPool.Count > 0 Then

            ' A recalculation runs only when at least one survivor has no bonuses set yet. When it
            ' runs, every survivor is overwritten.
            Dim needsRecalculation As Boolean = False
            Dim copsInvolved As Boolean = False

            For Each surv In survivors
                ' A survivor whose occupation is named "Police officer" raises the final bonuses
                ' by 25%.
                If surv.Occupation IsNot Nothing AndAlso surv.Occupation.Name = "Police officer" Then copsInvolved = True
                If surv.BattleProperties.DefenseBonusesSet = False Then
                    needsRecalculation = True
                End If
            Next

            If needsRecalculation = True Then

                ' Only Obvious tools are candidates.
                Dim downgradedItemPool As ItemCollection = itemPool.GetItemsOfType(Item.GameItemTypes.Tool, False).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious)

                ' Iterating a list copy lets destroyed items and items with zero ConditionBonus be
                ' removed from the pool during the loop.
                For Each it In downgradedItemPool.ToList
                    Dim prop As Item.ToolProperties = DirectCast(it.GetProperty(Item.GameItemTypes.Tool), Item.ToolProperties)
                    If it.Destroyed = True Or prop.ConditionBonus = 0 Then
                        downgradedItemPool.Remove(it)
                    End If
                Next

                Dim survivorsCount As Integer = survivors.Count
                ' Counts the items taken per body slot; each slot may hold as many items as there
                ' are survivors.
                Dim itemScores As New Dictionary(Of Item.BodyLocations, Integer)
                itemScores.Add(Item.BodyLocations.Head, 0)
                itemScores.Add(Item.BodyLocations.Chest, 0)
                itemScores.Add(Item.BodyLocations.Arms, 0)
                ' Caps the total at survivors times tracked slots, e.g. 2 survivors allow 6 items.
                Dim maxItemsRange As Integer = survivorsCount * itemScores.Count
                Dim currentItemsEquipped As Integer = 0
                Dim currentMeleeBonusScore As Single = 0
                Dim currentRangedBonusScore As Single = 0
                ' Descending order makes the highest-weighted item get taken first.
                Dim pool As New ScoreCollection(Of Item) : pool.SortMode = SortModes.Descending
                Dim rangedItemsMultiplier As Single = 1
                Dim meleeItemsMultiplier As Single = 1
                ' The multiplier affects only the ranking, not the summed bonus. Example with a
                ' Melee preference: a helmet with M20 R10 scores 110, and a vest with M10 R30
                ' scores 80, so the helmet is taken first.
                Select Case preferenceWeight
                    Case DefensePreferenceWeights.Melee
                        meleeItemsMultiplier = 5
                    Case DefensePreferenceWeights.Ranged
                        rangedItemsMultiplier = 5
                End Select

                Dim prestring As String = "Protective items found: "

                ' Only body-worn tools with some melee or ranged protection enter the ranking.
                For Each it In downgradedItemPool
                    If it.WornOnBody <> Item.BodyLocations.None Then
                        Dim prop As Item.ToolProperties = DirectCast(it.GetProperty(Item.GameItemTypes.Tool), Item.ToolProperties)
                        If prop IsNot Nothing AndAlso (prop.MeleeProtectionBonus > 0 Or prop.RangedProtectionBonus > 0) Then
                            Dim lDefBonus As Single = (prop.MeleeProtectionBonus * meleeItemsMultiplier) + (prop.RangedProtectionBonus * rangedItemsMultiplier)
                            pool.Add(it, lDefBonus)
                            prestring &= it.Name & " [M: " & prop.MeleeProtectionBonus.ToString & "] [R: " & prop.RangedProtectionBonus.ToString & "], "
                        End If
                    End If
                Next

                DebugManager.Log.Write(prestring, False)
                DebugManager.Log.Write("---", False)
                prestring = "Protective items equipped: "

                For Each it In pool
                    ' An item is taken only while its slot still has room, e.g. with 2 survivors
                    ' the third-best chest item is skipped.
                    If itemScores(it.WornOnBody) < survivorsCount Then
                        Dim prop As Item.ToolProperties = DirectCast(it.GetProperty(Item.GameItemTypes.Tool), Item.ToolProperties)
                        ' Raw, unweighted protection values are summed.
                        currentMeleeBonusScore += prop.MeleeProtectionBonus
                        currentRangedBonusScore += prop.RangedProtectionBonus
                        itemScores(it.WornOnBody) += 1
                        currentItemsEquipped += 1
                        If battleResult IsNot Nothing AndAlso battleResult.ProtectiveItemsEquipped.Contains(it) = False Then battleResult.ProtectiveItemsEquipped.Add(it)
                        prestring &= it.Name & " [" & it.WornOnBody.ToString & ": " & itemScores(it.WornOnBody).ToString & "] [M: " & prop.MeleeProtectionBonus.ToString & "] [R: " & prop.RangedProtectionBonus.ToString & "], "
                    End If
                    ' Ranking stops once every slot of every survivor is filled.
                    If currentItemsEquipped >= maxItemsRange Then
                        Exit For
                    End If
                Next

                DebugManager.Log.Write(prestring, False)
                DebugManager.Log.Write("---", False)
                prestring = "Final protective bonuses: "
                DebugManager.Log.Write(prestring, False)

                ' The sums become a per-survivor fraction, e.g. a melee total of 60 shared by 2
                ' survivors gives 60 / 100 / 2 = 0.3.
                currentMeleeBonusScore = currentMeleeBonusScore / 100 / survivors.Count
                currentRangedBonusScore = currentRangedBonusScore / 100 / survivors.Count

                prestring = "Full M: " & currentMeleeBonusScore.ToString & ", Full R: " & currentRangedBonusScore.ToString
                DebugManager.Log.Write(prestring, False)

                ' With a police officer present, 0.3 becomes 0.375.
                If copsInvolved = True Then
                    currentMeleeBonusScore *= 1.25F
                    currentRangedBonusScore *= 1.25F
                End If

                ' Each bonus is kept between 0 and 0.4, so 0.5 would be cut to 0.4.
                currentMeleeBonusScore = HelperFunctions.Clamp(currentMeleeBonusScore, 0.4F, 0.0F)
                currentRangedBonusScore = HelperFunctions.Clamp(currentRangedBonusScore, 0.4F, 0.0F)

                ' The clamped averages are also recorded on the battle result when one is given.
                If battleResult IsNot Nothing Then
                    battleResult.AverageMeleeProtectionValue = currentMeleeBonusScore
                    battleResult.AverageRangedProtectionValue = currentRangedBonusScore
                End If

                prestring = "Clamped M: " & currentMeleeBonusScore.ToString & ", Clamped R: " & currentRangedBonusScore.ToString
                DebugManager.Log.Write(prestring, False)

                DebugManager.Log.Write("---", False)

                ' Every survivor receives the same averaged bonuses, and the flag stops later
                ' calls from recomputing while all survivors keep it set.
                For Each surv In survivors
                    surv.BattleProperties.DefenseBonusesSet = True
                    surv.BattleProperties.MeleeDefenseBonus = currentMeleeBonusScore
                    surv.BattleProperties.RangedDefenseBonus = currentRangedBonusScore
                Next

            End If

        End If

    End Sub

#End Region

End Class
