' Implements what a single survivor does in play: leaving idle tasks and queuing impromptu moves,
' stamina drain, prejudice checks, a per-task store of named values, picking tools from a
' location, infection progression, injuries, treatment, death rolls and eating. Inflict and
' InflictNoReport clone the incoming injury, may swap it for Lacerations, prune the injuries it
' negates and add it; only Inflict then rolls for death and queues a near-death message. Treat
' picks an injury and passes it to TreatInjury. TreatInjury also sets the infection and pain
' suppression fields that AdvanceInfection and GetAllModifiersOfTypeFromInjuries later read.
Imports System.Reflection

Partial Public Class SurvivorManager

    Partial Public Class Survivor
        Inherits BattleManager.Entity

#Region "Functions"

        ''' <summary>
        ''' Detaches the survivor from its idle task. With a known location, the task is matched by
        ''' name in that location's ActiveTasks and is dropped once nobody is assigned to it.
        ''' Without a location, every location is searched and the survivor is removed from the
        ''' first task that lists it, leaving an empty task in place.
        ''' </summary>
        Public Overloads Sub StopPerformingIdleTask()

            Dim l As LocationManager.Location = Me.Location

            If l IsNot Nothing Then

                If PerformingIdleTask IsNot Nothing Then

                    ' The Remove on ActiveTasks is followed at once by Exit For, so the
                    ' enumeration never continues after the collection has changed.
                    For Each t In l.ActiveTasks
                        If t.Name = PerformingIdleTask.Name Then
                            t.AssignedSurvivors.Remove(Me)
                            Me.PerformingIdleTask = Nothing
                            If t.AssignedSurvivors.Count = 0 Then l.ActiveTasks.Remove(t)
                            Exit For
                        End If
                    Next

                    ' PerformingIdleTask is still set here only when no active task matched its
                    ' name; rest tasks and other tasks get different log messages, and both are
                    ' cleared.
                    If PerformingIdleTask IsNot Nothing Then
                        If PerformingIdleTask.IsRestTask = True Then
                            DebugManager.Log.Write("Assert: Rest idle task was handled.")
                            PerformingIdleTask = Nothing
                        Else
                            DebugManager.Log.Write("Assert: Idle task was never assigned as active, something is wrong?")
                            PerformingIdleTask = Nothing
                        End If
                    End If

                End If

            Else

                Dim handled As Boolean = False

                For Each loc As LocationManager.Location In LocationManager.Locations
                    For Each t In loc.ActiveTasks
                        If t.AssignedSurvivors.Contains(Me) Then
                            t.AssignedSurvivors.Remove(Me)
                            handled = True
                            Exit For
                        End If
                    Next
                    If handled = True Then Exit For
                Next

            End If

            ' Covers the no-location branch, which never clears the field itself.
            PerformingIdleTask = Nothing

        End Sub

        ''' <summary>
        ''' Takes one act of exertion from Stamina and returns True when Stamina reaches zero, so
        ''' the caller can make the survivor fall unconscious. The base cost rises by 0.15 per level
        ''' from Tiny to Extreme, and low Hunger adds a surcharge. For example, Moderate at Hunger
        ''' 20 takes 0.45 + 0.1 = 0.55, so Stamina 0.5 clamps to 0 and the method returns True.
        ''' </summary>
        Public Function Exhaust(exertionLevel As ExertionLevels) As Boolean

            Dim deduct As Single = 0.0F

            Select Case exertionLevel
                Case ExertionLevels.None
                    'pass
                Case ExertionLevels.Tiny
                    deduct = 0.15
                Case ExertionLevels.Small
                    deduct = 0.3
                Case ExertionLevels.Moderate
                    deduct = 0.45
                Case ExertionLevels.Large
                    deduct = 0.6
                Case ExertionLevels.Extreme
                    deduct = 0.75
            End Select

            ' The bands are tested in order: Hunger 15 or below adds 0.05, and only values from 16
            ' to 30 add 0.1.
            If Me.Hunger <= 15 Then

                deduct += 0.05

            ElseIf Me.Hunger <= 30 Then

                deduct += 0.1

            End If

            ' Because Math.Max stops Stamina at 0, any overshoot lands exactly on 0.0, and the
            ' equality test below relies on that.
            Me.Stamina = Math.Max(0.0, Me.Stamina - deduct)

            If Me.Stamina = 0.0 Then
                Return True 'Call for a natural-causes unconsciousness as stamina is 0
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Lists the target's traits that this survivor is prejudiced against, each as the text
        ''' matched against _Prejudices. Each of the six traits adds at most one entry, and an empty
        ''' list means no prejudice applies.
        ''' </summary>
        Public Function GetPrejudices(target As Survivor) As List(Of String)

            Dim l As New List(Of String)

            If IsPrejudiceAgainst(target.Gender) Then l.Add(target.Gender.ToString)
            If IsPrejudiceAgainst(target.SexualOrientation) Then l.Add(target.SexualOrientation.ToString)
            If IsPrejudiceAgainst(target.Education) Then l.Add(target.Education.ToString)
            If IsPrejudiceAgainst(target.Wealth) Then l.Add(target.Wealth.ToString)
            If IsPrejudiceAgainst(target.Ancestry) Then l.Add(target.Ancestry.ToString)
            ' Age is added as AgeToPrejudice's mapped value rather than the raw age.
            If IsPrejudiceAgainst(target.Age) Then l.Add(AgeToPrejudice(target.Age))

            Return l

        End Function

        Public Function GetPrejudicesCount(target As Survivor) As Integer
            Return GetPrejudices(target).Count
        End Function

        ''' <summary>
        ''' Every IsPrejudiceAgainst overload ends here, so a match needs _Prejudices to hold
        ''' exactly the text that the enum's ToString produces.
        ''' </summary>
        Private Function _internalPrejudiceChecker(p As String) As Boolean

            Return _Prejudices.Contains(p)

        End Function

        Public Function IsPrejudiceAgainst(p As Gender) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        Public Function IsPrejudiceAgainst(p As SexualOrientations) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        Public Function IsPrejudiceAgainst(p As WealthLevels) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        Public Function IsPrejudiceAgainst(p As EducationLevels) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        Public Function IsPrejudiceAgainst(p As Ancestries) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        Public Function IsPrejudiceAgainst(p As Ages) As Boolean
            Return _internalPrejudiceChecker(p.ToString)
        End Function

        ''' <summary>
        ''' A numeric age is first mapped through AgeToPrejudice; a mapped value of "-1" returns
        ''' False without any lookup.
        ''' </summary>
        Public Function IsPrejudiceAgainst(p As Integer) As Boolean

            'numeric age prejudice
            Dim a = SurvivorManager.AgeToPrejudice(p).ToString

            If a = "-1" Then
                Return False
            Else
                Return _internalPrejudiceChecker(a)
            End If

        End Function

        ''' <summary>
        ''' Reads a named value kept for one task, creating the task's dictionary and the entry on
        ''' first use. The seed is stored, so later reads return it. For a value type such as
        ''' Integer, Is Nothing is False, so 0 is stored. For a reference type with no default
        ''' given, Activator builds a new T, so a List comes back empty and can be filled in place.
        ''' </summary>
        Public Function GetCustomTaskValue(Of T)(task As TaskManager.Task, valueName As String, Optional defaultValue As T = Nothing) As T

            If _taskValues.ContainsKey(task) = False Then _taskValues.Add(task, New Dictionary(Of String, Object))

            If _taskValues(task).ContainsKey(valueName) = False Then

                If defaultValue Is Nothing Then
                    defaultValue = Activator.CreateInstance(Of T)()
                End If

                _taskValues(task).Add(valueName, defaultValue)

            End If

            ' The stored Object is converted to T on the way out, so the type that
            ' SetCustomTaskValue stored under this name must convert to T.
            Return _taskValues(task)(valueName)

        End Function

        ''' <summary>
        ''' True only when both the task's dictionary and the named entry exist; unlike
        ''' GetCustomTaskValue, this never creates either one.
        ''' </summary>
        Public Function CustomTaskValueExists(task As TaskManager.Task, valueName As String) As Boolean

            If _taskValues.ContainsKey(task) AndAlso _taskValues(task).ContainsKey(valueName) Then
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Writes by removing and re-adding, which overwrites any existing value. Entries are keyed
        ''' by the task object itself.
        ''' </summary>
        Public Sub SetCustomTaskValue(task As TaskManager.Task, valueName As String, value As Object)

            If _taskValues.ContainsKey(task) Then
                If _taskValues(task).ContainsKey(valueName) Then _taskValues(task).Remove(valueName)
            Else
                _taskValues.Add(task, New Dictionary(Of String, Object))
            End If

            _taskValues(task).Add(valueName, value)

        End Sub

        ''' <summary>
        ''' Drops all of a task's values at once, so the next GetCustomTaskValue re-seeds each
        ''' default.
        ''' </summary>
        Public Sub ClearTemporaryTaskValues(task As TaskManager.Task)

            If _taskValues.ContainsKey(task) Then _taskValues.Remove(task)

        End Sub

        ''' <summary>
        ''' Scans GameState's location list instead of reading Me.Location and returns the first
        ''' location whose Survivors list contains this survivor, or Nothing.
        ''' </summary>
        Public Function GetCurrentSurvivorLocation() As LocationManager.Location

            For Each loc As LocationManager.Location In GameState.Locations.AllLocations
                If loc.Survivors.Contains(Me) Then
                    Return loc
                End If
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Passing an empty collection means no item is excluded.
        ''' </summary>
        Public Function AssignItemWithBestProperty(task As TaskManager.Task, itemType As ItemManager.Item.GameItemTypes, propertyName As String, Optional noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As Boolean

            Return AssignItemWithBestProperty(task, itemType, propertyName, New ItemManager.ItemCollection, noiseThreshold)

        End Function

        ''' <summary>
        ''' Wraps the single item to exclude in a collection so all three overloads share one
        ''' implementation.
        ''' </summary>
        Public Function AssignItemWithBestProperty(task As TaskManager.Task, itemType As ItemManager.Item.GameItemTypes, propertyName As String, excludeItem As ItemManager.Item, Optional noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As Boolean

            Dim ic As New ItemManager.ItemCollection

            ic.Add(excludeItem)

            Return AssignItemWithBestProperty(task, itemType, propertyName, ic, noiseThreshold)

        End Function

        ''' <summary>
        ''' Gives the survivor, as an item bound to task, the best visible item at the task's
        ''' location for propertyName. Candidates need a positive value for the property, must be
        ''' equippable and must be no louder than noiseThreshold. ItemManager makes the final choice
        ''' while honouring excludeItems. Returns False only when nothing was chosen, and True when
        ''' an item was assigned or is already held.
        ''' </summary>
        Public Function AssignItemWithBestProperty(task As TaskManager.Task, itemType As ItemManager.Item.GameItemTypes, propertyName As String, excludeItems As ItemManager.ItemCollection, Optional noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As Boolean

            Dim ic = task.Location.GetAllItems.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsWithPositiveProperty(itemType, propertyName)
            Dim ict As ItemManager.Item = Nothing

            ' Iterates over a ToList snapshot so that items can be removed from ic inside the
            ' loop.
            For Each _i In ic.ToList
                ' Loudness is compared by enum order, so with the default of VeryHigh only items
                ' louder than VeryHigh are dropped.
                If (_i.NoiseOnUse > noiseThreshold) Or _i.CannotBeEquipped Then
                    ic.Remove(_i)
                End If
            Next

            ict = ItemManager.GetItemForSurvivorWithBestPropertyValue(ic, Me, itemType, propertyName, excludeItems)

            ' Before the new tool is handed over, ItemManager's removal routine runs against the
            ' survivor's own items for the same property. The item then leaves the location.
            If ict IsNot Nothing And Me.Items.Contains(ict) = False Then

                ItemManager.RemoveItemsFromSurvivorWithBestPropertyValue(Me, itemType, propertyName, excludeItems)
                ic.Remove(ict)
                Me.Items.AddTaskItem(ict, task)
                task.Location.RemoveItem(ict)

            ElseIf Me.Items.Contains(ict) Then

                DebugManager.Log.Write(Me.Name & " already has the tool with best """ & propertyName & """.")

            ElseIf ict Is Nothing Or ic.Count = 0 Then

                DebugManager.Log.Write(Me.Name & " received nothing.")
                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Uses reflection to sum the property named propertyName across every carried item's
        ''' property object for itemType. Only Int32 values and VariableInteger values (through
        ''' CInt) count; a missing property or any other type adds 0. For example, two items with
        ''' values 3 and 2 give 5.
        ''' </summary>
        Public Function GetTotalItemBonusesForProperty(itemType As ItemManager.Item.GameItemTypes, propertyName As String) As Integer

            Dim total As Integer = 0

            For Each item In _Items

                Dim ip = item.GetProperty(itemType)

                If ip IsNot Nothing Then

                    Dim p As PropertyInfo = ip.GetType.GetProperty(propertyName)

                    If p IsNot Nothing Then

                        Dim bonus As Integer = 0

                        Select Case p.PropertyType.Name
                            Case "VariableInteger"
                                Dim i As ItemManager.VariableInteger = p.GetValue(ip, Nothing)
                                bonus = CInt(i)
                            Case "Int32"
                                bonus = p.GetValue(ip, Nothing)
                        End Select

                        total += bonus

                    End If

                End If

            Next

            Return total

        End Function

        ''' <summary>
        ''' Advances the infection by one step and returns True only when total progression exceeds
        ''' 100 and Infect() succeeds; AndAlso means Infect is called only past 100. While
        ''' suppression time remains, each call uses one unit of it and adds 0.5, or 0.05 with
        ''' boosted immunity, which ends once the time reaches 0. Otherwise the level sets the
        ''' amount, from 1 up to 5.
        ''' </summary>
        Public Function AdvanceInfection() As Boolean

            'if survivor is immune, do not advance the infection (for breaching)

            If ImmuneToInfection = True Then Return False

            ' Immunity and impromptu battle simulation both return before Infect can be reached.
            If BattleManager.ImpromptuBattleSimulationMode = True Then Return False

            If ZombieInfectionProgression <> ZombieInfectionLevels.None Then

                Dim amount As Single = 0.0F

                If ZombieInfectionSuppressedTime > 0 Then

                    ZombieInfectionSuppressedTime = Math.Max(0, ZombieInfectionSuppressedTime - 1)

                    Select Case ZombieInfectionBoostedImmunity

                        Case False
                            amount = 0.5F

                        Case True
                            amount = 0.05F

                    End Select

                    If ZombieInfectionSuppressedTime = 0 Then ZombieInfectionBoostedImmunity = False

                Else

                    ' For example, with Medium (2.0) and Grit 4, the step becomes 2 - 2 × 0.5 ×
                    ' 0.4 = 1.6. At Grit 20 or more the step would be 0 or less, and Math.Max
                    ' keeps progression from falling.
                    Select Case ZombieInfectionProgression
                        Case ZombieInfectionLevels.VeryLow, ZombieInfectionLevels.Low
                            amount = 1.0F
                        Case ZombieInfectionLevels.Medium
                            amount = 2.0F
                        Case ZombieInfectionLevels.High
                            amount = 3.0F
                        Case ZombieInfectionLevels.VeryHigh
                            amount = 4.0F
                        Case ZombieInfectionLevels.Fatal
                            amount = 5.0F
                    End Select

                End If

                'Reduce the progression by 5% for each point of Grit. 10 points would therefore halve the spread.
                amount -= ((amount * 0.5F) * (Me.Statistics.Grit.Full / 10.0F))

                'And increase the progression value appropriately
                _internalZombieInfectionProgression += Math.Max(0, amount)

            End If

            Return _internalZombieInfectionProgression > 100 AndAlso Infect()

        End Function

        ''' <summary>
        ''' Performs the same injury steps as Inflict but adds no blood splat, no death roll and no
        ''' near-death message. Nothing is returned.
        ''' </summary>
        Public Sub InflictNoReport(sourceInjury As Injury)

            If DebugManager.GeneralDebugOptions.DisableInjuries = True Then Exit Sub

            'Note: This clone is only made so that the inflicted injury's treated/duration props aren't modified.
            'The original injury (even itself) must stay the same for its effects to be reset as it does its work.
            'Making a copy shouldn't be resource intensive (Unreal Engine has been doing it for ages).
            Dim newInjury = sourceInjury.Clone

            '1)
            'Does the survivor currently have an injury that negates this one?
            For Each e In Me.Injuries

                ' Only the first injury that negates the incoming one triggers the swap to
                ' Lacerations.
                If e.NegatesInjuries.Contains(newInjury.Name) = True Then

                    'Take this one's place.
                    newInjury = SurvivorManager.InjuryDatabase("Lacerations").Clone

                    '2) Add as many lacerations as the magnitude of the incoming status effect
                    If Convert.ToInt32(sourceInjury.InjuryMagnitude) > 1 Then
                        ' A magnitude n above 1 adds n - 1 extra laceration copies beside the main
                        ' one. For example, magnitude 3 gives three lacerations in total.
                        For i As Integer = 1 To Convert.ToInt32(sourceInjury.InjuryMagnitude) - 1
                            Dim _inj = newInjury.Clone
                            _inj.AfflictionDate = GameState.Time.Now
                            Me.Injuries.Add(_inj)
                        Next
                    End If

                    sourceInjury = newInjury

                    Exit For
                End If

            Next

            newInjury.AfflictionDate = GameState.Time.Now

            Dim sameTypeInjury As Injury = Nothing

            ' The lookup runs before the new injury is added, so sameTypeInjury is always an
            ' earlier instance with the same name, compared without regard to case.
            If newInjury.Unique = True Then

                For Each following In _Injuries
                    If following.Name.ToLower = newInjury.Name.ToLower Then
                        sameTypeInjury = following
                        Exit For
                    End If
                Next

            End If

            If newInjury.NegatesInjuries.Count > 0 Then
                ' ToArray takes a snapshot so negated injuries can be removed during the loop.
                For Each injury In Me.Injuries.ToArray
                    If newInjury.NegatesInjuries.Contains(injury.Name) = True Then
                        Me.Injuries.Remove(injury)
                    End If
                Next
            End If

            ' The new injury goes in first, and the older unique copy is removed below, so a
            ' unique injury replaces its predecessor instead of stacking.
            _Injuries.Add(newInjury)

            ' A dead survivor keeps the injury on record, but no duplicate is pruned and no effect
            ' is applied.
            If Me.Dead = False Then

                If sameTypeInjury IsNot Nothing Then
                    _Injuries.Remove(sameTypeInjury)
                Else
                    ' This also matches the injury just added, so re-inflicting a non-unique
                    ' injury marks every copy of it untreated.
                    For Each daInj In Me.Injuries
                        If daInj.Name.ToLower = newInjury.Name.ToLower Then
                            daInj.Treated = False
                        End If
                    Next
                End If

                newInjury.ApplyEffects(Me)

            End If

        End Sub

        ''' <summary>
        ''' Adds an injury, rolls for death and returns whether the survivor is now dead. The steps
        ''' run in order: swap to Lacerations if an existing injury negates the new one, remove the
        ''' injuries it negates, add it, roll for death, and then, if the survivor is still alive,
        ''' prune or un-treat copies and apply its effects. With injuries disabled it only reports
        ''' the current Dead state.
        ''' </summary>
        Public Function Inflict(sourceInjury As Injury, Optional fromZombie As Boolean = False, Optional causeOfDeath As String = "") As Boolean

            If DebugManager.GeneralDebugOptions.DisableInjuries = True Then Return Me.Dead

            ' Only non-NPC survivors trigger the splat.
            If Me.IsNPC = False Then InterfaceManager.AddBookBloodSplat()

            'Note: This clone is only made so that the inflicted injury's treated/duration props aren't modified.
            'The original injury (even itself) must stay the same for its effects to be reset as it does its work.
            'Making a copy shouldn't be resource intensive (Unreal Engine has been doing it for ages).
            Dim newInjury = sourceInjury.Clone

            '1)
            'Does the survivor currently have an injury that negates this one?
            For Each e In Me.Injuries

                If e.NegatesInjuries.Contains(newInjury.Name) = True Then

                    'Take this one's place.
                    newInjury = SurvivorManager.InjuryDatabase("Lacerations").Clone

                    '2) Add as many lacerations as the magnitude of the incoming status effect
                    If Convert.ToInt32(sourceInjury.InjuryMagnitude) > 1 Then
                        ' Extra lacerations are stamped with the current time and added directly,
                        ' bypassing unique and negation handling.
                        For i As Integer = 1 To Convert.ToInt32(sourceInjury.InjuryMagnitude) - 1
                            Dim _inj = newInjury.Clone
                            _inj.AfflictionDate = GameState.Time.Now
                            Me.Injuries.Add(_inj)
                        Next
                    End If

                    sourceInjury = newInjury

                    Exit For
                End If

            Next

            newInjury.AfflictionDate = GameState.Time.Now

            Dim sameTypeInjury As Injury = Nothing

            ' Runs before the new injury is added, as in InflictNoReport, so any match is an
            ' earlier copy.
            If newInjury.Unique = True Then

                For Each following In _Injuries
                    If following.Name.ToLower = newInjury.Name.ToLower Then
                        sameTypeInjury = following
                        Exit For
                    End If
                Next

            End If

            If newInjury.NegatesInjuries.Count > 0 Then
                For Each injury In Me.Injuries.ToArray
                    If newInjury.NegatesInjuries.Contains(injury.Name) = True Then
                        Me.Injuries.Remove(injury)
                    End If
                Next
            End If

            _Injuries.Add(newInjury)

            'Must always occur in order to apply to the non-combatant entities on the field
            Me.DoDeathRoll(DeathCauses.Injuries, newInjury, causeOfDeath)

            ' Past this point the death roll has already run, so effects are applied only to
            ' survivors who lived through it.
            If Me.Dead = False Then

                If sameTypeInjury IsNot Nothing Then
                    _Injuries.Remove(sameTypeInjury)
                Else
                    For Each daInj In Me.Injuries
                        If daInj.Name.ToLower = newInjury.Name.ToLower Then
                            daInj.Treated = False
                        End If
                    Next
                End If

                newInjury.ApplyEffects(Me)

                ' Uses the same threshold of 7 that makes DoDeathRoll roll at all.
                ' DeathRollStateReported is set only here, so the message is queued once while the
                ' flag stays True.
                If ExtentOfInjuries >= 7 And Me.DeathRollStateReported = False Then

                    Me.DeathRollStateReported = True
                    Dim n As String = ""

                    ' Next(0, 3) returns 0, 1 or 2, so every result has a matching message.
                    Select Case Core.RND.Next(0, 3)

                        Case 0
                            n = FirstName & "'s injuries are severe. " & HeShe() & " will be lucky to survive another blow. "
                        Case 1
                            n = FirstName & " is clinging to life. " & HisHer() & " chances for survival are slim. "
                        Case 2
                            n = FirstName & " is near death. Even the most minor of injuries could kill " & HimHer.ToLower & ". "
                    End Select

                    ' If a message is already queued for this survivor, it is kept and the new one
                    ' is dropped.
                    If DeathRollSurvivorStrings.ContainsKey(Me) = False Then DeathRollSurvivorStrings.Add(Me, n)

                End If

            End If

            Return Me.Dead

        End Function

        ''' <summary>
        ''' Copies the injuries, only untreated ones by default, and sorts them with Injury's own
        ''' comparison, so that comparer decides the order. If nothing qualifies, the list is empty.
        ''' </summary>
        Public Function GetInjuriesOrderedByMagnitude(Optional untreatedOnly As Boolean = True) As List(Of Injury)

            Dim l As New List(Of Injury)

            For Each i In _Injuries
                If untreatedOnly = False Or (untreatedOnly = True And i.Treated = False) Then l.Add(i)
            Next

            l.Sort()

            Return l

        End Function

        ''' <summary>
        ''' Keeps the sorted injuries whose names, compared without regard to case, appear in the
        ''' item's TreatsInjuries. The outer loop follows TreatsInjuries, so results are grouped by
        ''' the item's list order, and magnitude order holds only within each name. The item must
        ''' carry Medicine properties.
        ''' </summary>
        Public Function GetInjuriesTreatableByItemOrderedByMagnitude(item As ItemManager.Item, Optional untreatedOnly As Boolean = True) As List(Of Injury)

            Dim wholeList = GetInjuriesOrderedByMagnitude(untreatedOnly)

            Dim ml As New List(Of Injury)
            Dim p As ItemManager.Item.MedicineProperties = item.GetProperty(ItemManager.Item.GameItemTypes.Medicine)

            For Each treatable In p.TreatsInjuries
                For Each s In wholeList
                    If s.Name.ToLower = treatable.ToLower Then ml.Add(s)
                Next
            Next

            Return ml

        End Function

        ''' <summary>
        ''' Returns Nothing in every case. An item without Medicine properties is left untouched. A
        ''' medicine with no matching injury still goes to TreatInjury with Nothing, so its
        ''' infection and pain effects apply and the item is consumed.
        ''' </summary>
        Public Function Treat(item As ItemManager.Item) As Injury

            'This provides an AI way to treat injuries. We are the AI, we can cheat, etc...

            If item.Properties.ContainsKey(ItemManager.Item.GameItemTypes.Medicine) = True Then

                Dim treatables As List(Of Injury) = GetInjuriesTreatableByItemOrderedByMagnitude(item)

                If treatables.Count > 0 Then
                    ' The first entry is the first treatable injury in the item's own
                    ' TreatsInjuries order.
                    TreatInjury(item, treatables(0))
                Else
                    TreatInjury(item, Nothing)
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Applies a medicine's effects, treats the injury if one is given and consumes the item.
        ''' Suppression keeps the longer of the current and the new duration. Once boosted immunity
        ''' is on, a weaker medicine cannot turn it off; only AdvanceInfection clears it when
        ''' suppression runs out.
        ''' </summary>
        Public Sub TreatInjury(item As ItemManager.Item, inj As Injury)

            If item.Properties.ContainsKey(ItemManager.Item.GameItemTypes.Medicine) = True Then

                Dim p As ItemManager.Item.MedicineProperties = CType(item.GetProperty(ItemManager.Item.GameItemTypes.Medicine), ItemManager.Item.MedicineProperties)

                'Reset zombie infection duration

                ZombieInfectionSuppressedTime = Math.Max(p.SuppressZombieInfectionDuration, ZombieInfectionSuppressedTime)
                If ZombieInfectionBoostedImmunity = False Then ZombieInfectionBoostedImmunity = p.BoostsZombieInfectionImmunity

                'Blocks pain for a period of time if not zero: this should be a longer block, but significantly less effective one than suppressing
                'infection outright with antiviral medicines.
                If p.SuppressPainDuration > 0 Then
                    PainSuppressedTime = Math.Max(p.SuppressPainDuration, PainSuppressedTime)
                    ' Min keeps the smaller magnitude. GetAllModifiersOfTypeFromInjuries
                    ' multiplies each penalty by this value, so smaller means stronger relief; for
                    ' example, 0.4 shrinks a 0.5 penalty to 0.2.
                    PainSuppressedMagnitude = Math.Min(p.SuppressPainMagnitude, PainSuppressedMagnitude)
                End If

                If inj IsNot Nothing Then

                    'Check if these are painkillers being used to treat contusions.
                    Dim provideContusionsException As Boolean = False
                    ' The names must match exactly, so the exception applies only to this item and
                    ' this injury.
                    If item.Name = "Packet of painkillers" And inj.Name = "Contusions" Then provideContusionsException = True

                    If p.DoesNotTreat = False Or provideContusionsException = True Then

                        For Each t In Me.Injuries
                            ' Every untreated copy with the same name is treated by a single item.
                            If t.Name = inj.Name And t.Treated = False Then
                                t.Treated = True
                                ' Duration is cut only on the first treatment.
                                ' ReducesInjuryDuration is a multiplier, so 0.5 halves the
                                ' remaining hours; the contusions case turns 10 hours into 3.
                                If t.FirstTreatmentConducted = False Then
                                    'Just use up 70% of the remaining first-aid time. Not particularly important, so no sense over-engineering the check.
                                    If provideContusionsException = True Then
                                        t.CurrentInjuryDurationInHours *= 0.3
                                    Else
                                        t.CurrentInjuryDurationInHours *= p.ReducesInjuryDuration
                                    End If
                                End If
                                t.FirstTreatmentConducted = True
                            End If
                        Next

                    End If

                End If

                ' The item is destroyed whenever it is a medicine, even when no injury was
                ' treated.
                item.Destroy()

            End If

        End Sub

        ''' <summary>
        ''' Marks injuries the same way TreatInjury does but with no item and no infection or pain
        ''' effects. durationReduction multiplies the duration only on the first treatment.
        ''' </summary>
        Public Sub MagicalTreatInjury(inj As Injury, durationReduction As Single)

            If inj IsNot Nothing Then

                For Each t In Me.Injuries
                    If t.Name = inj.Name And t.Treated = False Then
                        t.Treated = True
                        If t.FirstTreatmentConducted = False Then t.CurrentInjuryDurationInHours *= durationReduction
                        t.FirstTreatmentConducted = True
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Below an injury extent of 7 there is no roll. Otherwise the chance starts at 50 and
        ''' rises by 5 for each point above 7, then is cut by 25% × (Grit + Vigour) / 20. For
        ''' example, extent 9 with Grit 6 and Vigour 4 gives 60 × 0.875 = 52.5, stored in an Integer
        ''' as 52.
        ''' </summary>
        Public Function DoDeathRoll(Optional cause As DeathCauses = DeathCauses.None, Optional deathObject As Object = Nothing, Optional causeOfDeathString As String = "") As Boolean

            If Me.ExtentOfInjuries >= 7 Then
                Dim chance As Integer = 50 + ((Me.ExtentOfInjuries - 7) * 5)
                Dim multiplier As Single = (Me.Statistics.Grit.Full + Me.Statistics.Vigour.Full) / 20.0
                Dim reduced As Single = 0.25 * multiplier
                chance = chance * (1.0 - reduced)
                ' Next(1, 100) returns 1 to 99, so any chance of 99 or more always kills.
                Dim roll As Integer = Core.RND.Next(1, 100)
                If roll <= chance Then
                    Me.Kill(cause, deathObject, causeOfDeathString)
                End If
            End If

            ' The current dead state is returned even when no roll happened, so an already-dead
            ' survivor returns True.
            If _dead = True Then Return True

            Return False

        End Function

        ''' <summary>
        ''' Keys that start with "!" are temporary. They are collected first and then removed, so
        ''' CustomValues is not changed while it is being enumerated.
        ''' </summary>
        Public Sub ClearTemporaryCustomValues()

            'Get all custom values commencing with !
            Dim l As New List(Of String)

            For Each c In Me.CustomValues
                If c.Key.StartsWith("!") Then l.Add(c.Key)
            Next

            For Each s In l
                Me.CustomValues.Remove(s)
            Next

        End Sub

        ''' <summary>
        ''' Starts from 1.0 and subtracts each matching effect's modifier, scaled by
        ''' PainSuppressedMagnitude while pain is suppressed, then clamps the result between 0 and
        ''' 1. For example, effects of 0.2 and 0.3 give 0.5, and with a suppression magnitude of 0.5
        ''' they give 0.75.
        ''' </summary>
        Public Function GetAllModifiersOfTypeFromInjuries(effectType As Injury.InjuryEffect.InjuryEffectTypes) As Single

            Dim value As Single = 1.0F

            For Each inj In _Injuries
                For Each ieff In inj.InjuryEffects
                    If ieff.InjuryEffect = effectType Then
                        Dim m As Single = ieff.GetModifier
                        If Me.PainSuppressedTime > 0 Then m *= PainSuppressedMagnitude
                        value -= m
                    End If
                Next
            Next

            Return HelperFunctions.Clamp(value, 1.0, 0.0)

        End Function

        ''' <summary>
        ''' Records the destination and sets RepositionToken so the move happens during a later
        ''' turn, and ends any breaching state. A forced move also removes the survivor from the
        ''' first non-rest task at the old location, deleting that task if it becomes empty.
        ''' </summary>
        Public Sub MoveSurvivorToLocationDuringNextTurn(l As LocationManager.Location, Optional forced As Boolean = False)

            'NOTE: This is for impromptu moves ONLY.
            'Non-impromptu moves for the player happen thus:
            'Bard.DestinationLocation -> Bard.RepositionToken -> CharacterManager.HandleMovement
            Me.DestinationLocation = l
            Me.ForcedMove = forced
            Me.ForcedMoveQueued = forced

            Me.BreachingCombatMode = False
            Me.BreachingState = BreachingStates.None

            Dim oldLocation As LocationManager.Location = Me.Location

            ' Resting survivors keep their idle task; the forced branch below only touches
            ' non-rest tasks.
            If Me.IsResting = False Then Me.StopPerformingIdleTask()

            If forced = True Then

                'Dump non-rest tasks.
                For Each t In oldLocation.ActiveTasks

                    If t.IsRestTask = False Then
                        If t.AssignedSurvivors.Contains(Me) Then
                            t.AssignedSurvivors.Remove(Me)
                            If t.AssignedSurvivors.Count = 0 Then
                                oldLocation.ActiveTasks.Remove(t)
                            End If
                            ' Exit For follows the possible Remove on ActiveTasks, so enumeration
                            ' stops before the changed collection is read again.
                            Exit For
                        End If
                    End If

                Next

            End If

            Me.RepositionToken = True

        End Sub

        ''' <summary>
        ''' Only the destination is cleared; RepositionToken and the forced flags stay as they were.
        ''' </summary>
        Public Sub CancelMoveToLocation()
            Me.DestinationLocation = Nothing
        End Sub

        Public Function GetOccupationAsString() As String
            Return _Occupation.Name
        End Function

        ''' <summary>
        ''' Only items whose primary type is Food are eaten. A negative Hunger is first raised to 0,
        ''' nourishment is added up to a cap of 100, and the item is destroyed. For example, Hunger
        ''' 10 plus 25 gives 35, which lifts both Vigour penalties.
        ''' </summary>
        Public Sub Eat(foodItem As ItemManager.Item)

            If foodItem.PrimaryItemType = ItemManager.Item.GameItemTypes.Food Then

                Dim p As ItemManager.Item.FoodProperties = foodItem.GetProperty(ItemManager.Item.GameItemTypes.Food)

                If _Hunger < 0 Then _Hunger = 0.0
                _Hunger = Math.Min(100, _Hunger + p.NourishmentBonus)
                foodItem.Destroy()

                If Me.Hunger > 30 Then Me.Statistics.Vigour.RemoveModifier("Hungry")
                If Me.Hunger > 15 Then Me.Statistics.Vigour.RemoveModifier("Starving")

            End If

        End Sub

        ''' <summary>
        ''' Only the survivor's own items are searched; both location-related arguments are passed
        ''' as Nothing.
        ''' </summary>
        Public Function GetBestCarriedWeapon(Optional melee As Boolean = False, Optional ignoreAmmo As Boolean = False) As ItemManager.Item

            Return ItemManager.GetBestWeapon(_Items, Nothing, Nothing, Me, melee, ignoreAmmo)

        End Function

#End Region

    End Class

End Class
