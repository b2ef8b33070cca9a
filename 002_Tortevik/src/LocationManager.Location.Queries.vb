Partial Public Class LocationManager
    Partial Public Class Location

        ''' <summary>
        ''' "Name at Address", for example "Hospital at 12 Elm Street". With lowerCaseName the name
        ''' is lower case, for use inside a sentence: "the hospital at 12 Elm Street".
        ''' </summary>
        Public Function GetNameAndAddress(Optional ByVal lowerCaseName As Boolean = False) As String
            Return If(lowerCaseName, Name.ToLower, Name) & " at " & Address
        End Function

        ''' <summary>
        ''' A random room, or Nothing when there is none. With withEntrance only rooms that an
        ''' entrance leads to are chosen, so survivors coming from outside can be in it.
        ''' </summary>
        Public Function GetRandomRoom(Optional ByVal withEntrance As Boolean = False) As Room
            Dim candidates As List(Of Room) = Rooms
            If withEntrance Then candidates = Rooms.Where(Function(r) Entrances.Any(Function(e) e.LeadsToRoom Is r)).ToList
            If candidates.Count = 0 Then Return Nothing
            Return candidates(RND.Next(0, candidates.Count - 1))
        End Function

        ''' <summary>
        ''' True while survivors here are still fighting their way in (breaching combat mode).
        ''' </summary>
        Public Function BeingBreached() As Boolean
            Return Survivors.Any(Function(s) s.BreachingCombatMode)
        End Function

        ''' <summary>
        ''' All the items here with that name, compared like ItemCollection.GetItemWithName:
        ''' trimmed and ignoring case.
        ''' </summary>
        Public Function GetItemsByName(ByVal itemName As String) As ItemManager.ItemCollection
            Return New ItemManager.ItemCollection(GetAllItems.Where(Function(i) i.Name.ToLower.Trim = itemName.ToLower.Trim))
        End Function

        ''' <summary>
        ''' Corpses per room, rounded down; 0 for a location without rooms.
        ''' </summary>
        Public Function GetCorpseToRoomRatio() As Integer
            If Rooms.Count = 0 Then Return 0
            Return GetCorpseCount() \ Rooms.Count
        End Function

        ''' <summary>
        ''' The survivors assigned to this location's active tasks of that name.
        ''' </summary>
        Public Function GetSurvivorsOnActiveTask(ByVal taskName As String) As SurvivorManager.SurvivorCollection
            Dim onTask As New SurvivorManager.SurvivorCollection
            For Each t In ActiveTasks
                If t.Name = taskName Then onTask.AddRange(t.AssignedSurvivors)
            Next
            Return onTask
        End Function

        Partial Public Class Room
            ''' <summary>
            ''' A random entrance of the owning location that leads to this room, or Nothing when
            ''' none does.
            ''' </summary>
            Public Function GetRandomEntrance() As Entrance
                Dim l As Location = GetRoomLocation(Me)
                If l Is Nothing Then Return Nothing
                Dim leading = l.Entrances.Where(Function(e) e.LeadsToRoom Is Me).ToList
                If leading.Count = 0 Then Return Nothing
                Return leading(RND.Next(0, leading.Count - 1))
            End Function
        End Class

    End Class
End Class
