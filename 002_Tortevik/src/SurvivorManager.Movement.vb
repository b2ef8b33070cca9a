' Moves survivor groups across the town grid one step per call to MoveSurvivors, and handles what
' happens when a group arrives, falls behind or has to turn back. MoveSurvivors first merges
' queued groups under a lock. It then processes each group in one of three ways: it builds a path,
' it handles arrival through the ProcessArrivingSurvivors delegate and per-survivor placement, or
' it runs movement rolls, splits off laggards, and resolves arguments and noise before moving the
' group to its next cell. While a group travels, the Survivors list of its CurrentTownBit is kept
' in step with the group: each step removes the survivors from the old cell and adds them to the
' new one. Groups to drop or add are gathered during the loop and applied only after it ends.
' AssignIdleTasksToSurvivors runs on its own and chooses idle tasks for survivors who are not
' travelling or fighting.
Imports SlimDX
Imports SlimDX.Direct3D9
Imports System.Windows.Forms
Imports System.Drawing

Imports Tortevik.MapManager
Imports Tortevik.InterfaceManager

Partial Public Class SurvivorManager

#Region "Movement"

    ''' <summary>
    ''' Moves one arriving survivor from the group's town cell into the end location. The caller
    ''' passes letSurvivorsPass as dontPlace; when it is True the survivor joins the location but
    ''' gets no room, weapon or breach state. livingSurvivors is the caller's haveMoved collection,
    ''' which later receives ammunition.
    ''' </summary>
    Private Shared Sub DoSurvivorPlacementInsideLocationAfterMovement(ByRef s As Survivor, _
                                                                      ByRef sG As SurvivorGroup, _
                                                                      ByRef livingSurvivors As SurvivorCollection, _
                                                                      ByVal destinationIndex As Integer, _
                                                                      ByVal dontPlace As Boolean, _
                                                                      ByVal placeInCombat As Boolean, _
                                                                      ByRef placeInsideLocation As LocationManager.Location.Room)

        ' A dead survivor is skipped entirely: it is not added to the location and not counted in
        ' livingSurvivors.
        If Not s.Dead Then

            sG.EndLocation.Survivors.Add(s)
            ' destinationIndex is the end location's position in GameState.Locations.AllLocations,
            ' as computed by MoveSurvivors.
            s.BackupLocation = destinationIndex
            s.RefreshLocationCache()
            sG.CurrentTownBit.Survivors.Remove(s)
            ' Clears the travel state so the survivor no longer counts as heading anywhere.
            s.CancelMoveToLocation()
            s.OriginLocation = Nothing

            ' There are three outcomes: a normal placement into the room the arrival delegate
            ' returned, a combat placement into the emptiest room, or, when dontPlace is set
            ' without combat, no room at all.
            If Not dontPlace And Not placeInCombat Then
                placeInsideLocation.Survivors.Add(s)
            ElseIf placeInCombat Then

                Dim emptiestRooms As New GameManager.Collections.ScoreCollection(Of LocationManager.Location.Room)

                For Each r In sG.EndLocation.Rooms
                    ' For example, rooms holding 3, 0 and 1 survivors score -3, 0 and -1, so the
                    ' room with 0 survivors wins.
                    emptiestRooms.Add(r, -r.Survivors.Count)
                Next

                ' Each room is scored by the negative of its current survivor count, so the
                ' emptiest ranks first, and only the first room the ScoreCollection yields receives
                ' the survivor.
                For Each r In emptiestRooms
                    ' Exit For stops after the first room, so the survivor joins exactly one room.
                    r.Survivors.Add(s)
                    Exit For
                Next

            End If

            ' Entered is set to True just below for every living arrival, so this reveal runs only
            ' for the first living survivor to reach the location. It makes ammunition in the best
            ' item room Obvious.
            If Not sG.EndLocation.Entered Then

                Dim bestRoom = sG.EndLocation.GetBestItemRoom

                For Each i In bestRoom.Items

                    If i.PrimaryItemType = ItemManager.Item.GameItemTypes.Ammunition Then
                        i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    End If

                Next

            End If

            sG.EndLocation.Entered = True

            s.RepositionToken = True

            If Not dontPlace Then

                ' An empty-handed survivor has its old weapon and ammunition assignments cleared
                ' before the best weapon is chosen from the group's shared ItemPool.
                If s.Items.Count = 0 Then
                    s.BattleProperties.AssignedWeapon = Nothing
                    s.BattleProperties.AssignedAmmunition = Nothing
                End If

                BattleManager.EquipBestWeaponForSurvivor(s, Nothing, Nothing, _
                                                         BattleManager.SurvivorBattleResult.CombatDistances.Near, False, _
                                                         sG.ItemPool)

                'Start combat mode in town for new arrivals via breaching mode

                If sG.RaidAction = LocationManager.RaidActions.Breach Then
                    ' A breach raid puts the new arrival straight into combat mode.
                    ' ProcessSurvivorMovementNoise checks this flag on the group's first survivor
                    ' and skips the travel diary when it is set.
                    s.BreachingState = Survivor.BreachingStates.JustBreached
                    s.BreachingCombatMode = True
                End If

            End If

            s.ForcedMove = False
            ' Only living survivors reach this point, so haveMoved in the caller holds exactly the
            ' survivors that were placed.
            livingSurvivors.Add(s)

        End If
    End Sub

    ''' <summary>
    ''' Reverses a group's journey when arrival produced no room. It swaps start and end, switches
    ''' to a Breach raid while keeping the original action, and builds a new path from the
    ''' destination back toward the start.
    ''' </summary>
    Private Shared Sub DoSurvivorReturnToOriginEventsAfterMovement(ByRef sG As SurvivorGroup)

        ' These checks only file a silent report; execution carries on, so a null group or
        ' location will still fail further down.
        If sG Is Nothing Then
            Core.SubmitSilentCrashReport("SurvivorGroup is null")
        ElseIf sG.StartLocation Is Nothing Then
            Core.SubmitSilentCrashReport("SurvivorGroup start location is null")
        ElseIf sG.EndLocation Is Nothing Then
            Core.SubmitSilentCrashReport("SurvivorGroup end location is null")
        ElseIf sG.CurrentTownBit Is Nothing Then
            Core.SubmitSilentCrashReport("SurvivorGroup town bit is null")
        End If

        ' Both ends are captured before the swap below overwrites StartLocation and EndLocation.
        Dim recentGroupLocation As LocationManager.Location = sG.StartLocation
        Dim recentDestination As LocationManager.Location = sG.EndLocation

        'SG.StartLocation runs the risk that movegroup has no current location,
        'e.g. covering the random interrupt during travel scenario. Usually we
        'use the location pulled from the LocationManager when a group departs,
        'which is their origin location. However, if the move group has just
        'departed this turn, their start location will be the origin location
        'and the current location will be the destination.

        'If either are still in camp then returning to origin will happen automatically,
        'as they should both be present by default. Returning to origin applies
        'when movegroup is at its start location and crosses the border into town
        'rather then home to the destination.

        Dim lO As LocationManager.Location = LocationManager.GetNewLocationForCurrentMoveGroup
        ' When LocationManager supplies a location for the current move group, that becomes the
        ' return target in place of the group's start location.
        If lO IsNot Nothing Then
            recentGroupLocation = lO
        End If

        sG.IsReturning = True
        sG.OriginalRaidAction = sG.RaidAction
        ' The return trip always runs as a Breach. OriginalRaidAction keeps the previous action so
        ' that both values reach ProcessArrivingSurvivors when the group arrives again.
        sG.RaidAction = LocationManager.RaidActions.Breach
        sG.ShouldReport = True
        sG.StartLocation = recentDestination
        sG.EndLocation = recentGroupLocation
        ' The empty list is only a placeholder; GetPathForSurvivorGroup replaces it at the end of
        ' this method.
        sG.Path = New List(Of Point)

        If sG.CurrentTownBit Is Nothing Then
            ' When the group has no current cell, a random cell next to the new end location is
            ' used so the survivor removal below has a list to work on.
            sG.CurrentTownBit = sG.EndLocation.GetRandomAdjacentCell
        End If

        For Each srvi In sG.Survivors
            srvi.OriginLocation = recentDestination
            srvi.DestinationLocation = recentGroupLocation
            ' Each survivor is removed from its current cell because GetPathForSurvivorGroup adds
            ' the whole group to the first cell of the new path. Without the removal the survivors
            ' would be listed on two cells.
            sG.CurrentTownBit.Survivors.Remove(srvi)
            srvi.ForcedMove = False
            srvi.RepositionToken = True
        Next

        GetPathForSurvivorGroup(sG)

        DebugManager.Log.Write(sG.Survivors.ToString & ": returning to origin location.", False)

        'RefreshOriginTexture is used by RenderMap to clear origin tiles as they are 
        'redered, otherwise ghost tiles will show where movegroups used to be after they have left
        GameWindow.RefreshOriginTexture = True

    End Sub

    ''' <summary>
    ''' Sorts each survivor into successfulMovers or failedMovers using two chances. The first is
    ''' the injury movement modifier scaled to a percentage; the second is a grit check that runs
    ''' only if the first fails.
    ''' </summary>
    Private Shared Sub DoSurvivorMovementRolls(ByRef sG As SurvivorGroup, ByRef successfulMovers As SurvivorCollection, ByRef failedMovers As SurvivorCollection)

        For Each s In sG.Survivors

            'Reduce total movement injury by stamina penalty (up to 50%)

            Dim totalInjuryMoveModifier As Integer = CInt(100 * s.GetAllModifiersOfTypeFromInjuries(SurvivorManager.Injury.InjuryEffect.InjuryEffectTypes.MovementModifier))

            ' Below 0.3 current stamina the modifier is reduced in proportion to the missing
            ' Stamina. For example, a modifier of 40 with Stamina 20 of MaxStamina 100 gives 40 -
            ' 40*0.5*0.8 = 24.
            If s.CurrentStamina <= 1 * 0.3 Then
                totalInjuryMoveModifier = CInt(totalInjuryMoveModifier - totalInjuryMoveModifier * 0.5 * (1 - (s.Stamina / s.MaxStamina)))
            End If

            ' Next(1, 100) returns 1 to 99, so a modifier of 24 passes on 24 of the 99 possible
            ' values.
            If Core.RND.Next(1, 100) <= totalInjuryMoveModifier Then
                successfulMovers.Add(s)
            Else
                ' Grit counts for one and a half times its value: Grit.Full of 20 passes on a roll
                ' of 30 or less.
                If Core.RND.Next(1, 100) <= s.Statistics.Grit.Full * 1.5 Then
                    successfulMovers.Add(s)
                Else
                    failedMovers.Add(s)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Decides which failed movers the others abandon. Each one left behind goes into a new group
    ''' that keeps the old route, so the rest of the group can move on this turn.
    ''' </summary>
    Private Shared Sub ProcessSurvivorMovementRolls(ByRef sG As SurvivorGroup, _
                                                    ByRef successfulMovers As SurvivorCollection, _
                                                    ByRef failedMovers As SurvivorCollection, _
                                                    ByRef groupsToAdd As List(Of SurvivorGroup))

        ' A lone survivor is never split off; they simply stay in failedMovers and the group
        ' waits.
        If failedMovers.Count > 0 And sG.Survivors.Count > 1 Then

            Dim leftBehind As New SurvivorCollection

            For Each l In failedMovers

                Dim aveR As Single = 0

                For Each s In successfulMovers
                    ' aveR becomes the mean relationship score between the failed survivor and
                    ' every survivor who succeeded.
                    aveR += Relationships(l, s).Score
                Next

                ' When every survivor failed, successfulMovers is empty. The Single division then
                ' yields NaN, the test below is False, and nobody is left behind.
                aveR /= successfulMovers.Count

                If aveR <= 3 Then

                    ' Worked values: aveR 0 gives 95, aveR 1.5 gives 60 and aveR 3 gives 25. A
                    ' negative average goes above 95; for example, -3 gives 165, which every roll
                    ' of 1 to 99 passes.
                    Dim relationshipScalar As Integer = CInt(100 - (5 + (70 * (aveR / 3))))

                    If Core.RND.Next(1, 100) <= relationshipScalar Then
                        leftBehind.Add(l)
                    End If

                End If

            Next

            If leftBehind.Count > 0 Then

                ' The new group takes over the old group's route and state. Its survivors are not
                ' removed from the shared CurrentTownBit, so they stay listed on the same cell.
                Dim f As SurvivorGroup = New SurvivorGroup
                f.StartLocation = sG.StartLocation
                f.EndLocation = sG.EndLocation
                f.CurrentTownBit = sG.CurrentTownBit
                f.Departed = sG.Departed
                ' MoveSurvivors has already added one to PathIndex this step. The split group
                ' drops back one so that it stays at the index it held before this turn.
                f.PathIndex = sG.PathIndex - 1
                f.RaidAction = sG.RaidAction
                f.IsReturning = sG.IsReturning
                f.OriginalRaidAction = sG.OriginalRaidAction
                ' The path is copied into a new list so the two groups can advance along it on
                ' their own.
                f.Path = New List(Of Point)(sG.Path)
                f.Survivors.AddRange(leftBehind)

                For Each l In leftBehind

                    sG.Survivors.Remove(l)
                    ' Removing them from failedMovers as well lets the original group move on this
                    ' step when nobody else failed.
                    failedMovers.Remove(l)

                    For Each s In successfulMovers
                        ' Every survivor who kept up gets negative experience of 2 on their
                        ' relationship toward each one left behind.
                        Relationships(s, l).ApplyNegativeExperience(2, Nothing)
                    Next

                Next

                ' The group is queued here rather than added to SurvivorMoveGroups, because
                ' MoveSurvivors is still enumerating that list.
                groupsToAdd.Add(f)

                Dim d As String = sG.Survivors.ToString & " left " & f.Survivors.ToString & " behind on the way to the " & sG.EndLocation.Name.ToLower & " because " & f.Survivors.HeSheThey.ToLower & " couldn't keep up."
                DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(d, sG.EndLocation, DiaryManager.DiaryEntry.DiaryEntryPriorities.None))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves the whole group one cell along its path, but only when no failed movers remain; a
    ''' single failure keeps everyone in place. It also rolls arguments and travel noise for each
    ''' survivor on the cell they are leaving.
    ''' </summary>
    Private Shared Sub DoSurvivorArgumentsAndFinalMove(ByRef sG As SurvivorGroup, _
                                                       ByRef failedMovers As SurvivorCollection)

        If failedMovers.Count = 0 AndAlso sG IsNot Nothing AndAlso _
            sG.Path IsNot Nothing AndAlso sG.Survivors.Count > 0 AndAlso _
            sG.CurrentTownBit IsNot Nothing Then

            ' The arrival test in MoveSurvivors sends this code only groups with PathIndex below
            ' Path.Count, so the index is in range. Path points are in map units, and dividing by
            ' GridSize gives the grid cell: X 250 with GridSize 32 becomes CInt(7.8) = 8.
            Dim pointToMove As Point = sG.Path(sG.PathIndex)
            pointToMove.X = CInt(pointToMove.X / GameMap.GridSize)
            pointToMove.Y = CInt(pointToMove.Y / GameMap.GridSize)

            For Each srvi In sG.Survivors

                ' Arguments and noise are rolled only when the current cell's NoiseFadeRate equals
                ' 1. On other cells the survivor is just moved and exhausted.
                If sG.CurrentTownBit.NoiseFadeRate = 1 Then

                    'Argument 

                    If sG.Survivors.Count > 1 Then

                        Dim argueWith As Survivor = Nothing

                        ' Each survivor argues with at most one other: the first in group order
                        ' whose relationship score is 3 or less and whose Roll passes. The value
                        ' passed in is (10 - score) * 100, so a score of 3 gives 700 and a score
                        ' of 0 gives 1000.
                        For Each g As Survivor In sG.Survivors
                            If srvi IsNot g Then
                                Dim groupM As Single = srvi(g).Score
                                If groupM <= 3 Then
                                    Dim chanceScalar As Integer = CInt((10 - groupM) * 100)
                                    If GameManager.Functions.Roll(chanceScalar) Then
                                        argueWith = g
                                        Exit For
                                    End If
                                End If
                            End If
                        Next

                        If argueWith IsNot Nothing Then
                            sG.CurrentTownBit.MakeNoise(Loudness.Medium, False, 0)
                            ' The pair is stored as "key|key". ProcessSurvivorMovementNoise splits
                            ' it on '|' and looks up both survivors again.
                            sG.Arguments.Add(srvi.UniqueKey & "|" & argueWith.UniqueKey)
                        End If

                    End If

                    ' quietChance falls by 10 per point of Vigour: Vigour 0 gives 80, 3 gives 50,
                    ' and 8 or more gives 0. The roll uses this value scaled by 2 minus a tenth of
                    ' the group's average relationship score, so an average of 5 turns 50 into 75.
                    Dim quietChance As Integer = System.Math.Max(0, 80 - (srvi.Statistics.Vigour.Full * 10))

                    Dim quietChanceScalar As Integer = _
                        CInt(quietChance * (2 - (sG.Survivors.GetAverageRelationshipScore / 10)))

                    If GameManager.Functions.Roll(quietChanceScalar) Then

                        ' Loudness is chosen from the unscaled quietChance: 80 is Medium and adds
                        ' 3 to the travel noise, 50 is Low and adds 2, and 40 or less is VeryLow
                        ' and adds 1.
                        Select Case quietChance
                            Case Is >= 75
                                sG.CurrentTownBit.MakeNoise(Loudness.Medium, False, 0)
                                sG.NoiseGeneratedDuringTravel += 3
                            Case Is >= 50
                                sG.CurrentTownBit.MakeNoise(Loudness.Low, False, 0)
                                sG.NoiseGeneratedDuringTravel += 2
                            Case Else
                                sG.CurrentTownBit.MakeNoise(Loudness.VeryLow, False, 0)
                                sG.NoiseGeneratedDuringTravel += 1
                        End Select
                    End If


                End If

                ' Every survivor leaves the old cell and pays a Tiny exertion, whether or not the
                ' noise block ran.
                sG.CurrentTownBit.Survivors.Remove(srvi)
                srvi.Exhaust(Survivor.ExertionLevels.Tiny)

            Next

            ' The group and all its survivors move to the new cell together, which keeps the
            ' cell's Survivors list matching the group.
            sG.CurrentTownBit = GameMap.GridInformation(pointToMove.X, pointToMove.Y)
            sG.CurrentTownBit.Survivors.AddRange(sG.Survivors)

        End If

    End Sub

    ''' <summary>
    ''' Advances every move group by one step. Removals and additions are applied after the loop,
    ''' while still holding the lock.
    ''' </summary>
    Public Shared Sub MoveSurvivors()

        ' Queued groups are moved into SurvivorMoveGroups under the queue's own lock, and the
        ' queue is then emptied so they are not added twice.
        SyncLock PendingAddSurvivorMoveGroups
            If PendingAddSurvivorMoveGroups.Count > 0 Then
                SurvivorMoveGroups.AddRange(PendingAddSurvivorMoveGroups)
                PendingAddSurvivorMoveGroups.Clear()
            End If
        End SyncLock

        CreateSurvivorMoveGroups()

        'groupsToAdd should be empty over multiple calls to this function, and only filled during runtime
        Dim groupsToRemove As List(Of SurvivorGroup) = New List(Of SurvivorGroup)
        Dim groupsToAdd As List(Of SurvivorGroup) = New List(Of SurvivorGroup)

        SyncLock SurvivorMoveGroups

            For Each sG As SurvivorGroup In SurvivorMoveGroups

                ' An empty group, or one marked for removal, is not processed; it goes straight
                ' onto the removal list below.
                If sG.Survivors.Count > 0 AndAlso Not sG.MarkForRemoval Then

                    SortOutSurvivorMoveGroupItems(sG)

                    sG.Departed = True

                    ' A new group spends its first step only building a path and placing itself on
                    ' the map; it starts moving on the next call.
                    If sG.Path Is Nothing Then
                        GetPathForSurvivorGroup(sG)
                    Else

                        '-----------------------------------------------------------------
                        '--STEP 2: DO SPOT CHECK

                        Dim doSpotCheck As Boolean = True

                        ' doNeareastChecks stays True here, so PathIndex goes up by one after
                        ' every spot check and before the arrival test.
                        Dim doNeareastChecks As Boolean = True

                        '--------------------------------------------------------------------\

                        DoSpotCheckForCell(sG.Survivors, sG.CurrentTownBit, sG.ItemPool)

                        'Stops increment if spot check forces a stop
                        If doNeareastChecks Then
                            sG.PathIndex += 1
                        End If

                        '------------------------------------------------------------------
                        '--CHECKS COMPLETE-------------------------------------------------
                        '------------------------------------------------------------------

                        'Process arrival at end location

                        Dim survivorsHaveArrivedAtDestination As Boolean = False

                        ' The trip ends either when the path runs out or when the group's current
                        ' cell borders the destination building, whichever comes first.
                        If sG.PathIndex >= sG.Path.Count Or sG.EndLocation.Building.AdjacentTownBits.Contains(sG.CurrentTownBit) Then
                            survivorsHaveArrivedAtDestination = True
                        End If

                        'Give survivors a token and location when they move into a new location
                        If survivorsHaveArrivedAtDestination Then 'Arrival at end location

                            ' The arrival delegate gets a separate collection holding the same
                            ' survivors as the group.
                            Dim arrivingSurvivors As New SurvivorCollection

                            arrivingSurvivors.AddRange(sG.Survivors)

                            For Each s In arrivingSurvivors

                                'Temporarily enable messages to be displayed during movement
                                'if survivor is forcibly moving
                                If s.ForcedMove Then
                                    ' The flag is set if any arriving survivor was forced to move.
                                    ' It is reset after the delegate returns, so it only affects
                                    ' that call.
                                    InterfaceManager.SuppressBreachAudio = True
                                End If

                                ' Items each survivor meant to take join the shared ItemPool
                                ' before arrival processing, so the delegate and the later
                                ' placement see them.
                                If s.ItemsToTake.Count > 0 Then
                                    sG.ItemPool.AddRange(s.ItemsToTake)
                                    s.ItemsToTake.Clear()
                                End If

                            Next

                            ' Diary entries written during arrival are buffered, and the buffer is
                            ' flushed only after location discovery events have run.
                            DiaryManager.BeginDiaryEntryBuffering()

                            ' cR is the room the delegate chose for the arrivals. Nothing means
                            ' there was no arrival outcome and sends the group back to its origin.
                            Dim cR As LocationManager.Location.Room = EventsManager.ExternalDelegates.ProcessArrivingSurvivors(arrivingSurvivors, _
                                sG.StartLocation, sG.EndLocation, sG.RaidAction, sG.ItemPool, sG.CurrentTownBit, _
                                sG.IsReturning, sG.OriginalRaidAction)

                            DiaryManager.EndDiaryEntryBuffering()

                            'Tidy up

                            InterfaceManager.SuppressBreachAudio = False

                            DoLocationDiscoveryEventsOnSurvivorMovement(sG)

                            DiaryManager.FlushDiaryEntryBuffer()

                            If sG.Survivors.AllDead Then
                                ' A group that was wiped out is removed without any placement or
                                ' item drop.
                                groupsToRemove.Add(sG)
                            Else

                                'Now do movement or returning event checks

                                If cR IsNot Nothing Then

                                    'Put survivors into a place after combat. Sleeping quarters if possible, otherwise any room

                                    Dim letSurvivorsPass As Boolean = False
                                    Dim placeInCombat As Boolean = False

                                    ' With no zombies present, survivors pass without a room. If a
                                    ' battle has started, they also pass, except that they are
                                    ' placed into combat rooms when the location already holds
                                    ' survivors. Otherwise combat is switched off for the turn and
                                    ' everyone goes into cR.
                                    If sG.EndLocation.GetZombieCount = 0 Then
                                        letSurvivorsPass = True
                                    ElseIf BattleManager.CumulativeBattleResults.ContainsKey(sG.EndLocation) AndAlso _
                                        BattleManager.CumulativeBattleResults(sG.EndLocation).BattleStarted Then

                                        'Combat started for zombies: let everyone come in now

                                        cR.PreventZombiesFromEnterting = False
                                        letSurvivorsPass = True

                                        If sG.EndLocation.Survivors.Count > 0 Then
                                            placeInCombat = True
                                            letSurvivorsPass = False
                                        End If

                                    Else
                                        sG.EndLocation.DisableCombatAtLocationForTurn = True
                                    End If

                                    '-----------------------------------------------------------------------
                                    '------------------------MOVE SURVIVORS-----------------------------------

                                    Dim haveMoved As New SurvivorCollection 'Shadow movegroup to get average relationship scores
                                    ' IndexOf gives the value stored as each survivor's
                                    ' BackupLocation.
                                    Dim locationListIndex As Integer = GameState.Locations.AllLocations.IndexOf(sG.EndLocation)

                                    If sG.EndLocation.GetZombieCount > 0 Then
                                        ' The pool is recorded as breach equipment only when
                                        ' zombies are present.
                                        sG.EndLocation.EquipmentBroughtForBreach.AddRange(sG.ItemPool)
                                    End If

                                    For Each s In sG.Survivors
                                        ' livingSurvivors inside the placement routine refers to
                                        ' haveMoved, so it fills with only the survivors who were
                                        ' placed.
                                        DoSurvivorPlacementInsideLocationAfterMovement(s, sG, haveMoved, locationListIndex, letSurvivorsPass, placeInCombat, cR)
                                    Next

                                    If Not letSurvivorsPass Then
                                        ' Ammunition is shared out only among survivors who were
                                        ' actually placed, that is, when they were not just let
                                        ' through.
                                        BattleManager.DistributeAmmunition(haveMoved, sG.ItemPool)
                                    End If

                                    ' Whatever is left in the pool is dropped at the location and
                                    ' the pool is cleared, since the group is removed at the end
                                    ' of this step.
                                    For Each i In sG.ItemPool
                                        sG.EndLocation.AddItem(i)
                                    Next

                                    sG.ItemPool.Clear()

                                    'Finalise results

                                    GameWindow.RefreshOriginTexture = True 'Clear ghost survivors

                                    groupsToRemove.Add(sG)
                                    ' This runs after placement, so the breach combat flag set
                                    ' during placement is already visible to the noise check.
                                    ProcessSurvivorMovementNoise(sG)

                                    If GameState.Survivors.AllSurvivors.Count = sG.EndLocation.Survivors.Count Then
                                        ' When every survivor in the game is now at this location,
                                        ' it becomes the selected location.
                                        GameWindow.SetSelectedLocation(sG.EndLocation)
                                    End If

                                Else
                                    'No movement event found, return to origin
                                    DoSurvivorReturnToOriginEventsAfterMovement(sG)
                                End If

                            End If

                        Else 'Not Arrival at end location

                            '-----------------------------------------------------------------------
                            '------------------------MOVE SURVIVORS-----------------------------------

                            'Do movement rolls

                            Dim successfulMovers As New SurvivorCollection
                            Dim failedMovers As New SurvivorCollection

                            If sG.Survivors.Count > 0 Then
                                ' After the rolls, any failed movers not split off into a new
                                ' group stay in failedMovers and hold the whole group back.
                                DoSurvivorMovementRolls(sG, successfulMovers, failedMovers)
                                ProcessSurvivorMovementRolls(sG, successfulMovers, failedMovers, groupsToAdd)
                            End If

                            'Do arguments, move tokens, do spot checks
                            DoSurvivorArgumentsAndFinalMove(sG, failedMovers)

                            ' A group that did not move this turn keeps its place on the path.
                            If failedMovers.Count > 0 Then
                                ' Together with the increment after the spot check, this leaves
                                ' PathIndex unchanged for the turn.
                                sG.PathIndex -= 1
                            End If

                        End If

                    End If

                    If sG.Survivors.Count = 0 AndAlso Not groupsToRemove.Contains(sG) Then
                        ' Covers groups that ended the step with no survivors and were not already
                        ' queued for removal.
                        groupsToRemove.Add(sG)
                    End If

                Else
                    If Not groupsToRemove.Contains(sG) Then
                        groupsToRemove.Add(sG)
                    End If
                End If

            Next

            For Each s In groupsToRemove
                ' Changes are made only after the For Each ends, because changing a List(Of T)
                ' while enumerating it throws. Split groups added here begin moving on the next
                ' call.
                SurvivorMoveGroups.Remove(s)
            Next

            For Each sG In groupsToAdd
                SurvivorMoveGroups.Add(sG)
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes an end-of-trip diary entry for a group that has arrived. Recorded arguments take
    ''' priority over general travel noise. Groups whose first survivor is in breaching combat get
    ''' no entry.
    ''' </summary>
    Private Shared Sub ProcessSurvivorMovementNoise(ByVal sG As SurvivorGroup)

        If sG.Survivors.Count > 0 AndAlso Not sG.Survivors.AllDead AndAlso Not sG.Survivors(0).BreachingCombatMode Then


            If sG.Arguments.Count > 0 Then
                'Make sure all the arguments involve living survivors still in the group
                For Each argument In sG.Arguments.ToArray
                    ' The loop runs over a ToArray copy so that entries can be removed while
                    ' iterating. Any pair in which one key no longer resolves to a survivor is
                    ' dropped.
                    Dim argPair = argument.Split("|"c)
                    If argPair.Length = 2 Then
                        Dim argA As Survivor = GetSurvivorByUniqueKey(argPair(0))
                        Dim argB As Survivor = GetSurvivorByUniqueKey(argPair(1))
                        If argA Is Nothing Or argB Is Nothing Then
                            sG.Arguments.Remove(argument)
                        End If
                    End If
                Next

                'Group any unique arguments involving the same pair of survivors into a pairing
                'and count the number of pairings

                Dim argumentPairings As New Dictionary(Of Survivor, GameManager.Collections.ScoreCollection(Of Survivor))

                For Each argument In sG.Arguments
                    Dim argPair = argument.Split("|"c)
                    If argPair.Length = 2 Then
                        Dim argA As Survivor = GetSurvivorByUniqueKey(argPair(0))
                        Dim argB As Survivor = GetSurvivorByUniqueKey(argPair(1))
                        If argA IsNot Nothing And argB IsNot Nothing Then
                            Dim pairScoreCollection As New GameManager.Collections.ScoreCollection(Of Survivor)
                            Dim partner As Survivor = argB
                            If argumentPairings.ContainsKey(argA) Then
                                pairScoreCollection = argumentPairings(argA)
                            ElseIf argumentPairings.ContainsKey(argB) Then
                                pairScoreCollection = argumentPairings(argB)
                                partner = argA
                            Else
                                argumentPairings.Add(argA, pairScoreCollection)
                                pairScoreCollection.Add(argB, 0)
                            End If
                            If Not pairScoreCollection.Contains(partner) Then
                                pairScoreCollection.Add(partner, 0)
                            End If
                            pairScoreCollection(partner) += 1
                        End If
                    End If
                Next

                'Take the most hostile disagreement and generate a diary entry + noise if the argument is serious enough

                Dim pairsByScore As New GameManager.Collections.ScoreCollection(Of Survivor)

                For Each pairing In argumentPairings.Keys
                    ' Each first-seen survivor is scored by the count at index 0 of its partner
                    ' collection.
                    pairsByScore.Add(pairing, argumentPairings(pairing).GetScoreAtIndex(0))
                Next

                If pairsByScore.Count > 0 Then

                    Dim bestDisagreement As New SurvivorCollection
                    bestDisagreement.Add(pairsByScore(0))
                    bestDisagreement.Add(argumentPairings(pairsByScore(0)).FirstItem)

                    ' The count is halved and divided by the path length. For example, 20
                    ' arguments over a 10-point path give 1.0, which produces the "argued loudly"
                    ' entry; anything below 0.5 writes nothing.
                    Dim bestDisagreementScore As Single = (pairsByScore.GetScoreAtIndex(0) / 2) / (sG.Path.Count)

                    Select Case bestDisagreementScore

                        Case Is >= 2
                            DiaryManager.AddEntry(sG.EndLocation, bestDisagreement(0).FirstName, " and ", bestDisagreement(1).Name, " screamed at each other as they moved through town. You could hear them for miles. ")
                        Case Is >= 1
                            DiaryManager.AddEntry(sG.EndLocation, bestDisagreement(0).FirstName, " argued loudly with ", bestDisagreement(1).Name, " on the way here. The back and forth was almost constant. ")
                        Case Is >= 0.5
                            DiaryManager.AddEntry(sG.EndLocation, bestDisagreement(0).FirstName, " and ", bestDisagreement(1).Name, " bickered during the trip, drawing attention to their position a number of times. ")

                    End Select


                End If

            Else

                'Generate a diary entry for the average noise of the movegroup

                Dim aveNoise As Integer = CInt(sG.NoiseGeneratedDuringTravel / sG.Survivors.Count / sG.Path.Count)

                Select Case aveNoise
                    Case Is >= 3
                        DiaryManager.AddEntry(sG.EndLocation, sG.Survivors.ToString, " couldn't move quietly if ", sG.Survivors.HeSheThey.ToLower, " tried. Every zombie on their path was alerted.")
                    Case Is >= 2
                        DiaryManager.AddEntry(sG.EndLocation, sG.Survivors.ToString, " made a racket getting to the ", sG.EndLocation.Name.ToLower, ".")

                End Select


            End If

        End If

    End Sub

    ''' <summary>
    ''' Gives each survivor outside breaching combat an idle task when they are free. Low stamina
    ''' forces rest, dirt can force a shower, and otherwise a task is picked from a scored list.
    ''' </summary>
    Public Shared Sub AssignIdleTasksToSurvivors()

        For Each s In GameState.Survivors.AllSurvivors

            If Not s.BreachingCombatMode Then

                Dim currentLocation As LocationManager.Location = s.Location

                If s.PerformingIdleTask IsNot Nothing AndAlso Not s.PerformingIdleTask.AssignedSurvivors.Contains(s) Then
                    ' A task that no longer lists this survivor among its assignees is cleared so
                    ' that a new one can be assigned.
                    s.PerformingIdleTask = Nothing
                End If

                If currentLocation IsNot Nothing Then
                    If currentLocation.GetZombieCount > 0 Then
                        ' Zombies at the location hold off assignment, because only a value of 0
                        ' passes the check below.
                        s.SuppressIdleTaskAssignmentInHours = 2
                    End If
                End If

                If s.SuppressIdleTaskAssignmentInHours = 0 And currentLocation IsNot Nothing Then
                    ' Only survivors with no assigned task and no destination receive an idle
                    ' task.
                    If s.AssignedToTask Is Nothing And s.DestinationLocation Is Nothing Then

                        ' At 0.2 stamina or less the survivor is marked exhausted and made to
                        ' rest, with no random choice.
                        If s.CurrentStamina <= 1 * 0.2 Then

                            'Force exhaustion

                            s.Exhausted = True
                            s.StartPerformingIdleTask(TaskManager.TaskDatabase("IdleRest"))

                        Else

                            Dim orderedIdleTasks As GameManager.Collections.ScoreCollection(Of TaskManager.Task) = _
                            TaskManager.GetOrderedListOfIdleTasksForSurvivor(s)

                            'Assign survivors a task

                            For Each t In orderedIdleTasks
                                ' Only the first rest-type task is removed. Exit For stops the
                                ' loop at once, which also avoids changing the collection while
                                ' enumerating it.
                                If t.Name = "Rest" Or t.Name = "IdleRest" Or t.IsRestTask Then
                                    orderedIdleTasks.Remove(t, True)
                                    Exit For
                                End If
                            Next

                            If orderedIdleTasks.Count > 0 Then

                                Dim doNormally As Boolean = True
                                If s.Filth >= 20 Then

                                    ' The shower chance is 60 percent of Filth, capped at 100; for
                                    ' example, Filth 50 gives 30.
                                    Dim chanceToShower As Integer = CInt(Math.Min(s.Filth * 0.6F, 100.0F))
                                    Dim showerT As TaskManager.Task = TaskManager.TaskDatabase("Shower")

                                    If GameManager.Functions.Roll(chanceToShower) Then
                                        s.StartPerformingIdleTask(showerT)
                                        DebugManager.Log.Write("Warning: Forced " & s.Name & " to shower. Filth: " & s.Filth.ToString & ", chance: " & chanceToShower.ToString, False)
                                        doNormally = False
                                    End If

                                End If

                                If doNormally Then
                                    ' The task is picked at random, weighted by score. If that
                                    ' returns Nothing, a task is taken by random index instead.
                                    Dim selectedTask As TaskManager.Task = orderedIdleTasks.GetRandomElementViaScoreProbability

                                    If selectedTask Is Nothing Then selectedTask = orderedIdleTasks(Core.RND.Next(0, orderedIdleTasks.Count - 1))

                                    s.StartPerformingIdleTask(selectedTask)
                                End If
                            End If

                        End If

                    End If
                End If

            End If


        Next

    End Sub

    ''' <summary>
    ''' Builds a path from the start building's entry point to the end building's entry point. It
    ''' then places the group on the first path cell whose CollisionGrid value is nonzero.
    ''' </summary>
    Private Shared Sub GetPathForSurvivorGroup(ByRef sG As SurvivorGroup)

        Dim pS As Point = sG.StartLocation.Building.EntryPoint
        Dim pE As Point = sG.EndLocation.Building.EntryPoint

        ' Collision is turned off for both buildings only while the path is computed, so their own
        ' footprints do not block it. It is turned back on right after.
        sG.StartLocation.Building.DisableCollision()
        sG.EndLocation.Building.DisableCollision()

        sG.Path = PathFinderModule.CreatePath(pS, pE)

        sG.StartLocation.Building.EnableCollision()
        sG.EndLocation.Building.EnableCollision()

        For i As Integer = 0 To sG.Path.Count - 1

            Dim pT As Point = sG.Path(i)
            pT.X = CInt(pT.X / GameMap.GridSize)
            pT.Y = CInt(pT.Y / GameMap.GridSize)

            ' If no path point meets this test, CurrentTownBit and PathIndex keep their old values
            ' and the survivors are not added to any cell.
            If GameMap.CollisionGrid(pT.X, pT.Y) <> 0 Then

                sG.CurrentTownBit = GameMap.GridInformation(pT.X, pT.Y)
                sG.CurrentTownBit.Survivors.AddRange(sG.Survivors)
                sG.PathIndex = i
                Exit For

            End If

        Next

    End Sub

#End Region

End Class
