''' <summary>
''' The town map: generation as GameManager.NewGame runs it, noise, symbols, addresses.
''' </summary>
Public Class MapManagerTests

    ''' <summary>
    ''' As GameManager.NewGame does: generate until more than five major entries. Under the tests
    ''' no script registers the "Large house" builder, so a map whose spare major building rolls a
    ''' large house throws in LocationManager.CreateNewLocation; such a map is generated again.
    ''' </summary>
    Private Shared Function GenerateAsNewGame() As MapManager.TownMap
        ' There are up to 50 attempts. Within each, maps are generated again while they have five
        ' or fewer major entries. A KeyNotFoundException from any of them starts the next attempt,
        ' and after 50 failed attempts the function throws.
        For attempt = 1 To 50
            Try
                Do
                    MapManager.GameMap = MapManager.GenerateTownMap()
                Loop While MapManager.GameMap.MajorEntries.Count <= 5
                Return MapManager.GameMap
            Catch ex As KeyNotFoundException
            End Try
        Next
        Throw New Exception("no map generated")
    End Function

    <Fact>
    Public Sub EveryPlaceBuiltFromOneBuilderWithFewZombiesChosenGetsTheSameShare()
        Dim b As New LocationManager.Builder
        b.SetRoom("Hall", LocationManager.Location.Room.RoomSizes.Large, LocationManager.Location.Room.RoomAccessibilities.Easy, 100, 1, 1, 0, 0, 1,
                  LocationManager.Location.Room.PrivacyLevels.PublicRoom, LocationManager.Location.Room.Purposes.Social)
        b.SetZombies(4, 4)
        ' The option is shared game state, so it is saved here and put back in Finally to leave
        ' later tests with it unchanged.
        Dim chosen = GameManager.GameOptions.ZombiesInLocation
        GameManager.GameOptions.ZombiesInLocation = "low"
        Try
            ' Three builds from the one builder under the low option must each seed the same
            ' nonzero total of zombies.
            Dim seeded = (From i In Enumerable.Range(1, 3) Select b.Build().Rooms.Sum(Function(r) r.Zombies.Count)).ToArray
            Assert.True(seeded(0) > 0)
            Assert.Equal({seeded(0), seeded(0), seeded(0)}, seeded)
        Finally
            GameManager.GameOptions.ZombiesInLocation = chosen
        End Try
    End Sub

    ''' <summary>
    ''' A 21 by 21 grid of open cells, with the middle row of column 15 blocked.
    ''' </summary>
    Private Shared Function OpenMap() As MapManager.TownMap
        ' TownBit(20, 20) gives indices 0 to 20, a 21 by 21 grid. The one blocked cell, (15, 10),
        ' is in row 10, five cells right of (10, 10).
        Dim map As New MapManager.TownMap With {.GridSize = 16, .GridInformation = New MapManager.TownBit(20, 20) {}}
        For x = 0 To 20
            For y = 0 To 20
                map.GridInformation(x, y) = New MapManager.TownBit With {.Location = New Point(x, y), .Blocked = (x = 15 AndAlso y = 10)}
            Next
        Next
        ' The map is stored as MapManager.GameMap as well as returned, so the shared map is this
        ' grid.
        MapManager.GameMap = map
        Return map
    End Function

    <Fact>
    Public Sub GeneratedTownIsConnectedAndEveryBuildingHasALocationAndAnAddress()
        Dim map = GenerateAsNewGame()
        Assert.NotNull(LocationManager.Safehouse)
        Assert.Contains(map.Buildings, Function(b) b.IsCompound)
        Assert.Contains(map.Buildings, Function(b) b.IsMajor AndAlso Not b.IsCompound)

        ' Every open cell is reached from the first major entry.
        Dim seen As New HashSet(Of MapManager.TownBit)
        Dim queue As New Queue(Of MapManager.TownBit)
        ' The walk starts at the first major entry's cell and steps four ways, staying within the
        ' grid bounds.
        queue.Enqueue(map.GridInformation(map.MajorEntries(0).X, map.MajorEntries(0).Y))
        While queue.Count > 0
            Dim tb = queue.Dequeue()
            ' A blocked cell, or one already in seen, ends its branch; HashSet.Add returning False
            ' is what marks a repeat.
            If tb.Blocked OrElse Not seen.Add(tb) Then Continue While
            For Each n In {New Point(1, 0), New Point(-1, 0), New Point(0, 1), New Point(0, -1)}
                Dim p As New Point(tb.Location.X + n.X, tb.Location.Y + n.Y)
                If p.X >= 0 AndAlso p.Y >= 0 AndAlso p.X <= map.GridInformation.GetUpperBound(0) AndAlso p.Y <= map.GridInformation.GetUpperBound(1) Then queue.Enqueue(map.GridInformation(p.X, p.Y))
            Next
        End While
        For Each tb As MapManager.TownBit In map.GridInformation
            ' Each cell is reached exactly when it is open, and its collision byte is 0 when
            ' blocked and 255 when open.
            Assert.Equal(Not tb.Blocked, seen.Contains(tb))
            Assert.Equal(If(tb.Blocked, 0, 255), CInt(map.CollisionGrid(tb.Location.X, tb.Location.Y)))
        Next
        For Each e In map.MajorEntries
            Assert.True(e.X = 0 OrElse e.Y = 0 OrElse e.X = map.GridInformation.GetUpperBound(0) OrElse e.Y = map.GridInformation.GetUpperBound(1))
        Next
        Assert.Contains(MapManager.GetRandomOuterCell().Location, map.MajorEntries)

        Dim addresses As New HashSet(Of String)
        For Each b In map.Buildings
            Assert.Same(b, b.Location.Building)
            Assert.Equal(b.ConnectedToRoad, b.Location.Address)
            ' Add fails on a repeat, so no two buildings may share an address; the address is also
            ' the failure message.
            Assert.True(addresses.Add(b.ConnectedToRoad), b.ConnectedToRoad)
            Assert.EndsWith(" " & b.RoadName, b.ConnectedToRoad)
            Assert.True(b.BoundingBox.Contains(b.EntryPoint))
            Assert.DoesNotContain(map.Buildings, Function(o) o IsNot b AndAlso o.BoundingBox.IntersectsWith(b.BoundingBox))
            Assert.NotEmpty(b.AdjacentTownBits)
            Assert.All(b.AdjacentTownBits, Sub(tb) Assert.True(seen.Contains(tb)))
            ' The door touches the street.
            Dim door As New Point(b.EntryPoint.X \ 16, b.EntryPoint.Y \ 16)
            Assert.Contains(b.AdjacentTownBits, Function(tb) Math.Abs(tb.Location.X - door.X) + Math.Abs(tb.Location.Y - door.Y) = 1)
            ' The door cell stays closed (0) until DisableCollision opens it to 255, and
            ' EnableCollision closes it again.
            Assert.Equal(0, CInt(map.CollisionGrid(door.X, door.Y)))
            b.DisableCollision()
            Assert.Equal(255, CInt(map.CollisionGrid(door.X, door.Y)))
            b.EnableCollision()
            Assert.Equal(0, CInt(map.CollisionGrid(door.X, door.Y)))
        Next
        ' After every building has been toggled, the street cells round the first building are
        ' still 255, so the toggles did not close them.
        Assert.All(map.Buildings(0).AdjacentTownBits, Sub(tb) Assert.Equal(255, CInt(map.CollisionGrid(tb.Location.X, tb.Location.Y))))
    End Sub

    <Fact>
    Public Sub NoiseSpreadsToOpenNeighboursFallsOffAndFades()
        Dim map = OpenMap()
        Dim source = map.GridInformation(10, 10)
        source.MakeNoise(MapManager.Loudness.Medium, False, 0)
        Dim near = map.GridInformation(11, 10), far = map.GridInformation(14, 10)
        ' The source holds 50. The near cell lies at least 1 below the source and at least 1 above
        ' (14, 10), which still hears some.
        Assert.Equal(50.0F, source.Noise)
        Assert.InRange(near.Noise, far.Noise + 1, source.Noise - 1)
        Assert.True(far.Noise > 0)
        ' The blocked cell (15, 10) and the cell two beyond it, (17, 10), stay silent.
        Assert.Equal(0.0F, map.GridInformation(17, 10).Noise)
        Assert.Equal(0.0F, map.GridInformation(15, 10).Noise)
        ' Zombies head for the noise, and stay at its source.
        Assert.Same(near, far.GetLoudestAdjacentBit(Nothing).GetLoudestAdjacentBit(Nothing).GetLoudestAdjacentBit(Nothing))
        Assert.Same(source, source.GetLoudestAdjacentBit(Nothing))

        Assert.False(near.IsLouder)
        ' One fade takes the source from 50 to 48 and sets IsLouder on the near cell; a VeryLow
        ' noise followed by a second fade clears it again.
        map.FadeNoise()
        Assert.True(near.IsLouder)
        Assert.Equal(48.0F, source.Noise)
        source.MakeNoise(MapManager.Loudness.VeryLow, False, 0)
        map.FadeNoise()
        Assert.False(near.IsLouder)

        ' Spot noise stays in its cell, dampened by the share given; a quieter one lowers nothing.
        Dim spot = map.GridInformation(3, 3)
        spot.MakeNoise(MapManager.Loudness.VeryHigh, True, 0.5F)
        ' VeryHigh dampened by the 0.5 share is expected to leave 50 here.
        Assert.Equal(50.0F, spot.Noise)
        Assert.Equal(0.0F, map.GridInformation(3, 4).Noise)
        spot.MakeNoise(MapManager.Loudness.VeryLow, False, 0)
        Assert.Equal(50.0F, spot.Noise)

        ' A slow fade (as MakeMassiveNoise sets) lasts until the cell is quiet.
        spot.Noise = 1.0F
        ' With a fade rate of 0.25, one fade brings 1.0 to 0.5 and the next reaches 0. Only then
        ' is the rate back to 1.0.
        spot.NoiseFadeRate = 0.25F
        map.FadeNoise()
        Assert.Equal(0.5F, spot.Noise)
        map.FadeNoise()
        Assert.Equal(0.0F, spot.Noise)
        Assert.Equal(1.0F, spot.NoiseFadeRate)
    End Sub

    <Fact>
    Public Sub AdjacentBitsSkipTheWayBackExceptAtADeadEndAndZombiesAreFoundByRadius()
        Dim map = OpenMap()
        For x = 0 To 20
            For y = 0 To 20
                ' Only cells (0, 5) to (3, 5) stay open: a four-cell corridor with its dead end at
                ' (3, 5).
                map.GridInformation(x, y).Blocked = y <> 5 OrElse x > 3
            Next
        Next
        Dim endBit = map.GridInformation(3, 5), back = map.GridInformation(2, 5)
        ' At the dead end, the way back is the only open neighbour, so it is returned even though
        ' it is the excluded cell.
        Assert.Same(back, endBit.GetRandomAdjacentBit(back))
        For i = 1 To 20
            ' From (1, 5), excluding (2, 5) leaves only (0, 5); twenty draws show the choice never
            ' falls on the excluded cell.
            Assert.Same(map.GridInformation(0, 5), map.GridInformation(1, 5).GetRandomAdjacentBit(back))
        Next
        ' (10, 10) has no open neighbour, so no adjacent cell is returned.
        Assert.Null(map.GridInformation(10, 10).GetRandomAdjacentBit(Nothing))

        Dim z1 As New ZombieManager.Zombie(True), z2 As New ZombieManager.Zombie(True)
        endBit.Zombies.Add(z1)
        map.GridInformation(1, 5).Zombies.Add(z2)
        ' z1 sits in (3, 5) and z2 two cells west in (1, 5). With False the cell's own zombie is
        ' left out; with True both are counted.
        Assert.Equal({z2}, map.GridInformation(3, 5).GetZombiesInCellsInRadius(0.5F, False).ToList())
        Assert.Equal(2, endBit.GetZombiesInCellsInRadius(0.5F, True).Count)
        ' The cells next to (3, 5) hold no zombie, so only z1 is returned; z2 is two cells away.
        Assert.Equal({z1}, endBit.GetAllZombiesInBitAndAdjacentBits().ToList())
    End Sub

    <Fact>
    Public Sub MapSymbolsFollowTheLocationsSymbolStates()
        Dim b As New MapManager.Building With {.BuildingShapeType = MapManager.Building.BuildingShapeTypes.BigVertical}
        Dim l As New LocationManager.Location With {.Building = b}
        ' A Dashed state on a BigVertical building is expected to give it the
        ' BigCircleVerticalDashed symbol. A cross then replaces the question mark, and a Solid
        ' state clears the cross.
        l.SetMapSymbolState(LocationManager.Location.MapSymbolStates.Dashed)
        l.SetQuestionMarkState(True)
        Assert.True(b.HasMapSymbol(MapManager.MapSymbolNames.BigCircleVerticalDashed))
        Assert.Equal(LocationManager.Location.MapSymbolStates.Dashed, l.GetMapSymbolState())
        l.SetCrossState(True)
        Assert.False(l.GetQuestionMarkState())
        Assert.True(l.GetCrossMarkState())
        l.SetMapSymbolState(LocationManager.Location.MapSymbolStates.Solid)
        Assert.False(l.GetCrossMarkState())
        Assert.Equal(LocationManager.Location.MapSymbolStates.Solid, l.GetMapSymbolState())
    End Sub

    <Fact>
    Public Sub HouseNumbersAreOddOnOneSideOfTheStreetAndEvenOnTheOther()
        ' The two Elm Street buildings stand at the same x, one above the other, and are expected
        ' to get 3 and 4, one odd and one even.
        Dim above As New MapManager.Building With {.RoadName = "Elm Street", .BoundingBox = New Rectangle(32, 32, 48, 48), .EntryPoint = New Point(48, 64)}
        Dim below As New MapManager.Building With {.RoadName = "Elm Street", .BoundingBox = New Rectangle(32, 112, 48, 48), .EntryPoint = New Point(48, 112)}
        Dim right As New MapManager.Building With {.RoadName = "Oak Road", .BoundingBox = New Rectangle(96, 160, 48, 48), .EntryPoint = New Point(96, 176)}
        Assert.Equal("3 Elm Street", MapManager.CalculateStreetAddressForBuilding(above))
        Assert.Equal("4 Elm Street", MapManager.CalculateStreetAddressForBuilding(below))
        Assert.Equal("12 Oak Road", MapManager.CalculateStreetAddressForBuilding(right))
    End Sub

End Class
