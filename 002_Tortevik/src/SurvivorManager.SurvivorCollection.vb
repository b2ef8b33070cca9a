' Extends SurvivorCollection so it can act on its members as a group. It spreads relationship
' experience, hands out items task by task, totals item bonuses and averages task effectiveness.
' It builds English name lists and verb forms that agree with the member count, and it supplies
' comparers that order survivors by a score for a task. SurvivorGroup holds a travelling party's
' locations, members, route progress and item pool. It saves its object references as list indexes
' and resolves them again on load. The file also declares the survivor enums and the event
' delegate signatures.
Imports Tortevik.TaskManager
Imports Tortevik.SurvivorManager.SurvivorCollection.SortOrders
Imports Tortevik.SurvivorManager.SurvivorCollection.SortMethods
Imports Tortevik.OccupationManager
Imports Tortevik.MapManager
Imports Tortevik.ScoutingManager


Partial Public Class SurvivorManager

    Partial Public Class SurvivorCollection
        Implements IList(Of Survivor)


        ''' <summary>
        ''' Only relationships whose two survivors are both in this collection get the experience,
        ''' so a pair with one member outside it is left untouched. Both Contains checks always run
        ''' because And does not short-circuit.
        ''' </summary>
        Public Sub ApplyNegativeExperience(Optional ByVal magnitude As Single = 1.0F, Optional ByVal source As Object = Nothing)
            For Each rel In Relationships
                If _internalList.Contains(rel.FirstSurvivor) And _internalList.Contains(rel.SecondSurvivor) Then
                    rel.ApplyNegativeExperience(magnitude, source)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Filters Relationships the same way as ApplyNegativeExperience, but the default magnitude
        ''' is 2 instead of 1.
        ''' </summary>
        Public Sub ApplyPositiveExperience(Optional ByVal magnitude As Single = 2.0F, Optional ByVal source As Object = Nothing)
            For Each rel In Relationships
                If _internalList.Contains(rel.FirstSurvivor) And _internalList.Contains(rel.SecondSurvivor) Then
                    rel.ApplyPositiveExperience(magnitude, source)
                End If
            Next
        End Sub


        ''' <summary>
        ''' Chooses which TaskManager score the comparers below compute for each survivor.
        ''' </summary>
        Public Enum SortMethods
            Capability
            Motivation
            Effectiveness
        End Enum
        Public Enum SortOrders
            Ascending
            Descending
        End Enum


#Region "IList Interface"
        ''' <summary>
        ''' These IList members forward directly to _internalList, so its index rules and exceptions
        ''' apply unchanged.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Survivor) Implements System.Collections.Generic.IEnumerable(Of Survivor).GetEnumerator
            Return _internalList.GetEnumerator()
        End Function
        Public Function IndexOf(ByVal item As Survivor) As Integer Implements System.Collections.Generic.IList(Of Survivor).IndexOf
            Return _internalList.IndexOf(item)
        End Function
        Public Sub Insert(ByVal index As Integer, ByVal item As Survivor) Implements System.Collections.Generic.IList(Of Survivor).Insert
            _internalList.Insert(index, item)
        End Sub
        Default Public Property Item(ByVal index As Integer) As Survivor Implements System.Collections.Generic.IList(Of Survivor).Item
            Get
                Return _internalList(index)
            End Get
            Set(ByVal value As Survivor)
                _internalList(index) = value
            End Set
        End Property
#End Region

#Region "IEnumerable Interface"
        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _internalList.GetEnumerator
        End Function
#End Region


        ''' <summary>
        ''' A null excludedItems becomes one empty collection, and that same instance is passed to
        ''' every survivor in list order. The loop stops at the first survivor whose assignment
        ''' fails and returns False; survivors before it are not revisited. An empty collection
        ''' returns True.
        ''' </summary>
        Public Function AssignItemsWithBestProperty(ByVal task As Task, ByVal itemType As ItemManager.Item.GameItemTypes, ByVal propertyName As String, Optional ByVal excludedItems As ItemManager.ItemCollection = Nothing, Optional ByVal noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As Boolean
            If excludedItems Is Nothing Then
                excludedItems = New ItemManager.ItemCollection()
            End If

            For Each sur In _internalList
                If Not sur.AssignItemWithBestProperty(task, itemType, propertyName, excludedItems, noiseThreshold) Then
                    Return False
                End If
            Next

            Return True
        End Function
        ''' <summary>
        ''' Wraps the single excluded item in a new collection; Nothing gives an empty exclusion
        ''' list. It then defers to the collection overload.
        ''' </summary>
        Public Function AssignItemsWithBestProperty(ByVal task As Task, ByVal itemType As ItemManager.Item.GameItemTypes, ByVal propertyName As String, ByVal excludedItem As ItemManager.Item, Optional ByVal noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As Boolean
            Dim excludedItems As ItemManager.ItemCollection = New ItemManager.ItemCollection()
            If Not excludedItem Is Nothing Then
                excludedItems.Add(excludedItem)
            End If

            Return AssignItemsWithBestProperty(task, itemType, propertyName, excludedItems, noiseThreshold)
        End Function
        ''' <summary>
        ''' Sums each survivor's bonus for the property; an empty collection returns 0.
        ''' </summary>
        Public Function GetAllTotalItemBonusesForProperty(ByVal itemType As ItemManager.Item.GameItemTypes, ByVal propertyName As String) As Integer
            Dim total As Integer = 0
            For Each sur In _internalList
                total += sur.GetTotalItemBonusesForProperty(itemType, propertyName)
            Next
            Return total
        End Function
        ''' <summary>
        ''' Returns the mean effectiveness, not the sum. With scores 0.5 and 1.0 the result is 1.5 /
        ''' 2 = 0.75. On an empty collection the Single division is 0 / 0, which yields NaN.
        ''' </summary>
        Public Function GetAllSurvivorsEffectivenessForTask(ByVal task As Task) As Single
            Dim total As Single = 0.0F
            For Each sur As Survivor In Me._internalList
                total += TaskManager.CalculateSurvivorEffectivenessForTask(task, sur)
            Next
            total /= _internalList.Count
            Return total
        End Function
        Public Sub ClearDeadSurvivors()
            ' Iterates over an array snapshot so that removing from _internalList inside the loop
            ' does not invalidate the enumeration.
            For Each sur As Survivor In _internalList.ToArray
                If sur.Dead Then
                    _internalList.Remove(sur)
                End If
            Next
        End Sub
        Public Function ToList() As List(Of Survivor)
            ' Returns a new list, so adding or removing on the result leaves this collection
            ' unchanged.
            Dim newList As New List(Of Survivor)(_internalList)
            Return newList
        End Function
        ''' <summary>
        ''' Matching ignores case through ToLower on both sides. Matches go into a new
        ''' SurvivorCollection and this one is not altered.
        ''' </summary>
        Public Function GetSurvivorsOfOccupation(ByVal occupationName As String) As SurvivorCollection
            Dim newSC As New SurvivorCollection
            For Each sur As Survivor In _internalList
                If sur.Occupation.Name.ToLower = occupationName.ToLower Then
                    newSC.Add(sur)
                End If
            Next
            Return newSC
        End Function
        ''' <summary>
        ''' Joins names as English prose. Zero members give "", one gives "Ann", two give "Ann and
        ''' Ben", and three give "Ann, Ben and Cal".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As New System.Text.StringBuilder("")
            If _internalList.Count > 0 Then
                str.Append(_internalList(0).Name)
                If _internalList.Count > 1 Then
                    ' With more than one member the builder is restarted, because the loop appends
                    ' the first name again.
                    str = New System.Text.StringBuilder("")
                    Dim num As Integer = 1
                    For Each sur As Survivor In _internalList
                        Dim sep As String = ", "
                        ' The last name gets no separator and the second-to-last gets " and ". For
                        ' a count of 2, the first member is already the second-to-last.
                        If num = _internalList.Count Then
                            sep = ""
                        ElseIf num = (_internalList.Count - 1) Then
                            sep = " and "
                        End If
                        str.Append(sur.Name & sep)
                        num += 1
                    Next
                End If
            End If
            Return str.ToString
        End Function
        ''' <summary>
        ''' Only a count of exactly 1 selects the singular form, so an empty collection reads as
        ''' plural. IsAre and WasWere follow the same rule.
        ''' </summary>
        Public Function HasHave() As String
            Select Case _internalList.Count
                Case 1 : Return "Has"
                Case Else : Return "Have"
            End Select
        End Function
        Public Function IsAre() As String
            Select Case _internalList.Count
                Case 1 : Return "Is"
                Case Else : Return "Are"
            End Select
        End Function
        Public Function WasWere() As String
            Select Case _internalList.Count
                Case 1 : Return "Was"
                Case Else : Return "Were"
            End Select
        End Function
        ''' <summary>
        ''' Returns Nothing rather than throwing when the collection is empty, so callers must check
        ''' the result.
        ''' </summary>
        Public Function GetRandomSurvivor() As Survivor
            If _internalList.Count > 0 Then
                Return _internalList(RND.Next(_internalList.Count - 1))
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Orders survivors from highest to lowest score for the task given at construction.
        ''' </summary>
        Private Class ReverseComparer
            Implements IComparer(Of Survivor)

            Private _sort As SortMethods
            Private _task As Task

            Public Sub New(ByVal sortType As SortMethods, ByVal t As Task)
                _sort = sortType
                _task = t
            End Sub

            ''' <summary>
            ''' Each call recomputes both scores through TaskManager, so a sort calls it many times.
            ''' An unmatched _sort leaves both scores at 0 and reports the pair as equal.
            ''' </summary>
            Public Function Compare(ByVal x As Survivor, ByVal y As Survivor) As Integer Implements System.Collections.Generic.IComparer(Of Survivor).Compare
                Dim sortPropertyX As Single
                Dim sortPropertyY As Single

                Select Case _sort
                    Case SortMethods.Capability
                        sortPropertyY = CalculateSurvivorCapabilityForTask(_task, y)
                        sortPropertyX = CalculateSurvivorCapabilityForTask(_task, x)

                    Case SortMethods.Effectiveness
                        sortPropertyY = CalculateSurvivorEffectivenessForTask(_task, y)
                        sortPropertyX = CalculateSurvivorEffectivenessForTask(_task, x)

                    Case SortMethods.Motivation
                        sortPropertyY = CalculateSurvivorMotivationForTask(_task, y)
                        sortPropertyX = CalculateSurvivorMotivationForTask(_task, x)
                End Select

                ' The arguments are reversed: with x = 0.3 and y = 0.7 the result is 1, placing y
                ' first.
                Return sortPropertyY.CompareTo(sortPropertyX)
            End Function
        End Class
        ''' <summary>
        ''' Orders survivors from lowest to highest score, the same way ReverseComparer computes
        ''' them.
        ''' </summary>
        Private Class NormalComparer
            Implements IComparer(Of Survivor)

            Private _sort As SortMethods
            Private _task As Task

            Public Sub New(ByVal sortType As SortMethods, ByVal t As Task)
                _sort = sortType
                _task = t
            End Sub

            Public Function Compare(ByVal x As Survivor, ByVal y As Survivor) As Integer Implements System.Collections.Generic.IComparer(Of Survivor).Compare
                Dim sortPropertyX As Single
                Dim sortPropertyY As Single

                Select Case _sort
                    Case SortMethods.Capability
                        sortPropertyY = CalculateSurvivorCapabilityForTask(_task, y)
                        sortPropertyX = CalculateSurvivorCapabilityForTask(_task, x)

                    Case SortMethods.Effectiveness
                        sortPropertyY = CalculateSurvivorEffectivenessForTask(_task, y)
                        sortPropertyX = CalculateSurvivorEffectivenessForTask(_task, x)

                    Case SortMethods.Motivation
                        sortPropertyY = CalculateSurvivorMotivationForTask(_task, y)
                        sortPropertyX = CalculateSurvivorMotivationForTask(_task, x)
                End Select

                ' With x = 0.3 and y = 0.7 this returns -1, placing x first.
                Return sortPropertyX.CompareTo(sortPropertyY)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Describes a party moving between two locations. It holds its members, those killed on the
    ''' way, its current map cell, pooled items and progress along Path.
    ''' </summary>
    Public Class SurvivorGroup

        Public Property StartLocation As Tortevik.LocationManager.Location
        Public Property EndLocation As Tortevik.LocationManager.Location
        Public Property Survivors As New SurvivorCollection
        Public Property KilledSurvivors As New SurvivorCollection
        Public Property CurrentTownBit As MapManager.TownBit
        Public Property ItemPool As New ItemManager.ItemCollection

        ''' <summary>
        ''' Properties marked Save are not written by SaveState, which handles only the members that
        ''' must be stored as indexes or lists.
        ''' </summary>
        <Save()>
        Public Property Path As List(Of Point) = Nothing
        <Save()>
        Public Property Departed As Boolean = False
        <Save()>
        Public Property ShouldReport As Boolean = False
        <Save()>
        Public Property RaidAction As LocationManager.RaidActions = LocationManager.RaidActions.Investigate
        <Save()>
        Public Property PathIndex As Integer = 0
        <Save()>
        Public Property NoiseGeneratedDuringTravel As Integer = 0
        <Save()>
        Public Property Arguments As New List(Of String)
        <Save()>
        Public Property IsReturning As Boolean = False
        <Save()>
        Public Property MarkForRemoval As Boolean = False
        <Save()>
        Public Property OriginalRaidAction As Tortevik.LocationManager.RaidActions = LocationManager.RaidActions.Investigate

        ''' <summary>
        ''' Locations and survivors are written as their index in the manager lists, and IndexOf
        ''' gives -1 for a missing entry. LoadState reads the keys back in this same order.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            saver.Save("StartLocation", LocationManager.Locations.IndexOf(StartLocation).ToString)
            saver.Save("EndLocation", LocationManager.Locations.IndexOf(EndLocation).ToString)

            saver.StartList("Survivors")
            For Each sur In Survivors
                saver.AddToList(SurvivorManager.Survivors.IndexOf(sur).ToString)
            Next
            saver.EndList()

            ' CurrentTownBit must be set before saving because its Location is read
            ' unconditionally. It is stored as text that LoadState parses back into grid
            ' coordinates.
            saver.Save("CurrentTownBit", CurrentTownBit.Location.ToString())


            saver.StartList("ItemPool")
            For Each item In ItemPool
                saver.AddToList(item)
            Next
            saver.EndList()
        End Sub
        ''' <summary>
        ''' Rebuilds references from saved indexes. This relies on each index matching a position in
        ''' GameState.Locations.AllLocations or GameState.Survivors.AllSurvivors, and a location
        ''' index of -1 leaves that property unset.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of SurvivorManager.SurvivorGroup))
            Dim startIndex As Integer = loader.Load(Of Integer)("StartLocation")
            If startIndex <> -1 Then
                loader.GameObject.StartLocation = Tortevik.GameState.Locations.AllLocations(startIndex)
            End If

            Dim endIndex As Integer = loader.Load(Of Integer)("EndLocation")
            If endIndex <> -1 Then
                loader.GameObject.EndLocation = Tortevik.GameState.Locations.AllLocations(endIndex)
            End If

            ' Survivors are appended to the group's existing collection, so loading assumes a
            ' freshly constructed group.
            For Each s In loader.GetList("Survivors")
                Dim num As Integer = CType(s, Integer)
                loader.GameObject.Survivors.Add(GameState.Survivors.AllSurvivors(num))
            Next

            ' The saved location text becomes a point whose X and Y index GameMap.GridInformation
            ' directly.
            Dim pt As Point = loader.Load(Of String)("CurrentTownBit").ToPoint
            loader.GameObject.CurrentTownBit = MapManager.GameMap.GridInformation(pt.X, pt.Y)

            loader.GameObject.ItemPool.DumbAddRange(loader.GetList(Of ItemManager.Item)("ItemPool", Nothing))
        End Sub

    End Class


    Public Enum Ages
        YoungerPeople
        MiddleAgedPeople
        OlderPeople
    End Enum
    Public Enum Ancestries
        European
        African
        MiddleEastern
        CentralAndSouthAsian
        EastAsian
        NativeAmerican
    End Enum
    Public Enum DeathType
        None
        Starvation
        ZombieInfection
        Injury
    End Enum
    Public Enum EducationLevels
        Uneducated
        PrimarySchool
        HighSchool
        Tertiary
        University
    End Enum
    Public Enum Gender
        Male
        Female
    End Enum
    Public Enum Intensity
        Low
        Medium
        High
    End Enum

    Public Delegate Sub OnNewSurvivorAcceptedEventHandler(ByVal newSurvivor As Survivor, ByVal items As ItemManager.ItemCollection, ByVal hasClue As Boolean)
    ''' <summary>
    ''' Handlers receive bio ByRef, so they can replace the generated biography.
    ''' </summary>
    Public Delegate Sub OnNewSurvivorBiographyCreatedEventHandler(ByVal newSurvivor As Survivor, ByRef bio As String)
    ''' <summary>
    ''' The items and hasClue parameters are ByRef, so a handler may swap the starting items or
    ''' change whether a clue is given.
    ''' </summary>
    Public Delegate Sub OnNewSurvivorItemsCreatedEventHandler(ByVal newSurvivor As Survivor, ByRef items As ItemManager.ItemCollection, ByRef hasClue As Boolean)
    Public Delegate Sub OnNewSurvivorRejectedEventHandler(ByVal newSurvivor As Survivor)
    ''' <summary>
    ''' The startingScore parameter is ByRef, so a handler can adjust the initial relationship score
    ''' between the two survivors.
    ''' </summary>
    Public Delegate Sub OnNewSurvivorRelationshipCreatedEventHandler(ByVal newSurvivor As Survivor, ByVal otherSurvivor As Survivor, ByRef startingScore As Single)
    Public Delegate Sub OnSurvivorDeathEventHandler(ByVal survivor As Survivor)

    ''' <summary>
    ''' Records which side of a survivor pair, if either, holds the prejudice.
    ''' </summary>
    Public Enum PrejudiceDirection
        None
        FirstToSecond
        SecondToFirst
        Both
    End Enum
    Public Enum Priority
        None
    End Enum
    Public Enum SexualOrientations
        Straight
        Gay
    End Enum
    Public Enum SkillLevel
        Poor
        Average
        Good
        Excellent
    End Enum
    Public Enum WealthLevels
        Poor
        MiddleClass
        Rich
    End Enum


End Class
