' Restores survivors from saved state and handles their pronouns, move chance, death, removal and
' idle tasks. Loading runs in two passes. LoadState copies the saved lists and keeps locations as
' integer indices. PostLoadState then resolves those indices against the global location list,
' picks a portrait, either drops or arms with the carried items, and rebuilds the token and photo
' textures. ToGlobal and FromGlobal turn a survivor into a string key and back, using its position
' in the survivor list or in the survivor pool. Kill detaches a living survivor from the global
' lists, leaves its corpse, items and diary entries behind, and ends by calling Delete to free its
' textures.
Imports System.Xml.Serialization
Imports GameManager


Partial Public Class SurvivorManager

    ''' <summary>
    ''' Represents a survivor.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class Survivor
        Inherits BattleManager.Entity


        ''' <summary>
        ''' First load pass: fills the collections on loader.GameObject from the saved lists.
        ''' Locations are kept only as integer indices here, and PostLoadState turns them into
        ''' objects later.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Survivor))

            ' Each saved rumour string is parsed by Rumour.FromXML into r, and r is stored under
            ' its RumourType.
            For Each s In loader.GetList("Rumours")
                Dim r As Rumour = Nothing
                Rumour.FromXML(s, r)
                loader.GameObject.Rumours.Add(r.RumourType, r)
            Next

            ' Saved items go straight into the survivor's collections. Their task flags and
            ' original locations are cleared only later, in PostLoadState.
            loader.GameObject.Items.DumbAddRange(loader.GetList(Of ItemManager.Item)("Items", Nothing))
            loader.GameObject.ItemsToTake.DumbAddRange(loader.GetList(Of ItemManager.Item)("ItemsToTake", Nothing))

            loader.GameObject.Injuries.AddRange(loader.GetList(Of SurvivorManager.Injury)("Injuries", Nothing))

            ' PostLoadState reads -1 as no location. Any other value is used as an index into
            ' GameState.Locations.AllLocations.
            loader.GameObject.TempOriginLocation = loader.Load(Of Integer)("OriginLocation")
            loader.GameObject.TempDestinationLocation = loader.Load(Of Integer)("DestinationLocation")

            ' Statistics are walked by position, and GetStatNameForIndex gives the prefix of each
            ' stat's saved list, which is then joined to "StatMods".
            For i = 0 To loader.GameObject.Statistics.Count - 1

                Dim stat = loader.GameObject.Statistics(i)
                Dim statString As String = SurvivorStatistics.GetStatNameForIndex(i)

                Try
            
                    ' Each entry has the form name|amount|turns. A missing list or a malformed
                    ' entry throws into the empty Catch, which drops the rest of that stat's
                    ' modifiers while the loop goes on to the next stat.
                    For Each smstring In loader.GetList(statString & "StatMods")
                        Dim stemp = smstring.Split("|")(0)
                        Dim amtemp = Convert.ToInt32(smstring.Split("|")(1))
                        Dim turntemp = Convert.ToInt32(smstring.Split("|")(2))

                        ' AddModifier takes turns before amount, so for "a|5|3" it is called with
                        ' "a", 3 and 5.
                        stat.AddModifier(stemp, turntemp, amtemp)
                    Next

                Catch

                End Try

            Next

        End Sub

        ''' <summary>
        ''' Second load pass, run on the deserialized object. It acts only on survivors in
        ''' GameState.Survivors.AllSurvivors; any other survivor keeps its temporary indices
        ''' unresolved.
        ''' </summary>
        Public Shared Sub PostLoadState(ByRef gameObject As Object)

            Dim s = DirectCast(gameObject, Survivor)

            If GameState.Survivors.AllSurvivors.Contains(s) Then
                'Locations
                If s.TempOriginLocation <> -1 Then s.OriginLocation = GameState.Locations.AllLocations(s.TempOriginLocation)
                ' The indices come from LoadState and must be valid positions in AllLocations.
                If s.TempDestinationLocation <> -1 Then s.DestinationLocation = GameState.Locations.AllLocations(s.TempDestinationLocation)

                'Assets
                Dim portrait As DX9Renderer.TexturePlus = Nothing
                ' Portrait priority: the named asset comes first, and a user custom texture found
                ' in CustomAssets overrides it. A custom file name that is set but not loaded
                ' gives the random portrait instead. With neither name set, portrait stays
                ' Nothing.
                If s.PortraitAssetName IsNot Nothing Then portrait = InterfaceManager.TextureAssets(s.PortraitAssetName)
                If s.UserCustomTextureFileName IsNot Nothing AndAlso CustomContentManager.CustomAssets.ContainsKey(s.UserCustomTextureFileName) Then
                    portrait = CustomContentManager.CustomAssets(s.UserCustomTextureFileName).Texture
                ElseIf s.UserCustomTextureFileName IsNot Nothing AndAlso CustomContentManager.CustomAssets.ContainsKey(s.UserCustomTextureFileName) = False Then
                    portrait = InterfaceManager.TextureAssets("random_portrait.jpg")
                End If

                'Items (return to the survivor's location)
                If s.BreachingCombatMode = False Then
                    If s.Location IsNot Nothing Then
                        If s.Items.Count > 0 Then
                            For Each i In s.Items.ToList

                                s.Items.Remove(i)
                                i.IsTaskItem = Nothing
                                i.OriginalLocation = Nothing
                                s.Location.AddItem(i)

                            Next
                        End If
                    End If
                Else
                    If s.Location IsNot Nothing Then
                        If s.Items.Count > 0 Then
                            ' In breaching combat the survivor keeps its items and is armed with
                            ' the weapon BattleManager.GetBestWeapon picks for near range.
                            s.BattleProperties.AssignedWeapon = BattleManager.GetBestWeapon(s, s.Items, BattleManager.SurvivorBattleResult.CombatDistances.Near)
                        End If
                    End If
                End If

                ' The saved token texture is taken out of the pool before
                ' ConfigureTokensForSurvivor rebuilds the tokens. Delete later hands it back with
                ' ReturnTokenTextureToPool.
                InterfaceManager.RemoveTokenTextureFromPool(s.TokenTextureName)
                ConfigurePhotosForSurvivor(s, portrait)
                ConfigureTokensForSurvivor(s)

                ' Only an exhausted survivor that has a location is given a rest task.
                If s.Exhausted = True And s.Location IsNot Nothing Then
                    TaskManager.AssignSurvivorToRestTask(s)
                End If
            End If

        End Sub


#Region "Methods/Functions"

    ''' <summary>
    ''' Creates a string that identifies the survivor by its index in the survivor list or the survivor pool.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToGlobal() As String

        ' Keys look like "3" for index 3 in SurvivorManager.Survivors, "SP2" for index 2 in the
        ' survivor pool, or "-1" when the survivor is in neither. The main list is checked first.
        Dim gloString As String = "-1"

        If SurvivorManager.Survivors.Contains(Me) = True Then
            gloString = SurvivorManager.Survivors.IndexOf(Me).ToString
        ElseIf GameState.Survivors.SurvivorPool.Contains(Me) Then
            gloString = "SP" & GameState.Survivors.SurvivorPool.IndexOf(Me).ToString
        End If

        Return gloString

    End Function

    ''' <summary>
    ''' Reverse of ToGlobal. Nothing, an empty string and "-1" all return Nothing. "SP2" has "SP"
    ''' stripped to "2" and indexes the survivor pool, and any other string indexes
    ''' SurvivorManager.Survivors. In both cases the string is converted to an integer index.
    ''' </summary>
    Public Shared Function FromGlobal(ByVal state As String) As Object
        '   Check the state and return the survivor identified by the string
        If state IsNot Nothing AndAlso state <> "-1" AndAlso state.Length > 0 Then
            If state.StartsWith("SP") Then
                state = state.Replace("SP", "")
                Return GameState.Survivors.SurvivorPool(state)
            Else
                Return SurvivorManager.Survivors(state)
            End If
        Else
            Return Nothing
        End If

    End Function
    Public Overrides Function ToString() As String
        '   Return the full name of the survivor
        Return Name
    End Function

    ''' <summary>
    ''' Each pronoun helper treats any gender other than Male as female.
    ''' </summary>
    Function HimHer() As String
        'Return the object pronoun for the survivor (him, her), based on the gender of the survivor.
        If _Gender = Gender.Male Then Return "Him"
        Return "Her"

    End Function

    Function HisHers() As String
        'Return the possessive pronoun for the survivor (his, hers), based on the gender of the survivor.
        If _Gender = Gender.Male Then Return "His"
        Return "Hers"

    End Function

    Function HeShe() As String
        'Return the subject pronoun for the survivor (he, she), based on the gender of the survivor.
        If _Gender = Gender.Male Then Return "He"
        Return "She"

    End Function

    Function HisHer() As String
        'Return the possessive word for the survivor (his, her), based on the gender of the survivor.
        If _Gender = Gender.Male Then Return "His"
        Return "Her"

    End Function

    ''' <summary>
    ''' This function returns the likelihood a survivor will want to enter another room.
    ''' </summary>
    ''' <returns>
    ''' Integer: 0 - 100 (percent chance survivor will want to enter another room)
    ''' </returns>
    ''' <remarks>
    ''' The basic move chance follows this algorithm:
    ''' 1. Base move chance = 100%.
    ''' 2. Reduce base chance by the movement modifiers of injuries, scaled by pain suppression.
    ''' </remarks>
    Public Function GetSurvivorMoveChance() As Integer

        'Objective: Apply all move modifiers to the basic move chance. Don't forget pain suppression.
        Dim moveChance As Integer = 100
        ' A multiplier that starts at 1. Each enabled, inflicted movement-modifier effect
        ' subtracts its modifier, scaled by PainSuppressedMagnitude while PainSuppressedTime is
        ' above zero.
        Dim tempMoveModifier As Single = 1.0F

        For Each i In _Injuries
            For Each e In i.InjuryEffects
                If e.Enabled = True And e.Inflicted = True Then
                    If e.InjuryEffect = Injury.InjuryEffect.InjuryEffectTypes.MovementModifier Then
                        Dim m As Single = e.GetModifier()
                        ' Example: a modifier of 0.4 with a suppression magnitude of 0.5 subtracts
                        ' 0.2, which leaves 0.8.
                        If PainSuppressedTime > 0 Then m *= PainSuppressedMagnitude
                        tempMoveModifier -= m
                    End If
                End If
            Next
        Next

        ' Clamp is given 1.0 and 0.0 as bounds for the multiplier, so stacked injuries cannot push
        ' the chance below zero. Continuing the example, 100 * 0.8 gives 80.
        tempMoveModifier = HelperFunctions.Clamp(tempMoveModifier, 1.0, 0.0)
        ' moveChance is an Integer, so the product is converted back to a whole number when it is
        ' assigned.
        moveChance *= tempMoveModifier

        Return CInt(moveChance)

    End Function

    ''' <summary>
    ''' Deletes a survivor from the game.
    ''' </summary>
    ''' <param name="fullDelete"></param>
    ''' <remarks></remarks>
    Public Sub Delete(Optional ByVal fullDelete As Boolean = False)
        '   Prevent out of memory states
        If Me.TokenTextureName IsNot Nothing AndAlso Me.TokenTextureName.Length > 0 Then
            ' Texture cleanup runs whatever the value of fullDelete. Kill relies on this: it does
            ' its own list removal and then calls Delete with the default False. The token texture
            ' goes back to the pool only when its name is set and not empty.
            InterfaceManager.ReturnTokenTextureToPool(Me.TokenTextureName)
        End If
        ' Each texture is disposed and its field set to Nothing, so the survivor no longer refers
        ' to a disposed texture.
        DX9Renderer.DisposeOfTexture(GrayScaleTokenTexture)
        GrayScaleTokenTexture = Nothing
        DX9Renderer.DisposeOfTexture(RedScaleTokenTexture)
        RedScaleTokenTexture = Nothing

        DX9Renderer.DisposeOfTexture(Me.RenderedSurvivorPortrait)
        Me.RenderedSurvivorPortrait = Nothing
        DX9Renderer.DisposeOfTexture(Me.RenderedSurvivorPortraitGrayScale)
        Me.RenderedSurvivorPortraitGrayScale = Nothing
        DX9Renderer.DisposeOfTexture(Me.RenderedSurvivorPortraitSepia)
        Me.RenderedSurvivorPortraitSepia = Nothing

        ' The splat portrait lists are disposed entry by entry and then emptied. Kill copies entry
        ' 2 of the grayscale list before it calls Delete.
        For Each tex In Me.RenderedSurvivorSplatPortraits
            DX9Renderer.DisposeOfTexture(tex)
        Next
        Me.RenderedSurvivorSplatPortraits.Clear()
        For Each tex In Me.RenderedSurvivorSplatPortraitsTreated
            DX9Renderer.DisposeOfTexture(tex)
        Next
        Me.RenderedSurvivorSplatPortraitsTreated.Clear()
        For Each tex In Me.RenderedSurvivorSplatPortraitsGrayScale
            DX9Renderer.DisposeOfTexture(tex)
        Next
        Me.RenderedSurvivorSplatPortraitsGrayScale.Clear()
        For Each tex In Me.RenderedSurvivorSplatPortraitsSepia
            DX9Renderer.DisposeOfTexture(tex)
        Next
        Me.RenderedSurvivorSplatPortraitsSepia.Clear()

        ' Removal from the game runs only with fullDelete and only while the survivor is still in
        ' SurvivorManager.Survivors. After Kill has removed the survivor, this block is skipped.
        If fullDelete = True And SurvivorManager.Survivors.Contains(Me) = True Then

            SurvivorManager.Survivors.Remove(Me)

            'Remove any widget groups
            SyncLock InterfaceManager.GameWindow.SurvivorWidgetGroups
                InterfaceManager.GameWindow.SurvivorWidgetGroups.Remove(Me)
            End SyncLock

            'Remove all relationships
            Dim relations As New List(Of SurvivorManager.Relationship)

            ' Matching relationships are gathered first and removed in a second loop, because
            ' removing from Relationships while a For Each walks it would end the loop with an
            ' exception.
            For Each r In SurvivorManager.Relationships
                If r.FirstSurvivor Is Me Or r.SecondSurvivor Is Me Then relations.Add(r)
            Next

            For Each r In relations
                SurvivorManager.Relationships.Remove(r)
            Next

            CancelMoveToLocation()
            StopPerformingIdleTask()

            'Remove from location and safearea/safearea_room/grid_square
            Dim location As LocationManager.Location = Nothing
            Dim found As Boolean = False

            ' The survivor is looked for in a room of a location first, then in the location
            ' itself, then in a move group. found stops the search at the first room that holds
            ' the survivor.
            For Each l In LocationManager.Locations

                If l.Survivors.Contains(Me) Then

                    location = l
                    l.Survivors.Remove(Me)
                    Me.BackupLocation = -1
                    Me.RefreshLocationCache()

                    'remove from active tasks + room
                    For Each t In l.ActiveTasks
                        If t.AssignedSurvivors.Contains(Me) Then
                            t.AssignedSurvivors.Remove(Me)
                        End If
                    Next

                    For Each roo In l.Rooms
                        If roo.Survivors.Contains(Me) Then
                            roo.Survivors.Remove(Me)

                            ' Carried items go to the room and are made obvious, and
                            ' RemoveTaskItem drops their task links first. ToList takes a snapshot
                            ' because Items changes inside the loop.
                            For Each i In Me.Items.ToList
                                Me.Items.RemoveTaskItem(i)
                                roo.Items.Add(i)
                                i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                            Next

                            Me.Items.Clear()

                            found = True

                            Exit For

                        End If
                    Next

                End If

                If found = True Then Exit For

            Next

            'if not found, handle transfer to cache room.
            If found = False And location IsNot Nothing Then

                ' Reached when the survivor was in a location but in none of its rooms. The items
                ' then drop at the location itself through AddItem.
                For Each i In Me.Items.ToList
                    Me.Items.RemoveTaskItem(i)
                    location.AddItem(i)
                    i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                Next

                Me.Items.Clear()
                found = True

            End If

            If found = False Then

                Dim group As SurvivorManager.SurvivorGroup = Nothing

                ' A survivor found in no location is looked for in the travelling move groups and
                ' taken out of the first group that contains it.
                For Each g In SurvivorManager.SurvivorMoveGroups
                    If g.Survivors.Contains(Me) Then
                        g.Survivors.Remove(Me)
                        group = g
                        Exit For
                    End If
                Next

            End If

            ' Every grid square is cleared of the survivor, whichever branch above ran.
            For x = 0 To MapManager.GameMap.GridInformation.GetUpperBound(0)
                For y = 0 To MapManager.GameMap.GridInformation.GetUpperBound(1)

                    MapManager.GameMap.GridInformation(x, y).Survivors.Remove(Me)

                Next
            Next

            ' Photo widgets are consolidated only while some survivors remain.
            If SurvivorManager.Survivors.Count > 0 Then
                InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Undoes a death that Kill recorded in simulation mode, and also clears the infection.
    ''' </summary>
    Public Sub ClearSimulatedDeath()
        _simDead = False
        RemoveInfection()
    End Sub

    ''' <summary>
    ''' Kills the survivor.
    ''' </summary>
    ''' <param name="causeOfDeathString"></param>
    ''' <remarks></remarks>
    Public Sub Kill(ByVal causeOfDeathString As String)
        ' Text-only overload. With cause None, the switch below generates no diary text, but the
        ' string still goes into the daily summary.
        Kill(DeathCauses.None, Nothing, causeOfDeathString)
    End Sub

    Public Sub Kill(Optional cause As DeathCauses = DeathCauses.None, Optional ByVal deathObject As Object = Nothing, Optional ByVal causeOfDeathString As String = "")

        ' In impromptu battle simulation only _simDead is set. Lists, items and textures are left
        ' untouched, so ClearSimulatedDeath can reverse the death.
        If BattleManager.ImpromptuBattleSimulationMode = True Then

            _simDead = True
            Return

        Else

            ' Outside simulation mode, a simulated survivor is not killed at all.
            If Me.Simulated = True Then Return

            'create a string for the daily summary
            If Not String.IsNullOrEmpty(causeOfDeathString) Then

                If BattleManager.ImpromptuBattleSimulationMode = False Then
                    ' Loyalty defaults to "5" when there is at most one survivor. Otherwise it is
                    ' the average relationship score with two decimals, for example "3.25".
                    Dim loyalty = "5"
                    If GameState.Survivors.AllSurvivors.Count > 1 Then
                        Dim l = GameState.Survivors.AllSurvivors.GetAverageRelationshipScore
                        loyalty = l.ToString("0.00")
                    End If

                    ' The elapsed game time since StartDate is measured in hours and rounded to a
                    ' whole number. The summary record then reads cause~~loyalty~~hours, for
                    ' example "Shot~~3.25~~52".
                    Dim daysSurvived = (GameState.Time.Now - GameManager.StartDate).TotalHours
                    Dim total = System.Math.Round(daysSurvived, 0).ToString

                    GameManager.SurvivorCausesOfDeath.Add(causeOfDeathString & "~~" & loyalty & "~~" & total)

                End If
            End If

            _dead = True
            RaiseSurvivorDeathEvent(Me)

            ' Both locations are captured before the survivor is detached, so the diary and
            ' reanimation steps use the location from before the death.
            Dim newlocation As LocationManager.Location = DestinationLocation
            Dim oldlocation As LocationManager.Location = Location


            InterfaceManager.AddBookBloodSplat()

            ' The detaching below runs only for a survivor still in SurvivorManager.Survivors, but
            ' Delete at the end runs either way.
            If SurvivorManager.Survivors.Contains(Me) = True Then

                'Remove from global list of survivors
                SurvivorManager.Survivors.Remove(Me)

                'Remove any widget groups
                SyncLock InterfaceManager.GameWindow.SurvivorWidgetGroups
                    InterfaceManager.GameWindow.SurvivorWidgetGroups.Remove(Me)
                End SyncLock

                'Remove all relationships
                Dim relations As New List(Of SurvivorManager.Relationship)

                For Each r In SurvivorManager.Relationships
                    If r.FirstSurvivor Is Me Or r.SecondSurvivor Is Me Then relations.Add(r)
                Next

                For Each r In relations
                    SurvivorManager.Relationships.Remove(r)
                Next

                CancelMoveToLocation()

                StopPerformingIdleTask()

                'Remove from location and safearea/safearea_room/grid_square
                Dim found As Boolean = False
                Dim tempLocation As LocationManager.Location = Nothing

                For Each l In LocationManager.Locations

                    If l.Survivors.Contains(Me) Then

                        tempLocation = l

                        ' Unlike in Delete, the survivor is also recorded in the DeadSurvivors
                        ' lists of its location and room, and a corpse is counted.
                        l.Survivors.Remove(Me)
                        Me.BackupLocation = -1
                        Me.RefreshLocationCache()

                        'add to dead survivors
                        l.DeadSurvivors.Add(Me)

                        'remove from active tasks + room
                        For Each t In l.ActiveTasks
                            If t.AssignedSurvivors.Contains(Me) Then
                                t.AssignedSurvivors.Remove(Me)
                            End If
                        Next

                        For Each roo In l.Rooms
                            If roo.Survivors.Contains(Me) Then
                                roo.Survivors.Remove(Me)
                                roo.DeadSurvivors.Add(Me)
                                roo.Corpses += 1

                                ' Here items go to the room without RemoveTaskItem, unlike in
                                ' Delete.
                                For Each i In Me.Items.ToList
                                    roo.Items.Add(i)
                                    i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                                Next

                                Me.Items.Clear()

                                found = True

                                Exit For

                            End If
                        Next

                    End If
                    If found = True Then Exit For

                Next

                'if not found, handle transfer to cache room.
                If found = False And tempLocation IsNot Nothing Then

                    ' No room matched, so the items fall at the location, and the corpse is
                    ' counted in the location's first room if it has any rooms.
                    For Each i In Me.Items.ToList
                        tempLocation.AddItem(i)
                        i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    Next

                    Me.Items.Clear()
                    found = True

                    'Add corpse
                    If tempLocation.Rooms.Count > 0 Then tempLocation.Rooms(0).Corpses += 1

                End If


                If found = False Then

                    Dim group As SurvivorManager.SurvivorGroup = Nothing

                    ' A survivor on the move is recorded as killed in its group. When the group is
                    ' in a town bit, the body and items are left there.
                    For Each g In SurvivorManager.SurvivorMoveGroups
                        If g.Survivors.Contains(Me) Then

                            g.Survivors.Remove(Me)
                            g.KilledSurvivors.Add(Me)

                            If g.CurrentTownBit IsNot Nothing Then

                                g.CurrentTownBit.DeadSurvivors.Add(Me)

                                For Each i In Me.Items.ToList
                                    g.CurrentTownBit.Items.Add(i)
                                    i.CurrentVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                                Next

                                Me.Items.Clear()

                            End If

                            group = g

                            Exit For

                        End If
                    Next
                End If

                For x = 0 To MapManager.GameMap.GridInformation.GetUpperBound(0)
                    For y = 0 To MapManager.GameMap.GridInformation.GetUpperBound(1)

                        MapManager.GameMap.GridInformation(x, y).Survivors.Remove(Me)

                    Next
                Next

                ' Marks that at least one survivor died this turn.
                EventsManager.SurvivorsDiedThisTurn = True

                'Create a diary entry
                Dim loc As LocationManager.Location = Nothing
                ' The diary uses the old location, or the destination when there was no old
                ' location.
                If oldlocation IsNot Nothing Then
                    loc = oldlocation
                Else
                    loc = newlocation
                End If


                If loc IsNot Nothing Then

                    ' Entry 2 of the grayscale splat portraits is copied because Delete at the end
                    ' disposes the original. The list must hold at least three entries at this
                    ' point.
                    Dim temp As DX9Renderer.TexturePlus = DX9Renderer.SlowCopyTexture(Me.RenderedSurvivorSplatPortraitsGrayScale(2))

                    ' The tag has the form "S:" followed by the first and last name.
                    Dim entry As New DiaryManager.PhotoDiaryEntry(temp, loc) With {.Tag = "S:" & Me.FirstName & " " & Me.LastName}
                    DiaryManager.AddEntry(entry)
                End If

                'Create a regular diary entry too
                If SuppressGeneratedSurvivorDeathMessages = False AndAlso BattleManager.SuppressBattleHandledDiaryEntries = False AndAlso loc IsNot Nothing Then

                    Dim text As String = ""
                    ' Causes None, ZombieAttack and Concussion leave text empty, and the static
                    ' entry is added with that empty text.
                    Select Case cause
                        Case DeathCauses.None

                        Case DeathCauses.Injuries
                            text = CreateDeathInjuryString()
                        Case DeathCauses.ZombieAttack

                        Case DeathCauses.Starvation
                            text = Me.Name & " starved to death."
                        Case DeathCauses.Concussion

                        Case DeathCauses.ZombieInfection
                            text = "A terrible fever has claimed " & Me.Name & "'s life."
                    End Select


                    Dim newEntry As New DiaryManager.StaticDiaryEntry(text, loc, DiaryManager.DiaryEntry.DiaryEntryPriorities.None)
                    DiaryManager.AddEntry(newEntry)

                End If


                'Check to see if the survivor should infect any of the surrounding tiles, or reanimate here
                If Not oldlocation Is Nothing And Not Me.ZombieInfectionProgression = ZombieInfectionLevels.None Then

                    ' Reanimation needs both an old location and some infection. Higher infection
                    ' gives a shorter delay, from 6 for VeryLow down to 1 for Fatal.
                    Select Case Me.ZombieInfectionProgression
                        Case ZombieInfectionLevels.VeryLow
                            Me.ZombieTransformationDelay = 6
                        Case ZombieInfectionLevels.Low
                            Me.ZombieTransformationDelay = 5
                        Case ZombieInfectionLevels.Medium
                            Me.ZombieTransformationDelay = 4
                        Case ZombieInfectionLevels.High
                            Me.ZombieTransformationDelay = 3
                        Case ZombieInfectionLevels.VeryHigh
                            Me.ZombieTransformationDelay = 2
                        Case ZombieInfectionLevels.Fatal
                            Me.ZombieTransformationDelay = 1
                    End Select


                    ' Example: Medium gives 4, which becomes 240 after scaling.
                    Me.ZombieTransformationDelay *= 60 'sixty frames per second

                    ' A DeadSurvivor record carries the name, delay and location into
                    ' SurvivorManager.DeadSurvivors, while the Survivor object itself only has its
                    ' textures freed by Delete below.
                    Dim ds As New DeadSurvivor
                    ds.Name = Me.Name
                    ds.ReanimationDelay = Me.ZombieTransformationDelay
                    ds.AtLocation = oldlocation

                    SurvivorManager.DeadSurvivors.Add(ds)

                End If

                If SurvivorManager.Survivors.Count > 0 Then
                    InterfaceManager.GameWindow.ConsolidateSurvivorPhotoWidgets()
                End If

            End If

            ' fullDelete is False here, so this call only frees textures; the list removal was
            ' already done above.
            Me.Delete()

        End If

    End Sub

    ''' <summary>
    ''' Builds the death text from the injuries. One entry per distinct injury name goes into a
    ''' score collection set to descending order and into a dictionary from name to injury. Entry 0
    ''' of the collection is used unless killingBlow is passed, which takes its place.
    ''' </summary>
    Private Function CreateDeathInjuryString(Optional ByVal killingBlow As Injury = Nothing) As String

        'create a score collection with <text, magnitude>
        Dim injurList As New GameManager.Collections.ScoreCollection(Of String)
        injurList.SortMode = GameManager.Collections.SortModes.Descending

        Dim injurDict As New Dictionary(Of String, SurvivorManager.Injury)

        For Each injur In Me.Injuries

            If injurList.Contains(injur.Name) = False Then

                Dim mag As Single = 0.0F

                For Each i In Me.Injuries
                    mag += CInt(i.InjuryMagnitude)
                Next

                injurList.Add(injur.Name, mag)
                injurDict.Add(injur.Name, injur)

            End If

        Next injur

        'create the string

        Dim ret As String = ""
        Dim para As Injury = Nothing

        If injurList.Count > 0 Then
            para = injurDict(injurList(0))
        End If

        If Not killingBlow Is Nothing Then
            para = killingBlow
        End If


        ' Names are matched as lowercase substrings in a fixed order, so a name containing both
        ' "gunshot" and "broken" gives the gunshot text. A "broken" injury that is neither arm nor
        ' leg, or any unmatched name, returns an empty string. " died." is used only when there
        ' are no injuries and no killing blow.
        If para IsNot Nothing Then
            Dim injurName As String = para.Name.ToLower
            If injurName.Contains("gunshot") Then
                ret = Me.Name & " was shot to death."
            ElseIf injurName.Contains("laceration") Then
                ret = Me.Name & " bled out."
            ElseIf injurName.Contains("contusion") Then
                ret = Me.Name & " died from horrific internal injuries."
            ElseIf injurName.Contains("concussion") Then
                ret = Me.Name & " took a blow to the head and fell unconscious. " & Me.HeShe & " never woke up."
            ElseIf injurName.Contains("broken") Then
                If injurName.Contains("arm") Then
                    ret = Me.Name & "'s broken arm was too much. " & Me.HeShe & " died from the injury."
                ElseIf injurName.Contains("leg") Then
                    ret = Me.Name & " fought against the odds, but succumbed to the pain of " & Me.HisHer & " broken leg and perished."
                End If
            End If
        Else

            ret = Me.Name & " died."

        End If


        Return ret

    End Function

    ''' <summary>
    ''' A survivor will stop the current idle task, and begin performing this particular survivor task.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <remarks></remarks>
    Public Sub StartPerformingIdleTask(ByVal t As TaskManager.Task)
        'Returns if survivor has no location.
        'Stop any previous idle task, and join the matching active task at the survivor's location if there is one.
        Dim loc As LocationManager.Location = Me.Location
        If loc Is Nothing Then Return

        If Me.PerformingIdleTask IsNot Nothing Then Me.StopPerformingIdleTask()

        ' Tasks are matched by Name, so the survivor joins an existing task of the same name
        ' instead of creating a second one. The first match wins.
        For Each ac In loc.ActiveTasks
            If t.Name = ac.Name Then
                ac.AssignedSurvivors.Add(Me)
                Me.PerformingIdleTask = ac
                Exit For
            End If
        Next
        'Create a new task and add it to the active tasks list at the survivor's location
        If Me.PerformingIdleTask Is Nothing Then
            ' The clone is tied to this location and becomes the active task; the passed task
            ' itself is not added to the location.
            Dim newtask = t.Clone
            newtask.Location = loc
            newtask.AssignedSurvivors.Add(Me)
            Me.PerformingIdleTask = newtask
            loc.ActiveTasks.Add(newtask)
        End If

    End Sub

#End Region

    End Class

End Class
