''' <summary>
''' The members the scripts call on locations and survivor groups.
''' </summary>
Public Class ScriptsTests

    <Fact>
    Public Sub ArrivalRoomIsOneAnEntranceLeadsTo()
        Dim l As New LocationManager.Location With {.Name = "Hospital", .Address = "12 Elm Street"}
        Dim hall As New LocationManager.Location.Room, cellar As New LocationManager.Location.Room
        l.Rooms.AddRange({hall, cellar})
        Dim door As New LocationManager.Location.Entrance With {.LeadsToRoom = hall}
        l.Entrances.Add(door)
        Dim saved = LocationManager.Locations
        LocationManager.Locations = New List(Of LocationManager.Location) From {l}
        Try
            For i = 1 To 20
                Assert.Same(hall, l.GetRandomRoom(True))
            Next
            Assert.Same(door, hall.GetRandomEntrance())
            Assert.Null(cellar.GetRandomEntrance())
            Assert.Equal("hospital at 12 Elm Street", l.GetNameAndAddress(True))
        Finally
            LocationManager.Locations = saved
        End Try
    End Sub

    <Fact>
    Public Sub EnemyPairIsTheWorstPairBelowTheLimit()
        Dim a As New SurvivorManager.Survivor With {.Name = "Ann"}
        Dim b As New SurvivorManager.Survivor With {.Name = "Bob"}
        Dim c As New SurvivorManager.Survivor With {.Name = "Cy"}
        Dim saved = SurvivorManager.Relationships
        SurvivorManager.Relationships = New SurvivorManager.RelationshipCollection
        Try
            For Each r In {New SurvivorManager.Relationship(a, b) With {.Score = 2}, New SurvivorManager.Relationship(a, c) With {.Score = 5}, New SurvivorManager.Relationship(b, c) With {.Score = 1}}
                SurvivorManager.Relationships.Add(r)
            Next
            Dim group As New SurvivorManager.SurvivorCollection From {a, b, c}
            Dim pair = group.GetEnemyPair(False, 3)
            Assert.True(pair.Contains(b) AndAlso pair.Contains(c))
            Assert.Null(group.GetEnemyPair(False, 1))
            Assert.Equal("We", group.NameOrCoupleOrWe())
            Assert.Equal("Ann and Bob", New SurvivorManager.SurvivorCollection From {a, b}.NameOrCoupleOrWe())
        Finally
            SurvivorManager.Relationships = saved
        End Try
    End Sub

End Class
