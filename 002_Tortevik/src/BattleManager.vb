' Holds shared battle state and runs a minute-by-minute fight between a group of survivors and a
' group of zombies. DoImpromptuBattleSimulation works either on the live objects or, when
' simulation mode is on, on copies held by PredictorStore. Each minute every remaining survivor
' equips a weapon, tries to evade and attacks chosen zombies, and then every remaining zombie
' attacks a survivor, until one side is gone, a time limit is hit or a survivor death cap is met.
' In simulation mode the outcome is added to ImpromptuResults, which the mode setter resets when
' the mode is switched on and finalises when it is switched off. The cleanup methods reset
' survivor battle properties afterwards, and FinaliseBattleResults moves dead survivors into the
' killed list of the per-location results.
Partial Public Class BattleManager
    Public Shared LocationsWhereBattlesOccurred As New List(Of LocationManager.Location)
    Public Shared DebugSurvivorToFollow As SurvivorManager.Survivor
    Public Shared Property ImpromptuBattleCauseOfDeath As String = ""
    Public Shared Property CombatCauseOfDeathOverride As String = ""
    Public Shared Property ZombieBreachMagnitude As ZombieBreachMagnitudes = ZombieBreachMagnitudes.None
    ''' <summary>
    ''' Only ever raises the magnitude, relying on the enum's ordering; a lower value than the
    ''' current one is ignored, and nothing here lowers it back to None.
    ''' </summary>
    Public Shared Sub SetBreachMagnitude(ByVal mag As ZombieBreachMagnitudes)
        If mag > ZombieBreachMagnitude Then ZombieBreachMagnitude = mag
    End Sub
    Public Shared ReadOnly Property IsBattleOngoing As Boolean
        Get
            ' True as soon as any location is listed, without checking that zombies or survivors
            ' are still present there.
            Return (BattleLocations.Count > 0)
        End Get
    End Property
    Private Shared _simMode As Boolean = False
    Public Shared Property ImpromptuBattleSimulationMode As Boolean
        Get
            Return _simMode
        End Get
        Set(value As Boolean)
            ' The setter has side effects, so setting True again wipes any tallies gathered so
            ' far.
            _simMode = value
            If _simMode Then
                ImpromptuResults.Reset()
            Else
                ImpromptuResults.Finalise()
            End If
        End Set
    End Property
    ''' <summary>
    ''' -1 means no cap; DoImpromptuBattleSimulation reads it each minute and sets it back to -1
    ''' when it finishes, so a cap applies to one battle only.
    ''' </summary>
    Private Shared _SurvivorDeathCapForNextImpromptuBattle As Integer = -1
    Public Shared Property SurvivorDeathCapForNextImpromptuBattle As Integer
        Get
            Return _SurvivorDeathCapForNextImpromptuBattle
        End Get
        Set(value As Integer)
            _SurvivorDeathCapForNextImpromptuBattle = value
        End Set
    End Property
    Private Shared _SuppressBattleHandledDiaryEntries As Boolean = False
    Public Shared Property SuppressBattleHandledDiaryEntries As Boolean
        Get
            Return _SuppressBattleHandledDiaryEntries
        End Get
        Set(value As Boolean)
            _SuppressBattleHandledDiaryEntries = value
        End Set
    End Property
    Private Shared _BattleLocations As New List(Of LocationManager.Location)
    Public Shared Property BattleLocations As List(Of LocationManager.Location)
        Get
            Return _BattleLocations
        End Get
        Set(value As List(Of LocationManager.Location))
            _BattleLocations = value
        End Set
    End Property
    Private Shared _CumulativeBattleResults As New Dictionary(Of LocationManager.Location, BattleResult)
    Public Shared Property CumulativeBattleResults As Dictionary(Of LocationManager.Location, BattleResult)
        Get
            Return _CumulativeBattleResults
        End Get
        Set(value As Dictionary(Of LocationManager.Location, BattleResult))
            _CumulativeBattleResults = value
        End Set
    End Property
    ''' <summary>
    ''' Makes sure the key exists with a default New T before assigning; when called with Object, as
    ''' SetCombatVariables does, that placeholder is a plain Object that is overwritten at once.
    ''' </summary>
    Private Shared Sub SetCustomVar(Of T As New)(ByVal s As SurvivorManager.Survivor, ByVal name As String, ByVal value As T)
        If s.CustomValues.ContainsKey(name) = False Then s.CustomValues.Add(name, New T)
        s.CustomValues(name) = value
    End Sub
    ''' <summary>
    ''' Reading has a side effect: a missing key is created with New T, so Integer counters start at
    ''' 0 and Booleans at False.
    ''' </summary>
    Private Shared Function GetCustomVar(Of T As New)(ByVal s As SurvivorManager.Survivor, ByVal name As String) As T
        If s.CustomValues.ContainsKey(name) = False Then s.CustomValues.Add(name, New T)
        Return s.CustomValues(name)
    End Function

#Region "Custom Combat Variables"
    ''' <summary>
    ''' Removes the same eleven keys that GetCombatVariables reads, so the next read recreates each
    ''' one at its default.
    ''' </summary>
    Public Shared Sub ClearSurvivorCustomBattleValues(ByVal s As SurvivorManager.Survivor)
        s.CustomValues.Remove("timeSpentInRoom")
        s.CustomValues.Remove("failedEvades")
        s.CustomValues.Remove("successfulEvades")
        s.CustomValues.Remove("successfulAttacksBy")
        s.CustomValues.Remove("failedAttacksBy")
        s.CustomValues.Remove("successfulAttacksAgainst")
        s.CustomValues.Remove("failedAttacksAgainst")
        s.CustomValues.Remove("zombiesKilled")
        s.CustomValues.Remove("survivorsKilled")
        s.CustomValues.Remove("performedMeleeAttack")
        s.CustomValues.Remove("evadedThisTurn")
    End Sub
    ''' <summary>
    ''' Builds a snapshot of the survivor's combat counters. Integers and Booleans are boxed into
    ''' the new dictionary, so changes made to it reach the survivor only through
    ''' SetCombatVariables.
    ''' </summary>
    Private Shared Function GetCombatVariables(ByVal s As SurvivorManager.Survivor) As Dictionary(Of String, Object)
        Dim varlist As New Dictionary(Of String, Object)
        varlist.Add("timeSpentInRoom", GetCustomVar(Of Integer)(s, "timeSpentInRoom"))
        varlist.Add("failedEvades", GetCustomVar(Of Integer)(s, "failedEvades"))
        varlist.Add("successfulEvades", GetCustomVar(Of Integer)(s, "successfulEvades"))
        varlist.Add("successfulAttacksBy", GetCustomVar(Of Integer)(s, "successfulAttacksBy"))
        varlist.Add("failedAttacksBy", GetCustomVar(Of Integer)(s, "failedAttacksBy"))
        varlist.Add("successfulAttacksAgainst", GetCustomVar(Of Integer)(s, "successfulAttacksAgainst"))
        varlist.Add("failedAttacksAgainst", GetCustomVar(Of Integer)(s, "failedAttacksAgainst"))
        varlist.Add("zombiesKilled", GetCustomVar(Of Integer)(s, "zombiesKilled"))
        varlist.Add("survivorsKilled", GetCustomVar(Of Integer)(s, "survivorsKilled"))
        varlist.Add("performedMeleeAttack", GetCustomVar(Of Boolean)(s, "performedMeleeAttack"))
        varlist.Add("evadedThisTurn", GetCustomVar(Of Boolean)(s, "evadedThisTurn"))
        Return varlist
    End Function
    Private Shared Sub SetCombatVariables(ByVal s As SurvivorManager.Survivor, ByVal varList As Dictionary(Of String, Object))
        ' Writes back every entry in the list; keys that are not in the list are left as they are.
        For Each v In varList
            SetCustomVar(Of Object)(s, v.Key, v.Value)
        Next
    End Sub

#End Region

    Public Shared Sub CleanUpAfterBattle(ByVal l As LocationManager.Location, Optional ByVal survivors As SurvivorManager.SurvivorCollection = Nothing)
        ' With no location but a survivor list, only battle properties are reset. Otherwise the
        ' location's rooms and survivors are cleared.
        If l Is Nothing And survivors IsNot Nothing Then
            For Each s In survivors
                s.BattleProperties.Reset()
            Next
        Else
            'clear survivors from the rooms
            For Each r In l.Rooms
                ' Empties each room's survivor list; the location's own survivor list is kept and
                ' used below to reset breaching state.
                If r.Survivors.Count > 0 Then r.Survivors.Clear()
            Next
            'reset breaching states and battle properties
            For Each s In l.Survivors
                s.BreachingState = SurvivorManager.Survivor.BreachingStates.None
                s.BreachingCombatMode = False
                s.BattleProperties.Reset()
            Next
        End If
    End Sub
    Public Shared Sub FinaliseBattleResults(ByVal l As LocationManager.Location)
        If CumulativeBattleResults.ContainsKey(l) Then
            With CumulativeBattleResults(l)
                ' Iterates a copy because survivors are removed from SurvivorsAlive inside the
                ' loop.
                For Each s In .SurvivorsAlive.ToList
                    If s.Dead = True Then
                        .SurvivorsAlive.Remove(s)
                        ' The Contains check keeps repeated calls from listing the same survivor
                        ' twice.
                        If .SurvivorsKilled.Contains(s) = False Then .SurvivorsKilled.Add(s)
                    End If
                Next
            End With
            ' Cumulative results are kept only for locations that are marked Investigated.
            If l.DiscoveryState <> LocationManager.DiscoveryStates.Investigated Then CumulativeBattleResults.Remove(l)
        End If
    End Sub
    Public Shared Sub Initialise()
    End Sub
    Private Shared Function IsBattleOngoingAtLocation(ByVal l As LocationManager.Location) As Boolean
        ' A location counts as fighting only when it has both zombies and survivors.
        If l.GetZombieCount > 0 And l.Survivors.Count > 0 Then Return True
        Return False
    End Function
    Public Shared DebugZombiesKilled As Integer = 0
    Public Shared DebugZombieCorpsesAdded As Integer = 0
    ''' <summary>
    ''' MaxCombatDurationInMinutes of zero or below means no limit; distance is passed to weapon
    ''' selection and to the survivors' attacks.
    ''' </summary>
    Public Shared Function DoImpromptuBattleSimulation(ByVal survivors As SurvivorManager.SurvivorCollection,
                                                       ByVal zombies As ZombieManager.ZombieCollection,
                                                       Optional ByVal atLocation As LocationManager.Location = Nothing,
                                                       Optional ByVal MaxCombatDurationInMinutes As Integer = -1,
                                                       Optional ByVal useMeleeOnly As Boolean = False,
                                                       Optional ByVal distance As SurvivorBattleResult.CombatDistances = SurvivorBattleResult.CombatDistances.Close) As BattleResult

        ' In simulation mode every working object is swapped for a PredictorStore copy, so live
        ' survivors, zombies and items are untouched. From the location, only Obvious weapons and
        ' ammunition are copied in. atLocation is then replaced by PredictorStore.Location even if
        ' the caller passed Nothing.
        If ImpromptuBattleSimulationMode = True Then
            PredictorStore.Reset()

            'make a copy all survivors (incl relationships)
            PredictorStore.CopySurvivors(survivors, GameState.Survivors.Relationships)
            PredictorStore.CopyZombies(zombies)
            If atLocation IsNot Nothing Then
                Dim itemsToBorrow As ItemManager.ItemCollection = atLocation.GetAllItems.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
                PredictorStore.CopyItems(itemsToBorrow.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon, False))
                PredictorStore.CopyItems(itemsToBorrow.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False))
            End If
            survivors = PredictorStore.Survivors
            atLocation = PredictorStore.Location
            zombies = PredictorStore.Zombies
        Else
            For Each s In survivors
                ' Filth is added only in real fights.
                s.Filth += 5
            Next
        End If

        'update records
        If ImpromptuBattleSimulationMode = False Then
            ' Records are updated only for real fights; LargestFight keeps the zombie count only
            ' when it beats the stored value.
            GameManager.RecordKeeper.IncrementValue("TotalFights")
            GameManager.RecordKeeper.SetValue("LargestFight", zombies.Count, GameManager.RecordKeeper.ValueActions.OverwriteIfGreater)
        End If

        Dim battleRes As New BattleResult
        ' Survivors act each minute in the order this call returns.
        Dim availableSurvivors As SurvivorManager.SurvivorCollection = GetSurvivorsOrderedByBestCombatants(survivors)

        battleRes.SurvivorsAlive.AddRange(availableSurvivors)
        Dim availableZombies As New ZombieManager.ZombieCollection
        ' The fight removes zombies from this separate collection, so zombies.Count stays at the
        ' starting size for the statistics at the end.
        availableZombies.AddRange(zombies)

        'build battle result objects
        For Each s In availableSurvivors
            Dim sbr As New SurvivorBattleResult
            sbr.Survivor = s
            ' Every survivor gets an entry keyed by itself, which the loop below indexes directly.
            battleRes.SurvivorBattleResults.Add(s, sbr)
        Next

        'collect the items available to the fight
        Dim availableItems As New ItemManager.ItemCollection
        If atLocation IsNot Nothing Then
            availableItems = atLocation.GetAllItems
        Else
            ' Without a location, only the tools the survivors carry are pooled.
            For Each s In survivors
                availableItems.AddRange(s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Tool, False))
            Next
        End If

        ' Defence bonuses are worked out once, before any round, weighted toward melee.
        CalculateDefenseBonuses(survivors, availableItems, DefensePreferenceWeights.Melee, battleRes)

        Do While True
            ' Each pass is one minute, so the first round already counts as minute 1.
            battleRes.BattleDurationInMinutes += 1

            ' Iterates a copy so the round stays valid if the collection changes while survivors
            ' act.
            For Each s In availableSurvivors.ToList
                'determine combat distance
                Dim combatDistance As SurvivorBattleResult.CombatDistances = distance

                'equip best weapon
                EquipBestWeaponForSurvivor(s,
                                        atLocation,
                                        Nothing,
                                        distance,
                                        useMeleeOnly,
                                        Nothing)

                'reduce battle position for melee weapons
                If s.BattleProperties.AssignedWeapon.GetProperty(Of ItemManager.Item.WeaponProperties).IsMelee Then
                    ' A melee weapon pulls the survivor forward: any position ordered after
                    ' MidBack is set to MidBack.
                    If s.BattleProperties.BattlePosition > BattlePositions.MidBack Then s.BattleProperties.BattlePosition = BattlePositions.MidBack
                End If

                'survivor starts evade check
                DoSurvivorBattleEvade(
                atLocation,
                Nothing,
                s,
                battleRes.SurvivorBattleResults(s),
                battleRes)

                'select best target for this survivor
                Dim zombiesToAttack As ZombieManager.ZombieCollection = SurvivorPickTargetsFromZombies(s, availableZombies)

                'have survivor attack their target
                If zombiesToAttack.Count > 0 Then
                    SurvivorAttackZombies(
                    battleRes,
                    battleRes.SurvivorBattleResults(s),
                    s,
                    zombiesToAttack,
                    combatDistance,
                    atLocation,
                    Nothing,
                    Nothing,
                    Nothing,
                    1
                    )
                End If

                'remove bodies of all zombies that were killed
                For Each z In availableZombies.ToList
                    ' Dead zombies are dropped after each survivor acts, so later survivors do not
                    ' target them.
                    If z.IsDead = True Then availableZombies.Remove(z)
                Next

            Next
            ' Zombies act only after every survivor has acted this minute, and zombies killed this
            ' minute are already gone.
            For Each z In availableZombies
                'select best target for this zombie
                Dim targetSurvivor As SurvivorManager.Survivor = GetBestTargetForZombieFromList(z, availableSurvivors)
                If targetSurvivor IsNot Nothing Then
                    ZombieAttacksSurvivor(
                    z,
                    targetSurvivor,
                    battleRes,
                    atLocation,
                    Nothing,
                    1
                    )
                End If

                'remove all dead survivors
                For Each s In availableSurvivors.ToList
                    ' Dead survivors are dropped after each zombie attacks, so the zombies that
                    ' follow pick living targets.
                    If s.Dead = True Then availableSurvivors.Remove(s)
                Next
            Next

            'end condition check
            If availableSurvivors.Count = 0 Or availableZombies.Count = 0 Then
                ' Survivors are checked first, so if both sides are wiped out in the same minute
                ' the survivors lose.
                If availableSurvivors.Count = 0 Then
                    battleRes.SurvivorsWon = False
                Else
                    battleRes.SurvivorsWon = True
                End If
                Exit Do
            Else
                ' For example, with a limit of 10, a fight in which both sides still stand ends
                ' after minute 10 with MaxDurationReached set.
                If MaxCombatDurationInMinutes > 0 Then 'is a time limit set
                    'is battle duration higher than max?
                    If battleRes.BattleDurationInMinutes >= MaxCombatDurationInMinutes Then
                        battleRes.MaxDurationReached = True
                        Exit Do
                    End If
                End If
                ' Checked only when both sides still have members. For example, with a cap of 2,
                ' the fight stops once two survivors are killed and counts as a survivor win even
                ' though zombies remain.
                If SurvivorDeathCapForNextImpromptuBattle > -1 Then
                    If battleRes.SurvivorsKilled.Count >= SurvivorDeathCapForNextImpromptuBattle Then
                        battleRes.SurvivorsWon = True
                        Exit Do
                    End If
                End If
            End If

        Loop

        ' The cap is used up here whatever ended the fight.
        SurvivorDeathCapForNextImpromptuBattle = -1
        If ImpromptuBattleSimulationMode = True Then
            PredictorStore.Reset()

            ImpromptuResults.TotalFights += 1
            ' Victories count any fight that ended with survivors still standing, including fights
            ' stopped by the time limit or the death cap.
            If availableSurvivors.Count > 0 Then ImpromptuResults.Victories += 1
            ' Adds a percentage per fight rather than averaging here. For example, 1 of 4
            ' survivors killed adds 25, and 10 zombies with 3 left adds 70 to the enemy figure.
            ImpromptuResults.AverageSurvivorsKilled += (battleRes.SurvivorsKilled.Count / survivors.Count) * 100
            ImpromptuResults.AverageEnemiesKilled += ((zombies.Count - availableZombies.Count) / zombies.Count) * 100
        End If

        ' Cleared after every battle, so a cause of death set for one fight does not carry over to
        ' the next.
        ImpromptuBattleCauseOfDeath = ""
        Return battleRes

    End Function
    Private Shared SurvivorsToIgnoreForDebug As New SurvivorManager.SurvivorCollection
    ''' <summary>
    ''' Dead survivors are skipped. Living ones have their battle properties reset, and with
    ''' keepWeapons the weapon and ammunition read before the reset are put back.
    ''' </summary>
    Public Shared Sub CleanUpAfterImpromptuBattle(ByVal fightingSurvivors As SurvivorManager.SurvivorCollection, Optional ByVal keepWeapons As Boolean = False)
        For Each s In fightingSurvivors
            If s.Dead = False Then
                Dim weaponItem As ItemManager.Item = s.BattleProperties.AssignedWeapon
                Dim ammoItem As ItemManager.Item = s.BattleProperties.AssignedAmmunition
                s.BattleProperties.Reset()
                If keepWeapons Then
                    s.BattleProperties.AssignedWeapon = weaponItem
                    s.BattleProperties.AssignedAmmunition = ammoItem
                End If
            End If
        Next
    End Sub
End Class
