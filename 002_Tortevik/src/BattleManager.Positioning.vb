Imports GameManager.Collections

Partial Public Class BattleManager


    Public Shared Function GetRoomsOfHarderAccessibility(ByVal accessLevel As LocationManager.Location.Room.RoomAccessibilities, ByVal l As LocationManager.Location) As List(Of LocationManager.Location.Room)
        Dim newList As New List(Of LocationManager.Location.Room)
        ' VeryHard has nothing above it, so the result is an empty list.
        If accessLevel = LocationManager.Location.Room.RoomAccessibilities.VeryHard Then Return newList

        'load all the rooms into a dictionary where key -> list ; key is accessibility; list is room of that accessibility
        Dim roomsByAccessibility As New Dictionary(Of LocationManager.Location.Room.RoomAccessibilities, List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryEasy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Easy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Moderate, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Hard, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryHard, New List(Of LocationManager.Location.Room))

        For Each r As LocationManager.Location.Room In l.Rooms
            ' A room whose accessibility is not one of the five keys throws here.
            roomsByAccessibility(r.Accessibility).Add(r)
        Next

        'find one above and get its key (accessibility)
        Dim access As LocationManager.Location.Room.RoomAccessibilities = CType(Math.Min(CInt(accessLevel) + 1, roomsByAccessibility.Count - 1), LocationManager.Location.Room.RoomAccessibilities)
        ' This steps upward one accessibility level at a time until it finds a level that has
        ' rooms or reaches the last level. Example: starting at Easy with Moderate and Hard empty,
        ' it lands on VeryHard. If VeryHard is empty too, the result is empty.
        While access <> roomsByAccessibility.Count - 1 AndAlso roomsByAccessibility(access).Count = 0
            access = CType(Math.Min(CInt(access) + 1, roomsByAccessibility.Count - 1), LocationManager.Location.Room.RoomAccessibilities)
        End While

        If roomsByAccessibility(access).Count > 0 Then newList.AddRange(roomsByAccessibility(access))

        Return newList
    End Function
    Public Shared Function GetRoomsOfEasierAccessibility(ByVal accessLevel As LocationManager.Location.Room.RoomAccessibilities, ByVal l As LocationManager.Location) As List(Of LocationManager.Location.Room)
        Dim newList As New List(Of LocationManager.Location.Room)
        ' VeryEasy has nothing below it, so the result is an empty list.
        If accessLevel = LocationManager.Location.Room.RoomAccessibilities.VeryEasy Then Return newList

        'load all the rooms into a dictionary where key -> list ; key is accessibility; list is room of that accessibility
        Dim roomsByAccessibility As New Dictionary(Of LocationManager.Location.Room.RoomAccessibilities, List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryEasy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Easy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Moderate, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Hard, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryHard, New List(Of LocationManager.Location.Room))

        For Each r As LocationManager.Location.Room In l.Rooms
            roomsByAccessibility(r.Accessibility).Add(r)
        Next

        'find one below and get its key (accessibility)
        Dim access As LocationManager.Location.Room.RoomAccessibilities = CType(Math.Max(CInt(accessLevel) - 1, 0), LocationManager.Location.Room.RoomAccessibilities)
        ' This mirrors the harder search. It stops at the first lower level that has rooms, or at
        ' VeryEasy, and returns empty if that level has no rooms either.
        While access <> LocationManager.Location.Room.RoomAccessibilities.VeryEasy AndAlso roomsByAccessibility(access).Count = 0
            access = CType(Math.Max(CInt(access) - 1, 0), LocationManager.Location.Room.RoomAccessibilities)
        End While

        If roomsByAccessibility(access).Count > 0 Then newList.AddRange(roomsByAccessibility(access))

        Return newList
    End Function
    Public Shared Function GetAccessibleRoomsForLocationFromAccessLevel(ByVal accessLevel As LocationManager.Location.Room.RoomAccessibilities, ByVal l As LocationManager.Location) As List(Of LocationManager.Location.Room)
        Dim newList As New List(Of LocationManager.Location.Room)

        'load all the rooms into a dictionary where key -> list ; key is accessibility; list is room of that accessibility
        Dim roomsByAccessibility As New Dictionary(Of LocationManager.Location.Room.RoomAccessibilities, List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryEasy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Easy, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Moderate, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.Hard, New List(Of LocationManager.Location.Room))
        roomsByAccessibility.Add(LocationManager.Location.Room.RoomAccessibilities.VeryHard, New List(Of LocationManager.Location.Room))

        For Each r As LocationManager.Location.Room In l.Rooms
            roomsByAccessibility(r.Accessibility).Add(r)
        Next

        'start with the rooms and find the first accessibility key where there actually exists rooms with that accessibility
        'and add all of them to the list. (get that accessibility way first)
        For a As Integer = CInt(accessLevel) To roomsByAccessibility.Count - 1
            If a = CInt(accessLevel) Then
                newList.AddRange(roomsByAccessibility(CType(a, LocationManager.Location.Room.RoomAccessibilities)))
            ElseIf roomsByAccessibility(CType(a, LocationManager.Location.Room.RoomAccessibilities)).Count > 0 Then
                newList.AddRange(roomsByAccessibility(CType(a, LocationManager.Location.Room.RoomAccessibilities)))
                Exit For
            End If
        Next

        'now, do the reverse to get the easier ones
        For a As Integer = CInt(accessLevel) To 0 Step -1
            If a <> CInt(accessLevel) Then
                If roomsByAccessibility(CType(a, LocationManager.Location.Room.RoomAccessibilities)).Count > 0 Then
                    newList.AddRange(roomsByAccessibility(CType(a, LocationManager.Location.Room.RoomAccessibilities)))
                    Exit For
                End If
            End If
        Next

        Return newList
    End Function


    Public Shared Function PositionSurvivorsWithinLocation(ByVal l As LocationManager.Location, ByVal result As BattleManager.BattleResult) As Boolean
        'positions survivors within the location based on certain criteria/factors
        Dim updateResult As Boolean = False

        'in the instance where there are already some survivors present in the location, this function
        'is most likely being called to determine what to do with the newly added survivor. However,
        'if there are no new survivors that have been added and there are survivors in the location's
        'rooms that are not part of the location itself, then proceed to sort them out and place them
        'along with the survivors within the rooms
        Dim preSortedSurvivorCount As Integer = 0
        For Each r As LocationManager.Location.Room In l.Rooms
            preSortedSurvivorCount += r.Survivors.Count
        Next
        If preSortedSurvivorCount > 0 Then updateResult = True
        ' Survivors are compared only by count. If the rooms already hold as many survivors as the
        ' location has, nothing is moved and the method returns True.
        If preSortedSurvivorCount > 0 AndAlso preSortedSurvivorCount <> l.Survivors.Count Then
            'first, remove all survivors present within the rooms from the pool of survivors
            'to be tested. Then, for each survivor in the temp collection, find a room
            'to stick them in (mainly the empty ones)
            Dim tempCollection As New SurvivorManager.SurvivorCollection
            tempCollection.AddRange(l.Survivors)
            For Each r As LocationManager.Location.Room In l.Rooms
                For Each s As SurvivorManager.Survivor In r.Survivors
                    If tempCollection.Contains(s) Then tempCollection.Remove(s)
                Next
            Next
            ' The loop runs over a snapshot from ToList, so removing placed survivors from
            ' tempCollection inside the loop is allowed.
            For Each s As SurvivorManager.Survivor In tempCollection.ToList
                'add s to... a room
                For Each r As LocationManager.Location.Room In l.Rooms
                    ' Unplaced survivors go into the first room in l.Rooms order that has space,
                    ' not into the best-ranked room.
                    If Not r.AtMaximumCapacity Then
                        r.Survivors.Add(s)
                        tempCollection.Remove(s)
                        Exit For
                    End If
                Next
                'if there is nomore to do
                If tempCollection.Count = 0 Then Exit For
            Next
            ' Anyone left over after every room is full is put into the first room regardless of
            ' its capacity.
            If tempCollection.Count > 0 Then l.Rooms(0).Survivors.AddRange(tempCollection)
            updateResult = True
        End If

        ' This full placement runs only when no room holds any survivor yet. That branch always
        ' returns True.
        If Not updateResult Then
            'if updateResult is true, then that means that the group has already moved in, but survivors are
            'somehow not organised and located within the property correctly. This can be a possibility because
            'of, say, an action that results in a death or something else. As a result, this method will be called
            'from the OnLocationPropertyChanged (when collection count changes) and organise those survivors

            'otherwise, do the base check. If updateResult is true,
            'then there is another check that takes place before this check. Unless the group has
            'just moved in and all survivors are positioned then every time the count of the group changes
            'or every time this is called, all survivors are moved around within the property

            If l.Survivors.Count = 1 Then
                'if there is only 1 survivor, put them in some random room
                l.Rooms(Core.RND.Next(0, l.Rooms.Count - 1)).Survivors.Add(l.Survivors(0))
            Else
                'for scavenging, the rooms accessible will be limited by the scavenge accessibility
                'which is based on the ranking of the survivors. In that case since both have been predetermined
                'when added to the location, it is safe to simply place survivors in rooms based
                'on the order of both lists. The accessible rooms list is already truncated based on scavenge access
                'level and the only scavenge access level used for accessibility tests is the highest scavenge
                'access level of the survivor(s) in the group

                'Now, one of the important checks done to determine population within the property is
                'an aggression check. The survivors with higher aggression should most likely assume
                'the 'defender' positions. Placement within a battle over placement between rooms
                'will be based on defense/attack values, perception, silent/stealth skill
                'sneak value, combat skill, aggrssion level, rank and fear factor

                'For placement, Make a collection and add all survivors with more than average aggression
                'For the most aggressive survivor, remove him/her from said collection
                'and put him in the collection. For each other element in the collection,
                'check if s/he is higher ranked OR higher aggression than highest aggressed (current highest AND on record)
                'if true then do nothing, else check if aggression and anotherness of highest aggressed > 0.65
                'if true, then continue leaving that element in the collection. Else remove it and add it to
                'the backucollection
                Dim survDict As New Dictionary(Of SurvivorManager.Survivor, SurvivorManager.SurvivorCollection)

                'get the most aggressive survivor and use this as a base element (leader)
                Dim leader As SurvivorManager.Survivor = Nothing
                Dim highestAggress As Single = 0
                Dim backupSurvivors As New SurvivorManager.SurvivorCollection
                For Each s0 As SurvivorManager.Survivor In l.Survivors
                    ' This averages the relationship scores from s0 to every other survivor in the
                    ' location. With 3 survivors and scores 6 and 8, the average is 14 / 2 = 7.
                    Dim aggressAvg As Single = 0
                    For Each s1 As SurvivorManager.Survivor In l.Survivors
                        If Not s1 Is s0 Then aggressAvg += SurvivorManager.Relationships(s0, s1).Score
                    Next
                    aggressAvg /= (l.Survivors.Count - 1)
                    ' The first survivor visited always becomes leader because leader is Nothing.
                    ' After that, only a strictly higher average takes the lead, so ties go to the
                    ' earlier survivor. Followers already collected stay in backupSurvivors when
                    ' the lead changes, and the displaced leader is not added to them.
                    If leader Is Nothing Or aggressAvg > highestAggress Then
                        leader = s0
                        highestAggress = aggressAvg
                    Else
                        ' Followers are judged against whoever leads at the moment they are
                        ' visited. A score of 6.5 or more always follows. Below that, the chance
                        ' scales with the score: a score of 4.2 gives CInt(42), so the roll must
                        ' be 42 or less.
                        If SurvivorManager.Relationships(s0, leader).Score >= 6.5 Then backupSurvivors.Add(s0) Else _
                        If Core.RND.Next(1, 100) <= CInt(SurvivorManager.Relationships(s0, leader).Score * 10) Then backupSurvivors.Add(s0)
                    End If
                Next
                If Not survDict.ContainsKey(leader) Then survDict.Add(leader, backupSurvivors)

                'now iterate through the surviving list
                Dim leaderFollowers As KeyValuePair(Of SurvivorManager.Survivor, SurvivorManager.SurvivorCollection)
                Dim roomGroups As New List(Of LocationManager.Location.Room)
                Dim scoutGroup As New List(Of LocationManager.Location.Room)
                Dim lFollowers As New SurvivorManager.SurvivorCollection
                lFollowers.AddRange(backupSurvivors)
                ' lFollowers is a copy of the follower list on purpose. The placement loop below
                ' empties survDict's collections with RemoveAt(0), and backupSurvivors is one of
                ' them. The narrative at the end reads leaderFollowers.Value, so it must keep the
                ' full follower list.
                leaderFollowers = New KeyValuePair(Of SurvivorManager.Survivor, SurvivorManager.SurvivorCollection)(leader, lFollowers)

                'Get the next highest aggressive guy and execute this algorithm with him as the leader
                'The non-leader in this group will still be provided
                'with the opportunity to lead. Only those that are not in the higher aggres gp
                'and are also not lower aggress than highest pool average get the leader
                'Then, from the survivors who are left, if one is higher than the average aggress
                'with those that remain. If so, randomly select him or her and execute the same loop,
                'else remove them from the loop.
                Dim deserterList As New SurvivorManager.SurvivorCollection
                For Each s0 As SurvivorManager.Survivor In l.Survivors
                    If Not s0 Is leader And Not backupSurvivors.Contains(s0) Then deserterList.Add(s0)
                Next
                ' If the remaining survivors get on well enough (average 5 or more), one of them
                ' is picked at random to head all the others as a second group. Otherwise each one
                ' becomes a key with an empty group and is placed alone.
                If deserterList.GetAverageRelationshipScore >= 5 Then
                    Dim s0 As SurvivorManager.Survivor = deserterList(Core.RND.Next(0, deserterList.Count - 1))
                    deserterList.Remove(s0)
                    If survDict.ContainsKey(s0) Then
                        ' The stored group is deserterList itself, after the new head has been
                        ' removed from it, so the head is not also counted as a member.
                        survDict(s0) = deserterList
                    Else
                        survDict.Add(s0, deserterList)
                    End If
                Else
                    For Each sd As SurvivorManager.Survivor In deserterList
                        If Not survDict.ContainsKey(sd) Then
                            survDict.Add(sd, New SurvivorManager.SurvivorCollection)
                        End If
                    Next
                End If

                'THE LEADER MOVES TO THE EASIEST ROOM, IN THE EVENT THAT HE CONSIDERS IT AS SUCH
                'OR TAKES THE (all survivors that go with him, if there are any.) MOST ACCESSIBLE
                'ROOM. IF THERE ARE FOLLOWERS THEN wait, preference, followers follow? etc..
                'Check room accessibility AND room size. Each room will have a unique value
                'based on a combination of both (1 - 5) / (primary -> 0.67, secondary 0.33)
                'Iterate through the rooms, from highest value to lowest and
                'assign each survivor(s) to a room. Then remove those that were assigned and
                'reiterate. At the moment, no separate logic will be implemented for trapping,
                'other than randomly choosing a specific number survivors from the list with an OR condition
                'long wait period with the trapping event

                'each level of the collection will have, say, n elements. The nth room will be checked
                'to see if it can fit n elements into it.

                'init list of room elem whose Score = rs.Accessibility + rs.RoomSize
                Dim bestRoomsQ As New List(Of BestRoomElement)
                For Each r As LocationManager.Location.Room In l.Rooms
                    Dim RE As New BestRoomElement
                    RE.Room = r
                    ' The rank is the accessibility value plus the room size value. For example,
                    ' accessibility 2 and size 1 give a score of 3. The order after Sort comes
                    ' from BestRoomElement's own comparison.
                    RE.Score = CInt(r.Accessibility) + CInt(r.RoomSize)
                    bestRoomsQ.Add(RE)
                Next
                bestRoomsQ.Sort()

                'set up the key collection of bc
                'now reiterate through the collection and for each room that has one or more survivors
                'in it only, and check to see if it can accommodate that many survivors.
                'if it can then keep it in there, else remove it

                If Not result Is Nothing AndAlso result.SurvivorCombatGroups.Count = 0 Then
                    For Each _s As SurvivorManager.Survivor In survDict.Keys
                        If Not result.SurvivorCombatGroups.ContainsKey(_s) Then
                            ' Each group is copied before placement runs, because the placement
                            ' loop drains survDict's collections. Groups are only written when
                            ' result has none yet, so an existing grouping is never overwritten.
                            Dim SElem As New SurvivorManager.SurvivorCollection
                            SElem.AddRange(survDict(_s))
                            result.SurvivorCombatGroups.Add(_s, SElem)
                        End If
                    Next
                End If

                Dim dictLevel As Integer = 0
                For Each kvp As KeyValuePair(Of SurvivorManager.Survivor, SurvivorManager.SurvivorCollection) In survDict
                    Dim s As SurvivorManager.Survivor = kvp.Key
                    Dim sCollection As SurvivorManager.SurvivorCollection = kvp.Value

                    'this loop will be iterated over and over again until all survivors have been sorted
                    For Each rsElem As BestRoomElement In bestRoomsQ
                        Dim rset As LocationManager.Location.Room = rsElem.Room
                        ' Only the first two groups enumerated record rooms: the leader's (always
                        ' dictLevel 0) into roomGroups, the next into scoutGroup. The first room
                        ' each walks is its top-ranked one, so roomGroups(0) and scoutGroup(0) are
                        ' the rooms named in the narrative.
                        If dictLevel <= 1 Then
                            'for level 0 entries, it is a middle ground between aggressor and passive
                            If leaderFollowers.Key Is s Then
                                roomGroups.Add(rset)
                            Else
                                scoutGroup.Add(rset)
                            End If
                        End If

                        ' The group's key survivor goes into the room first, then followers from
                        ' the front of the list, until the room is full. The rest spill into the
                        ' next-ranked room. The key survivor's room is recorded only the first
                        ' time, and each placed survivor gets the room's maximum battle position.
                        Do While Not s Is Nothing Or sCollection.Count > 0
                            If rset.AtMaximumCapacity Then Exit Do
                            If Not s Is Nothing Then
                                rset.Survivors.Add(s)
                                If Not result Is Nothing Then
                                    If Not result.SurvivorCombatGroupRooms.ContainsKey(s) Then
                                        result.SurvivorCombatGroupRooms.Add(s, rset)
                                    End If
                                End If
                                s.BattleProperties.BattlePosition = GetMaximumBattlePositionForRoom(rset)
                                s = Nothing
                            Else
                                rset.Survivors.Add(sCollection(0))
                                sCollection(0).BattleProperties.BattlePosition = GetMaximumBattlePositionForRoom(rset)
                                sCollection.RemoveAt(0)
                            End If
                        Loop
                        If sCollection.Count = 0 Then Exit For
                    Next
                    ' After each group, the top-ranked room is dropped so the next group starts
                    ' one room lower. At least one room always stays in the queue.
                    If bestRoomsQ.Count > 1 Then bestRoomsQ.RemoveAt(0)
                    dictLevel += 1
                Next

                'just in case there are more survivors than available space... shouldn't happen,
                'but just implement something if it does happen
                'proposed solution is to assume that there ALREADY exists enough room within the property
                'for them to fit into. Then, select a room randomly and then a survivor randomly.
                'add the survivo to the room if posisble, then remove it and check to see if that room
                'can fit more survivors, if no, then remove it from the list. Continue until
                'all survivors have been sorted into a room
                Dim tempLocationSurvivorCollection As New SurvivorManager.SurvivorCollection
                tempLocationSurvivorCollection.AddRange(l.Survivors)
                Dim availableRoomList As New ScoreCollection(Of LocationManager.Location.Room)
                For Each r As LocationManager.Location.Room In l.Rooms
                    ' Only rooms with space are candidates, scored by how many survivors they
                    ' already hold. Each leftover survivor goes into the first room of the
                    ' collection, and that room is dropped once it is full.
                    If Not r.AtMaximumCapacity Then If Not availableRoomList.Contains(r) Then availableRoomList.Add(r, CInt(r.Survivors.Count))
                    For Each s As SurvivorManager.Survivor In r.Survivors
                        If tempLocationSurvivorCollection.Contains(s) Then tempLocationSurvivorCollection.Remove(s)
                    Next
                Next
                If tempLocationSurvivorCollection.Count > 0 Then
                    'from the first in the list to the last repeat until all survivors are placed
                    If availableRoomList.Count > 0 Then
                        ' Survivors placed here keep whatever BattlePosition they already had and
                        ' get no SurvivorCombatGroupRooms entry.
                        For Each s As SurvivorManager.Survivor In tempLocationSurvivorCollection
                            ' This throws if the leftovers outnumber the free places in rooms that
                            ' still had space.
                            If availableRoomList.Count = 0 Then Throw New Exception("Can't place survivors!")
                            Dim r As LocationManager.Location.Room = availableRoomList(0)
                            r.Survivors.Add(s)
                            If r.AtMaximumCapacity Then availableRoomList.RemoveAt(0)
                        Next
                    Else
                        Throw New Exception("Can't place survivors!")
                    End If
                End If


                'once all survivors have been sorted, arrange them within the rooms and place the text
                'into the battle page
                If Not result Is Nothing AndAlso Not leaderFollowers.Equals(Nothing) Then
                    Dim leaderGP As SurvivorManager.SurvivorCollection = leaderFollowers.Value
                    Dim leaderS As SurvivorManager.Survivor = leaderFollowers.Key
                    If leaderGP.Count > 0 Then
                        result.SurvivorCombatGroupStrings.Add(leaderS.Name & " took command of the fight and led " & leaderGP.ToString & " into the " & roomGroups(0).Name.ToLower & ".")
                    Else
                        result.SurvivorCombatGroupStrings.Add(leaderS.Name & " headed to the " & roomGroups(0).Name.ToLower & ", saying it would be the easiest room to defend from.")
                    End If
                    Dim deserters As New SurvivorManager.SurvivorCollection
                    deserters.AddRange(l.Survivors)
                    For Each s As SurvivorManager.Survivor In deserters.ToList
                        If s Is leaderS Or leaderGP.Contains(s) Then deserters.Remove(s)
                    Next
                    If deserters.Count > 0 Then result.SurvivorCombatGroupStrings.Add(deserters.ToString & " " & deserters.WasWere.ToLower & " unimpressed with " & leaderS.FirstName & "'s plan and did not follow " & leaderS.HimHer.ToLower & ", instead seeking refuge in the " & scoutGroup(0).Name.ToLower & ".")
                End If

            End If
            Return True
        End If

        Return updateResult
    End Function
    Private Shared Function GetMaximumBattlePositionForRoom(ByVal r As LocationManager.Location.Room) As Integer
        ' A Large room allows position 4, Medium 3 and Small 2. Any other size falls back to 4.
        Select Case r.RoomSize
            Case LocationManager.Location.Room.RoomSizes.Large : Return 4
            Case LocationManager.Location.Room.RoomSizes.Medium : Return 3
            Case LocationManager.Location.Room.RoomSizes.Small : Return 2
            Case Else : Return 4
        End Select
    End Function



    Public Shared Sub CreateBattleDiaryEntries()
        'FINAL STAGE :: Cumulative results are processed and the dairy entries are written
        For Each loc As LocationManager.Location In CumulativeBattleResults.Keys
            ' The result delegate runs before the records are updated. TotalFights goes up once
            ' per location, not once per fight round.
            EventsManager.ExternalDelegates.BattleResultProcessor(loc, CumulativeBattleResults.Item(loc))
            GameManager.RecordKeeper.IncrementValue("TotalFights")

            Dim parse As New BattleNarrativeParser(BattleManager.CumulativeBattleResults.Item(loc), loc)
            ' LargestFight only ever grows, because it is overwritten only by a higher kill total.
            GameManager.RecordKeeper.SetValue("LargestFight", parse.GetTotalZombiesKilled, GameManager.RecordKeeper.ValueActions.OverwriteIfGreater)
        Next
    End Sub


    Public Shared Sub ApplyBattleRelationshipChanges()
        For Each loc As LocationManager.Location In CumulativeBattleResults.Keys
            ' Relationship changes are applied once per location with that location's cumulative
            ' result.
            EventsManager.ExternalDelegates.BattleRelationshipProcessor(loc, CumulativeBattleResults.Item(loc))
        Next
    End Sub

    Private Shared Sub _l(ByVal s As String)
    End Sub


    ''' <summary>
    ''' This returns how much ammunition matching the weapon the survivor now carries, or 0 for a
    ''' melee weapon or when the survivor has none. ammoGrabbed is increased by the amount taken in
    ''' this call, so callers can add up a round.
    ''' </summary>
    Public Shared Function GrabAmmunition(ByVal s As SurvivorManager.Survivor, Optional ByVal itemPool As ItemManager.ItemCollection = Nothing, Optional ByRef ammoGrabbed As Integer = 0) As Integer
        'given the assigned weapon for the survivor, determine the type of ammunition
        'that the survivor needs and if there is any available in the location then pick
        'it up if not already in possession (it should have been picked up in the exploration
        'method where the weapon was looted in the first place). Since it is assumed that the
        'survivor is always 'looting' anyway, he/she will keep looting until he/she cannot loot
        'any better or has reached capacity.

        'it has been argued that the looting method above is not perfect and the ammo has to be looted seperately
        'this is because as the method above stands now, since setting the weapon (always) happens in the event
        'after looting, there is a very high chance that the (firearm) user will not start the day (battle day)
        'with sufficient ammo... which somewhat takes away the benefit of bringing the weapon along in the first place.
        'However, it is imperative that ammo is loaded on first. If it is not, weight issues will come into play and
        'that will mess up things majorly. For instance:
        'assuming battle ammo limit = 7, a survivor has several weapons, multiple ammo for some and aims to keep 7 ammo
        'for every weapon. (s)he should be fine and be able to keep one of each. However, this is not the way it works in real-time.
        'Assuming the aforementioned doesn't start off pref weapon (or has no weapon), then, say, (s)he gets a rifle first and ends up
        'carrying 14 (two loads) and then gets a crossbow. That means there should ideally be 7 crossbow and 21 rifle. However,
        'the item pick up process will come into play and (s)he will choose to get 7 crossbow and 14 rifle instead because of space
        'constraints. That means that fairly soon (s)he will run low on rifle ammo for that gun.

        If s.BattleProperties.AssignedWeapon IsNot Nothing And (s.Location IsNot Nothing Or itemPool IsNot Nothing) Then
            'is the weapon a non-melee weapon?
            Dim wp As ItemManager.Item.WeaponProperties = CType(s.BattleProperties.AssignedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)

            'get the ammunition in the location
            Dim ammoAvailable As ItemManager.ItemCollection = Nothing
            ' A given pool takes precedence over the survivor's location. Only ammunition of
            ' Obvious visibility is considered.
            If Not itemPool Is Nothing Then
                ammoAvailable = itemPool.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
            Else : ammoAvailable = s.Location.GetAllItems.GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious).GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
            End If

            Dim ammunitionIsAvailable As Boolean = False
            For Each i As ItemManager.Item In ammoAvailable
                Dim ap As ItemManager.Item.AmmunitionProperties = CType(i.GetProperty(ItemManager.Item.GameItemTypes.Ammunition), ItemManager.Item.AmmunitionProperties)
                ' This only checks that some matching ammunition is visible. The item actually
                ' removed is the first registered ammunition item of that type, because removal
                ' matches by type.
                If ap.WeaponType = wp.AmmunitionType Then
                    ammunitionIsAvailable = True
                    Exit For
                End If
            Next

            If wp.IsMelee = False And ammunitionIsAvailable Then
                'define location counter for easy equating
                'then locate the corresponding ammo type
                Dim locationAmmunition As Integer = 0
                Dim aItemToGrab As ItemManager.Item = ItemManager.AllAmmunitionTypes.GetAmmunitionOfType(wp.AmmunitionType)(0)

                'compare the sumbuddy has and needs
                'a new item item is removed from the location. In this case, the new item is defined by
                'the type, not the actual item itself, so match it all up
                If itemPool Is Nothing And s.Location IsNot Nothing Then
                    'if pool is null then pull from the actual location
                    locationAmmunition = s.Location.RemoveItem(aItemToGrab, wp.MaxTargets)
                ElseIf Not itemPool Is Nothing Then
                    locationAmmunition = itemPool.RemoveQuantity(aItemToGrab, wp.MaxTargets)
                End If
                s.Items.AddQuantity(aItemToGrab, locationAmmunition)
                ammoGrabbed += locationAmmunition
            End If

            If Not wp.IsMelee Then
                For Each i As ItemManager.Item In s.Items
                    If i.PrimaryItemType = ItemManager.Item.GameItemTypes.Ammunition Then
                        ' Only the first matching stack the survivor carries is reported.
                        If i.GetProperty(Of ItemManager.Item.AmmunitionProperties).WeaponType = wp.AmmunitionType Then Return i.Quantity
                    End If
                Next
            End If
        End If
        Return 0
    End Function
    Public Shared Function SufficientAmmoForWeapon(ByVal weapon As ItemManager.Item, ByVal quantity As Integer, ByVal pool As ItemManager.ItemCollection) As Boolean
        If weapon IsNot Nothing AndAlso weapon.GetProperty(Of ItemManager.Item.WeaponProperties).IsMelee = False Then
            'get weapon ammunition type
            Dim wp As ItemManager.Item.WeaponProperties = CType(weapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)
            Dim ammoType As ItemManager.Item.WeaponProperties.AmmunitionTypes = wp.AmmunitionType

            'get the ammunition in the pool and iterate and find the one
            For Each i As ItemManager.Item In pool.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
                Dim ap As ItemManager.Item.AmmunitionProperties = CType(i.GetProperty(ItemManager.Item.GameItemTypes.Ammunition), ItemManager.Item.AmmunitionProperties)
                If ap.WeaponType = ammoType Then
                    If i.Quantity >= quantity Then Return True
                End If
            Next
        End If

        Return False
        'if the weapon is Not Nothing and isn't melee then proceed with the check
        'get weapon properties and the specific ammo type required. Then get the quantity in your quantity
        'start iterating through the pool and whenever you next meet the ammo type, get the quantity and comapre
        'to the parameter passed quantity. if larger than or equal then you sent true
    End Function
    Public Shared Function ConsumeAmmunition(ByVal weapon As ItemManager.Item, ByVal quantity As Integer, ByVal pool As ItemManager.ItemCollection) As Boolean
        If weapon IsNot Nothing AndAlso weapon.GetProperty(Of ItemManager.Item.WeaponProperties).IsMelee = False Then
            'get weapon ammunition type
            Dim wp As ItemManager.Item.WeaponProperties = CType(weapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon), ItemManager.Item.WeaponProperties)
            Dim ammoType As ItemManager.Item.WeaponProperties.AmmunitionTypes = wp.AmmunitionType

            'get the ammunition in the pool and iterate and find the one
            For Each i As ItemManager.Item In pool.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False).GetItemsOfVisibility(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious)
                Dim ap As ItemManager.Item.AmmunitionProperties = CType(i.GetProperty(ItemManager.Item.GameItemTypes.Ammunition), ItemManager.Item.AmmunitionProperties)
                If ap.WeaponType = ammoType Then
                    ' Only the first matching stack is drawn from. False means the stack was
                    ' short, but it is also returned for no weapon, a melee weapon or no matching
                    ' stack, so it does not say whether anything was removed.
                    If i.Quantity < quantity Then
                        'the quantity available is less than the amount needed, thus consume whater is available and
                        'then return false to indicate that insufficient ammo was consumed
                        pool.RemoveQuantity(i, quantity)
                        Return False
                    Else
                        'consume the ammo
                        pool.RemoveQuantity(i, quantity)
                        Return True
                    End If
                End If
            Next
        End If

        Return False
    End Function
    ''' <summary>
    ''' Any other ammunition type returns Nothing, which callers must handle.
    ''' </summary>
    Public Shared Function GetDefaultAmmunitionItemForType(ByVal ammoType As ItemManager.Item.WeaponProperties.AmmunitionTypes) As ItemManager.Item
        Select Case ammoType
            Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol : Return ItemManager.DefaultPistolAmmoItem
            Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle : Return ItemManager.DefaultRifleAmmoItem
            Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun : Return ItemManager.DefaultShotgunAmmoItem
            Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow : Return ItemManager.DefaultCrossbowAmmoItem
            Case Else : Return Nothing
        End Select
    End Function

    Public Shared Sub DistributeAmmunition(ByVal survivors As SurvivorManager.SurvivorCollection, ByVal itemPool As ItemManager.ItemCollection)
        'initially ammunition is distributed 1 to one single survivor then repeatedly 2 to each
        'single survivor then continues


        'Essentially, what needs to be done first is for the first survivor to grab enough ammo to fill
        'his stash and for the second to grab everything that he can. Then for the particular survivor, seek out
        'all the rooms that have or contain ammo . include sub items in seeking
        'If the ammo is greater than or equal to required, then take it and release the function
        'otherwise take all the ammo and put it in the ammo bay

        Dim ammoCount As Integer
        ' Ammunition is handed out round by round, each armed survivor taking up to MaxTargets per
        ' round. The loop ends only on a round in which no survivor grabbed anything, so it
        ' depends on the pool running out of matching Obvious ammunition. Nothing here caps how
        ' much one survivor collects across rounds.
        Do
            ' The counter is reset every round, and GrabAmmunition adds to it through its ByRef
            ' argument.
            ammoCount = 0
            For Each s As SurvivorManager.Survivor In survivors
                ' A weapon without weapon properties is skipped here, because GrabAmmunition casts
                ' those properties without checking them.
                If s.BattleProperties.AssignedWeapon IsNot Nothing AndAlso s.BattleProperties.AssignedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon) IsNot Nothing AndAlso Not s.BattleProperties.AssignedWeapon.GetProperty(Of ItemManager.Item.WeaponProperties).IsMelee Then
                    GrabAmmunition(s, itemPool, ammoCount)
                End If
            Next
        Loop While ammoCount <> 0
    End Sub

End Class
