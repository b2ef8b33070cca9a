Partial Public Class BattleManager

    ''' <summary>
    ''' Runs every strike of one attacker's turn, and each strike can change the live state of the
    ''' attacker and target. Each pass of the loop picks a target, builds accuracy and damage,
    ''' applies the hit and gives grit a chance to reroll a miss. It then records the result, makes
    ''' noise, and drops the target from the working list once it is dead. battleResult and result
    ''' must be non-null, because results are added to them unconditionally.
    ''' </summary>
    Private Shared Sub AttackTargets(ByRef battleResult As BattleResult, ByRef result As SurvivorBattleResult, ByVal s As SurvivorManager.Survivor, ByVal enemies As List(Of Entity), ByVal combatDistance As SurvivorBattleResult.CombatDistances, Optional ByVal l As LocationManager.Location = Nothing, Optional ByVal r As LocationManager.Location.Room = Nothing, Optional ByVal accuracyModifier As Single = 1.0F)
        ' Attacking counts as activity, so the inactivity counter restarts on every call, even
        ' when no strike lands.
        s.HoursOfInactivity = 0

        Dim usedWeapon As ItemManager.Item = s.BattleProperties.AssignedWeapon

        Dim weaponProperty As ItemManager.Item.WeaponProperties = usedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

        Dim enemiesToAttack As List(Of Entity)

        Dim k As Integer

        Dim ammoSpent As Boolean = False
        Dim totalAmmo As Integer = 0

        ' Ammunition is counted differently by mode. Simulated player survivors count from
        ' PredictorStore.AvailableItems, other non-breaching players pass Nothing, and breaching
        ' players count from their own Items. NPCs, and simulated breaching players, keep
        ' totalAmmo at 0.
        If s.IsNPC = False And s.BreachingCombatMode = False Then
            If s.Simulated = True Then
                totalAmmo = BattleManager.GrabAmmunition(s, PredictorStore.AvailableItems, 0)
            Else
                totalAmmo = BattleManager.GrabAmmunition(s, Nothing, 0)
            End If
        ElseIf s.IsNPC = False And s.BreachingCombatMode = True Then
            If s.Simulated = False Then
                totalAmmo = BattleManager.GrabAmmunition(s, s.Items, 0)
            End If
        End If

        If s.IsNPC = False And weaponProperty.IsMelee = False Then

            If NoAmmoLeft(s) = True Then
                Select Case weaponProperty.AmmunitionType
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol
                        If weaponProperty.IsSMG = True Then
                            usedWeapon = ItemManager.DefaultSMGMelee.Clone(False)
                        Else
                            usedWeapon = ItemManager.DefaultPistolMelee.Clone(False)
                        End If

                        weaponProperty = usedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle
                        usedWeapon = ItemManager.DefaultRifleMelee.Clone(False)

                        weaponProperty = usedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun
                        usedWeapon = ItemManager.DefaultShotgunMelee.Clone(False)

                        weaponProperty = usedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow
                        usedWeapon = ItemManager.DefaultCrossbowMelee.Clone(False)

                        weaponProperty = usedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
                End Select
                ammoSpent = True
            End If
        End If

        ' MaxTargets is reduced by one because the loop bound below is inclusive: a weapon with
        ' MaxTargets 3 runs k = 0, 1, 2, which is three attacks. A weapon without a count (0) strikes one.
        Dim maxTargets As Integer = Math.Max(weaponProperty.MaxTargets, 1) - 1

        Dim targetsToHit As Integer = maxTargets

        If weaponProperty.IsMelee = False Then
            ' Ranged attacks are also capped by the rounds that GrabAmmunition counted, less one
            ' because the bound is inclusive. The cap never drops below 0, so one pass still runs.
            targetsToHit = Math.Min(targetsToHit, Math.Max(0, totalAmmo - 1))
        End If

        Dim shotgunHasFired As Boolean = False

        ' A Slow reload sets a cooldown of 3. Each later call to the two wrapper methods lowers it
        ' by one instead of attacking (3→2→1→0), so the attacker sits out three turns and strikes
        ' again on the fourth.
        Select Case weaponProperty.ReloadSpeed
            Case ItemManager.Item.WeaponProperties.ReloadSpeeds.Slow
                s.BattleProperties.RangedWeaponCooldown = 3
        End Select

        ' The targets are copied into a new list so that removing dead targets at the end of each
        ' pass leaves the caller's list untouched.
        enemiesToAttack = New List(Of Entity)(enemies)

        Dim i As Integer = 0

        ' NPCs ignore weapon and ammunition limits and strike ForcedMaxTargets times. A value of 0
        ' or 1 still gives one pass, because of the Max with 0 and the inclusive bound.
        If s.IsNPC = True Then
            targetsToHit = Math.Max(0, s.BattleProperties.ForcedMaxTargets - 1)
        End If

        For k = 0 To targetsToHit
            Dim s2 As Entity = Nothing
            Dim targetIsDead As Boolean = False

            ' All targets have died and been removed, so the remaining strikes are dropped.
            If enemiesToAttack.Count <= 0 Then
                Exit For
            End If

            ' NPCs spread strikes round-robin through i, wrapping to 0 when i passes the end. With
            ' targets [A, B] and three strikes, that gives A, B, A. If A dies on the first strike
            ' it is removed, the list becomes [B], i=1 wraps to 0, and B is hit. Players always
            ' strike index 0, so they keep hitting the same target until it dies.
            If s.IsNPC = True Then
                If i > enemiesToAttack.Count - 1 Then
                    i = 0
                End If

                s2 = enemiesToAttack(i)

                i += 1
            Else
                s2 = enemiesToAttack(0)
            End If

            ' A target already dead at the start of the pass skips all the attack work below but
            ' still goes through the removal check at the end.
            Select Case True
                Case TypeOf s2 Is ZombieManager.Zombie
                    Dim checkZ As ZombieManager.Zombie = s2
                    targetIsDead = checkZ.IsDead
                Case TypeOf s2 Is SurvivorManager.Survivor
                    Dim checkS As SurvivorManager.Survivor = s2
                    targetIsDead = checkS.Dead
            End Select

            If targetIsDead = False Then
                Dim finalDamage As Integer = 0
                Dim finalAccuracy As Integer = 0

                ' NPC attackers use fixed damage and accuracy from their battle properties instead
                ' of weapon and stat calculations.
                If s.IsNPC = True Then
                    finalDamage = s.BattleProperties.ForcedDamage
                    finalAccuracy = s.BattleProperties.ForcedAccuracy
                Else
                    finalDamage = CalculateSurvivorDamageWithWeapon(s, usedWeapon, combatDistance)
                    finalAccuracy = CalculateSurvivorAccuracyWithWeapon(s, usedWeapon, combatDistance)
                End If

                ' Melee strikes lose 10% accuracy for each battle position a survivor target
                ' stands back, bottoming out at 60%. Accuracy 75 against position 2 becomes 75 ×
                ' 0.8 = 60, stored back into the Integer.
                If TypeOf s2 Is SurvivorManager.Survivor And weaponProperty.IsMelee = True Then
                    Dim targetSurvivor As SurvivorManager.Survivor = s2

                    Select Case targetSurvivor.BattleProperties.BattlePosition
                        Case 0
                            finalAccuracy *= 1.0F
                        Case 1
                            finalAccuracy *= 0.9F
                        Case 2
                            finalAccuracy *= 0.8F
                        Case 3
                            finalAccuracy *= 0.7F
                        Case Else
                            finalAccuracy *= 0.6F
                    End Select
                End If


                ' Built here for the GritRoll used later when the first attempt misses.
                Dim audienceHelper As BattleStatisticsHelper = New BattleStatisticsHelper(s)

                If s.IsNPC = False Then
                    ' BattleRelationshipHelper.Modify receives the player's accuracy before the
                    ' grab penalty below is taken off.
                    Dim newRelationships As BattleRelationshipHelper = New BattleRelationshipHelper(r, l, battleResult, Nothing, 0.5, 1)

                    newRelationships.Modify(finalAccuracy)
                End If

                If s.IsNPC = False Then
                    ' The penalty per grabbing zombie grows with the number of grabbers, so the
                    ' total rises faster than linearly. One grabber costs 0, two cost 2×2=4, three
                    ' cost 3×3=9 and five cost 5×4=20. The result is floored at 0.
                    Dim grabPenalty As Single = 4

                    Select Case s.BattleProperties.GrabbedByZombies.Count
                        Case 0, 1
                            grabPenalty = 0
                        Case 2
                            grabPenalty = 2
                        Case 3
                            grabPenalty = 3
                        Case Else
                            grabPenalty = 4
                    End Select

                    finalAccuracy = Math.Max(0, finalAccuracy - (s.BattleProperties.GrabbedByZombies.Count * grabPenalty))
                End If

                ' Melee exertion follows the weapon's wield rating (Easy small, Moderate moderate,
                ' Hard large), while every ranged strike costs only Tiny exertion.
                If weaponProperty.IsMelee = True Then
                    Select Case weaponProperty.WieldRating
                        Case ItemManager.Item.WeaponProperties.WieldRatings.Easy
                            s.Exhaust(SurvivorManager.Survivor.ExertionLevels.Small)
                        Case ItemManager.Item.WeaponProperties.WieldRatings.Moderate
                            s.Exhaust(SurvivorManager.Survivor.ExertionLevels.Moderate)
                        Case ItemManager.Item.WeaponProperties.WieldRatings.Hard
                            s.Exhaust(SurvivorManager.Survivor.ExertionLevels.Large)
                    End Select
                Else
                    s.Exhaust(SurvivorManager.Survivor.ExertionLevels.Tiny)

                    ' The round spent is the first item listed for the weapon's ammunition type in
                    ' ItemManager.AllAmmunitionTypes.
                    Dim ammunitionTypes As ItemManager.ItemCollection = ItemManager.AllAmmunitionTypes.GetAmmunitionOfType(weaponProperty.AmmunitionType)

                    Dim ammo As ItemManager.Item = ammunitionTypes(0)

                    If s.IsNPC = False Then
                        ' Players spend one round per ranged strike, except that a shotgun spends
                        ' a single shell on its first strike and none on later targets in the same
                        ' turn. NPCs spend no ammunition.
                        If shotgunHasFired = False Then
                            s.Items.RemoveQuantity(ammo, 1)
                        End If
                    End If

                    ' Crossbow quarrels are tallied on the location when the fight has one.
                    If weaponProperty.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow Then
                        If l IsNot Nothing Then
                            l.QuarrelsFired += 1
                        End If
                    End If

                    If weaponProperty.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun Then
                        shotgunHasFired = True
                    End If
                End If

                Dim dr As DamageResult = Nothing

                Dim loopTargetType As String = ""
                Dim zombieAttack As Boolean = False

                ' Zombie targets are hit directly. Survivor targets first pass through defense
                ' adjustments and get an injury check. zombieAttack decides which result list
                ' receives dr further down.
                Select Case True
                    Case TypeOf s2 Is ZombieManager.Zombie
                        Dim z As ZombieManager.Zombie = s2
                        dr = z.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon)

                        loopTargetType = "zombie"
                        zombieAttack = True

                        If dr IsNot Nothing Then
                            If dr.Missed = True Then
                                ReportOnFollowedSurvivor(s, "[FAILED] Missed zombie")
                            ElseIf dr.ZombieKilled = True Then
                                ReportOnFollowedSurvivor(s, "[SUCCESS] Killed zombie")
                            ElseIf dr.Missed = False And dr.ZombieKilled = False Then
                                ReportOnFollowedSurvivor(s, "[SUCCESS] Hit zombie")
                            End If
                        End If
                    Case TypeOf s2 Is SurvivorManager.Survivor
                        Dim sur As SurvivorManager.Survivor = s2

                        ' Player-survivor targets cut damage by their defense bonus and accuracy
                        ' by three quarters of it. With a MeleeDefenseBonus of 0.2, damage 10
                        ' becomes 8 and accuracy 60 becomes 60 × 0.85 = 51.
                        If sur.IsNPC = False Then
                            If usedWeapon IsNot Nothing Then
                                Select Case usedWeapon.GetWeaponType
                                    Case ItemManager.Item.WeaponType.Melee
                                        finalDamage *= (1.0F - sur.BattleProperties.MeleeDefenseBonus)
                                        finalAccuracy *= (1.0F - (sur.BattleProperties.MeleeDefenseBonus * 0.75F))

                                    Case ItemManager.Item.WeaponType.Ranged
                                        finalDamage *= (1.0F - sur.BattleProperties.RangedDefenseBonus)
                                        finalAccuracy *= (1.0F - (sur.BattleProperties.RangedDefenseBonus * 0.75F))
                                End Select
                            End If
                        End If

                        ' The caller's accuracyModifier applies only when an NPC attacks a
                        ' survivor. Zombie targets and player attackers never see it.
                        If s.IsNPC = True Then
                            finalAccuracy *= accuracyModifier
                        End If

                        ' Only player-survivor targets are given ImpromptuBattleCauseOfDeath. NPC
                        ' targets get an empty cause.
                        If sur.IsNPC = True Then
                            dr = sur.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon, "")
                        Else
                            dr = sur.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon, ImpromptuBattleCauseOfDeath)
                        End If

                        ' A rifle hit that leaves the survivor alive also inflicts Lacerations
                        ' from the injury database.
                        If sur.Dead = False Then
                            If dr IsNot Nothing AndAlso dr.Missed = False Then
                                If weaponProperty.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle Then
                                    sur.Inflict(SurvivorManager.InjuryDatabase.Item("Lacerations"), False, "")
                                End If
                            End If
                        End If

                        loopTargetType = "survivor"
                        zombieAttack = False
                End Select

                ' On a miss, a successful GritRoll gives the attacker a second attempt with the
                ' same damage and accuracy. For zombies, the missed result is first removed from
                ' PastDamageResults so that only the retry stays in the zombie's history.
                If dr.Missed = True Then
                    If audienceHelper.GritRoll = True Then
                        Select Case True
                            Case TypeOf s2 Is ZombieManager.Zombie
                                Dim z As ZombieManager.Zombie = s2
                                z.PastDamageResults.Remove(dr)

                                dr = z.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon)

                                If dr IsNot Nothing Then
                                    If dr.Missed = True Then
                                        ReportOnFollowedSurvivor(s, "[FAILED - GRIT] Missed zombie")
                                    ElseIf dr.ZombieKilled = True Then
                                        ReportOnFollowedSurvivor(s, "[SUCCESS - GRIT] Killed zombie")
                                    ElseIf dr.Missed = False And dr.ZombieKilled = False Then
                                        ReportOnFollowedSurvivor(s, "[SUCCESS - GRIT] Hit zombie")
                                    End If
                                End If
                            Case TypeOf s2 Is SurvivorManager.Survivor
                                Dim sur As SurvivorManager.Survivor = s2

                                If sur.IsNPC = True Then
                                    dr = sur.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon, "")

                                Else
                                    dr = sur.ApplyDamage(finalDamage, finalAccuracy, s, usedWeapon, ImpromptuBattleCauseOfDeath)
                                End If
                        End Select
                    End If
                End If

                ' When a player survivor dodges, a roll against its melee or ranged defense bonus
                ' as a percentage marks the miss as a NearMiss. A bonus of 0.3 gives a 30 chance.
                If zombieAttack = False And TypeOf s2 Is SurvivorManager.Survivor Then
                    Dim sr As SurvivorManager.Survivor = s2  'Survivor target

                    If sr.IsNPC = False Then
                        If dr IsNot Nothing AndAlso dr.Missed = True Then
                            If usedWeapon IsNot Nothing Then
                                Select Case usedWeapon.GetWeaponType
                                    Case ItemManager.Item.WeaponType.Melee
                                        If GameManager.Functions.Roll(sr.BattleProperties.MeleeDefenseBonus * 100) = True Then
                                            dr.NearMiss = True
                                        End If

                                    Case ItemManager.Item.WeaponType.Ranged
                                        If GameManager.Functions.Roll(sr.BattleProperties.RangedDefenseBonus * 100) = True Then
                                            dr.NearMiss = True
                                        End If
                                End Select

                                ' A near miss wears down one randomly chosen protective item from
                                ' battleResult, lowering its ConditionBonus by 1 and never below
                                ' 0.
                                If dr.NearMiss = True Then
                                    If battleResult IsNot Nothing Then
                                        If battleResult.ProtectiveItemsEquipped.Count > 0 Then
                                            Dim selectItem As ItemManager.Item = battleResult.ProtectiveItemsEquipped(Core.RND.Next(0, battleResult.ProtectiveItemsEquipped.Count - 1))

                                            Dim selectTool As ItemManager.Item.ToolProperties = selectItem.GetProperty(ItemManager.Item.GameItemTypes.Tool)

                                            selectTool.ConditionBonus = Math.Max(0, selectTool.ConditionBonus - 1)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Results against zombies and against survivors go to separate lists on the
                ' attacker's result. A survivor target found in either of battleResult's
                ' dictionaries also gets the result in its own AttacksFromSurvivorResults.
                If zombieAttack = True Then
                    result.AttacksAgainstZombiesResults.Add(dr)
                Else
                    result.AttacksAgainstSurvivorResults.Add(dr)

                    If battleResult.SurvivorBattleResults.ContainsKey(s2) = True Then   'Target was a player survivor
                        battleResult.SurvivorBattleResults(s2).AttacksFromSurvivorResults.Add(dr)

                        ' Only targets in SurvivorBattleResults have their death location and room
                        ' recorded, both keyed by the target.
                        If dr.SurvivorKilled = True Then
                            battleResult.SurvivorDeathLocation.Add(s2, l)
                            battleResult.SurvivorDeathRoom.Add(s2, r)
                        End If
                    ElseIf battleResult.EnemySurvivorBattleResults.ContainsKey(s2) Then
                        battleResult.EnemySurvivorBattleResults(s2).AttacksFromSurvivorResults.Add(dr)
                    End If
                End If

                ' A miss is always VeryLow noise, while a hit makes the weapon's own NoiseOnUse
                ' level.
                Dim totalNoise As MapManager.Loudness = MapManager.Loudness.VeryLow

                If dr.Missed = False Then
                    totalNoise = usedWeapon.NoiseOnUse
                End If

                ' Without a location, the noise goes to the town bit of the first move group
                ' containing the attacker. If no group contains the attacker, no noise is made.
                If l IsNot Nothing Then
                    l.MakeNoise(totalNoise, True)
                Else
                    For Each moveGroup As SurvivorManager.SurvivorGroup In SurvivorManager.SurvivorMoveGroups
                        If moveGroup.Survivors.Contains(s) = True Then
                            moveGroup.CurrentTownBit.MakeNoise(totalNoise, False, 0)
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Death is checked again after the strike so that a target killed in this pass leaves
            ' the list and the next pass moves on to another.
            Dim targetIsDead2 As Boolean = False
            Select Case True
                Case TypeOf s2 Is ZombieManager.Zombie
                    Dim checkZ As ZombieManager.Zombie = s2
                    targetIsDead2 = checkZ.IsDead
                Case TypeOf s2 Is SurvivorManager.Survivor
                    Dim checkS As SurvivorManager.Survivor = s2
                    targetIsDead2 = checkS.Dead
            End Select

            If targetIsDead2 = True Then
                enemiesToAttack.Remove(s2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Either skips this turn by lowering the ranged cooldown by one, or widens the survivor
    ''' collection to entities and runs AttackTargets. Only l, r and accuracyModifier are forwarded.
    ''' </summary>
    Private Shared Sub SurvivorAttackSurvivors(ByRef battleResult As BattleResult, ByRef result As SurvivorBattleResult, ByVal s As SurvivorManager.Survivor, ByVal enemies As SurvivorManager.SurvivorCollection, ByVal combatDistance As SurvivorBattleResult.CombatDistances, Optional ByVal l As LocationManager.Location = Nothing, Optional ByVal r As LocationManager.Location.Room = Nothing, Optional ByRef combatVars As Dictionary(Of String, Object) = Nothing, Optional alternateWeapon As ItemManager.Item = Nothing, Optional ByVal accuracyModifier As Single = 1.0F)
        If s.BattleProperties.RangedWeaponCooldown > 0 Then
            s.BattleProperties.RangedWeaponCooldown = Math.Max(0, s.BattleProperties.RangedWeaponCooldown - 1)
        Else
            Dim totalTargets As New List(Of Entity)
            For Each enemy As SurvivorManager.Survivor In enemies
                totalTargets.Add(enemy)
            Next

            AttackTargets(battleResult, result, s, totalTargets, combatDistance, l, r, accuracyModifier)
        End If
    End Sub

    ''' <summary>
    ''' Same cooldown-or-attack gate as SurvivorAttackSurvivors, with zombies as the targets.
    ''' </summary>
    Private Shared Sub SurvivorAttackZombies(ByRef battleResult As BattleResult, ByRef result As SurvivorBattleResult, ByVal s As SurvivorManager.Survivor, ByVal zombies As ZombieManager.ZombieCollection, ByVal combatDistance As SurvivorBattleResult.CombatDistances, Optional ByVal l As LocationManager.Location = Nothing, Optional ByVal r As LocationManager.Location.Room = Nothing, Optional ByRef combatVars As Dictionary(Of String, Object) = Nothing, Optional alternateWeapon As ItemManager.Item = Nothing, Optional ByVal accuracyModifier As Single = 1.0F)
        If s.BattleProperties.RangedWeaponCooldown > 0 Then
            s.BattleProperties.RangedWeaponCooldown = Math.Max(0, s.BattleProperties.RangedWeaponCooldown - 1)
        Else
            Dim totalTargets As New List(Of Entity)
            For Each enemy As ZombieManager.Zombie In zombies
                totalTargets.Add(enemy)
            Next

            AttackTargets(battleResult, result, s, totalTargets, combatDistance, l, r, accuracyModifier)
        End If
    End Sub

    ''' <summary>
    ''' Builds a temporary bare-hands weapon whose durability mirrors the survivor's hands. Its
    ''' accuracy comes from Acumen, and its damage is fixed at 1 for near and close range.
    ''' </summary>
    Private Shared Function CreateFistWeapon(ByVal s As SurvivorManager.Survivor) As ItemManager.Item
        Dim fist As New ItemManager.Item

        With fist
            .Name = "Bare hands"
            .PluralName = "Bare hands"
            .IsFistWeapon = True

            .Durability = s.HandDurability
            .MaxDurability = s.MaxHandDurability

            .NoiseOnUse = MapManager.Loudness.VeryLow

            .Temporary = True

            Dim newProp As New ItemManager.Item.WeaponProperties

            With newProp
                ' Fists have no far range, so far accuracy and damage stay 0.
                .AccuracyFar = 0
                .DamageFar = 0

                Dim newAcumen As Integer = s.Statistics.Acumen.Full

                ' While breaching with a Breach task override, the base Acumen value is replaced
                ' by a bonus from HelperFunctions.Lerp between 1 and 10, using the override
                ' divided by 5 as the fraction. Subtracting BaseValue from Full keeps any other
                ' Acumen modifiers.
                If s.BreachingCombatMode = True And s.Occupation.TaskOverrides.ContainsKey("Breach") = True Then
                    Dim bonus As Integer = HelperFunctions.Lerp(1, 10, s.Occupation.TaskOverrides("Breach") / 5)

                    newAcumen = s.Statistics.Acumen.Full - s.Statistics.Acumen.BaseValue + bonus
                End If

                ' Accuracy is 8 per Acumen point, with a floor of 25. Acumen 2 gives 16, which is
                ' raised to 25, while Acumen 5 gives 40.
                .AccuracyNear = Math.Max(25, newAcumen * 8)
                .DamageNear = 1

                .AccuracyClose = Math.Max(25, newAcumen * 8)
                .DamageClose = 1

                .WieldRating = ItemManager.Item.WeaponProperties.WieldRatings.Easy
                .MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing
            End With

            .AddProperty(newProp)
        End With

        Return fist
    End Function

    ''' <summary>
    ''' Picks the weapon's damage for the range and returns it unchanged for ranged weapons. For
    ''' melee weapons it scales the value by Vigour and by injury modifiers, and the Integer return
    ''' rounds the product.
    ''' </summary>
    Public Shared Function CalculateSurvivorDamageWithWeapon(ByVal s As SurvivorManager.Survivor, ByVal weapon As ItemManager.Item, ByVal range As SurvivorBattleResult.CombatDistances) As Integer
        Dim total As Integer = 0

        Dim weaponProperty As ItemManager.Item.WeaponProperties = weapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

        Select Case range
            Case SurvivorBattleResult.CombatDistances.Close
                total = weaponProperty.DamageClose

            Case SurvivorBattleResult.CombatDistances.Near
                total = weaponProperty.DamageNear

            Case SurvivorBattleResult.CombatDistances.Far
                total = weaponProperty.DamageFar

                'Since melee weapons do not normally have a far range
                If weaponProperty.IsMelee = True Then
                    total = weaponProperty.DamageNear
                End If
        End Select


        If weaponProperty.IsMelee = False Then  'Ranged weapon, ignore Breaching
            Return total
        End If

#Region "Melee"
        Dim statHelper As BattleStatisticsHelper = New BattleStatisticsHelper(s)

        Dim maxBonus As Single = 1.5

        ' Bare hands skip the stat and injury scaling entirely: 2 damage at Vigour 5 or more,
        ' otherwise 1.
        If weapon.IsFistWeapon = True Then
            If s.Statistics.Vigour.Full >= 5 Then
                Return 2
            Else
                Return 1
            End If
        End If

        ' The Vigour bonus factor is requested between 1 and 1.5. DamageClose 6 at the full factor
        ' becomes 9.
        Dim statsBonus As Single = statHelper.CreateBonus(1, maxBonus, BattleStatisticsHelper.Stats.Vigour)
        total *= statsBonus

        ' Injury modifiers for melee damage multiply the scaled total, and the product is rounded
        ' to Integer on return.
        Dim injuryPenalty As Single = s.GetAllModifiersOfTypeFromInjuries(SurvivorManager.Injury.InjuryEffect.InjuryEffectTypes.MeleeDamageModifier)

        Return total * injuryPenalty
#End Region
    End Function

    ''' <summary>
    ''' Builds hit chance in three steps: the weapon's range accuracy plus an Acumen bonus clamped
    ''' to 0–100, then a wield-rating factor, then an injury multiplier. A missing weapon gives 0.
    ''' </summary>
    Public Shared Function CalculateSurvivorAccuracyWithWeapon(ByVal s As SurvivorManager.Survivor, ByVal weapon As ItemManager.Item, ByVal range As SurvivorBattleResult.CombatDistances) As Integer
        If weapon Is Nothing Then
            Return 0
        End If

        Dim total As Integer = 0

        Dim statBonusAsInt As Integer

        Dim weaponProperty As ItemManager.Item.WeaponProperties = weapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

        Select Case range
            Case SurvivorBattleResult.CombatDistances.Close
                total = weaponProperty.AccuracyClose

            Case SurvivorBattleResult.CombatDistances.Near
                total = weaponProperty.AccuracyNear

            Case SurvivorBattleResult.CombatDistances.Far
                total = weaponProperty.AccuracyFar

                'Since melee weapons do not normally have a far range
                If weaponProperty.IsMelee = True Then
                    total = weaponProperty.AccuracyNear
                End If
        End Select

        Dim audienceHelper As BattleStatisticsHelper = New BattleStatisticsHelper(s)

        ' The Acumen bonus is requested between 0 and the room left below 100, so a weapon with
        ' base 60 can gain at most 40.
        statBonusAsInt = audienceHelper.CreateBonus(0, 100 - total, BattleStatisticsHelper.Stats.Acumen)

        total = HelperFunctions.Clamp(total + statBonusAsInt, 100, 0)

        Dim weaponWieldBonus As Single = 1

        ' Melee wield factors are 1, 0.8 and 0.6, and Vigour wins back part of the shortfall. A
        ' Hard weapon at Vigour 5 gives 0.6 + 0.4 × 0.5 = 0.8.
        If weaponProperty.IsMelee = True Then 'Breaching combat
            Select Case weaponProperty.WieldRating
                Case ItemManager.Item.WeaponProperties.WieldRatings.Easy
                    weaponWieldBonus = 1.0F
                Case ItemManager.Item.WeaponProperties.WieldRatings.Moderate
                    weaponWieldBonus = 0.8F
                Case ItemManager.Item.WeaponProperties.WieldRatings.Hard
                    weaponWieldBonus = 0.6F
            End Select

            If weaponWieldBonus < 1 Then
                Dim bonus As Single = 1.0F - weaponWieldBonus
                weaponWieldBonus += (bonus * (s.Statistics.Vigour.Full / 10))
            End If
        Else
            ' Ranged wield factors are milder (1, 0.9, 0.8) and do not depend on Vigour.
            Select Case weaponProperty.WieldRating
                Case ItemManager.Item.WeaponProperties.WieldRatings.Easy
                    weaponWieldBonus = 1.0F
                Case ItemManager.Item.WeaponProperties.WieldRatings.Moderate
                    weaponWieldBonus = 0.9
                Case ItemManager.Item.WeaponProperties.WieldRatings.Hard
                    weaponWieldBonus = 0.8
            End Select
        End If

        ' The product is stored back into the Integer, so 80 × 0.8 becomes 64.
        total *= weaponWieldBonus

        Dim injuryPenalty As Single = s.GetAllModifiersOfTypeFromInjuries(SurvivorManager.Injury.InjuryEffect.InjuryEffectTypes.AccuracyModifier)

        Return total * injuryPenalty
    End Function

    ''' <summary>
    ''' Scores every equippable weapon as half its damage plus its accuracy at the given range, and
    ''' sorts each into a melee or ranged ScoreCollection. Any ranged weapon is chosen over all
    ''' melee weapons, whatever the scores.
    ''' </summary>
    Public Shared Function GetBestWeapon(ByVal s As SurvivorManager.Survivor, ByVal weapons As ItemManager.ItemCollection, ByVal combatRange As SurvivorBattleResult.CombatDistances) As ItemManager.Item
        Dim selectedWeapon As ItemManager.Item = Nothing

        Dim melees As New GameManager.Collections.ScoreCollection(Of ItemManager.Item)
        Dim ranged As New GameManager.Collections.ScoreCollection(Of ItemManager.Item)

        For Each weapon As ItemManager.Item In weapons.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon, False)
            If weapon.CannotBeEquipped = False Then
                Dim score As Single = 0

                ' Damage counts half as much as accuracy. The half-damage value is rounded to
                ' Integer before it is added.
                Dim damageScore As Integer = CalculateSurvivorDamageWithWeapon(s, weapon, combatRange) * 0.5
                Dim accuracyScore As Integer = CalculateSurvivorAccuracyWithWeapon(s, weapon, combatRange)

                score += damageScore + accuracyScore

                Dim weaponProperty As ItemManager.Item.WeaponProperties = weapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

                ' Items whose primary type is not Weapon keep only 75% of their score.
                If weapon.PrimaryItemType <> ItemManager.Item.GameItemTypes.Weapon Then
                    score *= 0.75
                End If

                If weaponProperty.IsMelee = True Then
                    melees.Add(weapon, score)
                Else
                    ranged.Add(weapon, score)
                End If
            End If
        Next

        If ranged.Count > 0 Then
            selectedWeapon = ranged.FirstItem
        Else
            selectedWeapon = melees.FirstItem
        End If

        Return selectedWeapon
    End Function

    ''' <summary>
    ''' Copies the Obvious-visibility items that carry itemType and are not task items into
    ''' destinationList. Each copied item records sourceList as its SourceCollection.
    ''' </summary>
    Private Shared Sub AddItemsOfTypeWithSource(ByRef sourceList As ItemManager.ItemCollection, ByRef destinationList As ItemManager.ItemCollection, ByVal itemType As ItemManager.Item.GameItemTypes)
        For Each it As ItemManager.Item In sourceList.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
            If it.Properties.ContainsKey(itemType) = True And it.IsTaskItem = False Then
                destinationList.Add(it)

                it.SourceCollection = sourceList
            End If
        Next
    End Sub

End Class
