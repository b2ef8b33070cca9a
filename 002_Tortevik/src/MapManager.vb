''' <summary>
''' The town map every game is played on: a grid of cells crossed by named streets, with the
''' buildings that become the game's locations standing along them. Zombies and travelling
''' survivors live on the open (street) cells, and noise spreads and fades over them.
''' </summary>
Public Class MapManager

    Public Shared GameMap As TownMap

    ''' <summary>
    ''' 52 by 43 cells of 16 pixels cover the 1024 by 768 screen left of the survivors' photos and
    ''' above the town map's strip.
    ''' </summary>
    Private Const GridWidth As Integer = 52, GridHeight As Integer = 43, CellSize As Integer = 16
    ''' <summary>
    ''' Two fixed and nine civic types fill eleven of these; LocationManager.PopulateTownMap
    ''' houses the rest.
    ''' </summary>
    Private Const MaximumMajorBuildings As Integer = 12
    Private Const NoiseFadePerMinute As Single = 2
    ''' <summary>
    ''' Noise at the source, by Loudness.
    ''' </summary>
    Private Shared ReadOnly NoiseByLoudness() As Single = {0, 20, 35, 50, 75, 100}
    ''' <summary>
    ''' Width and height in cells, by Building.BuildingShapeTypes.
    ''' </summary>
    Private Shared ReadOnly BuildingSizes() As Size = {New Size(3, 3), New Size(4, 4), New Size(6, 4), New Size(4, 6), New Size(8, 7)}

    Public Enum Loudness
        None
        VeryLow
        Low
        Medium
        High
        VeryHigh
    End Enum

    Public Enum MapSymbolNames
        SmallCircle
        SmallCircleDashed
        LargeCircle
        LargeCircleDashed
        BigCircleHorizontal
        BigCircleHorizontalDashed
        BigCircleVertical
        BigCircleVerticalDashed
        MassiveCircle
        MassiveCircleDashed
        Cross
        QuestionMark
    End Enum

#Region "Generation"

    ''' <summary>
    ''' A straight street two cells wide. Line is its first lane (a row when Horizontal, else a
    ''' column); First and Last bound it along its length.
    ''' </summary>
    Private Class Road
        Public Name As String
        Public Horizontal As Boolean
        Public Line, First, Last As Integer

        Public Function Cell(ByVal along As Integer, ByVal across As Integer) As Point
            If Horizontal Then Return New Point(along, across)
            Return New Point(across, along)
        End Function
    End Class

    ''' <summary>
    ''' Lays streets out as a lattice; each street end runs on to the map's edge one time in two,
    ''' and those ends are the MajorEntries. Buildings are then set along both sides of every
    ''' street, two to six cells apart, the compound first and up to MaximumMajorBuildings large
    ''' ones among the small.
    ''' GameManager throws away a map with five major entries or fewer and generates again, so
    ''' only a map with more is populated: a discarded one leaves no locations behind.
    ''' </summary>
    Public Shared Function GenerateTownMap() As TownMap
        Dim map As New TownMap With {.GridSize = CellSize}
        ReDim map.GridInformation(GridWidth - 1, GridHeight - 1)
        ReDim map.CollisionGrid(GridWidth - 1, GridHeight - 1)
        For x = 0 To GridWidth - 1
            For y = 0 To GridHeight - 1
                map.GridInformation(x, y) = New TownBit With {.Location = New Point(x, y), .Blocked = True}
            Next
        Next

        Dim columns As List(Of Integer) = PickStreetLines(GridWidth)
        Dim rows As List(Of Integer) = PickStreetLines(GridHeight)
        Dim roads As New List(Of Road)
        For Each c In columns
            roads.Add(LayRoad(map, False, c, rows(0), rows(rows.Count - 1) + 1, GridHeight))
        Next
        For Each r In rows
            roads.Add(LayRoad(map, True, r, columns(0), columns(columns.Count - 1) + 1, GridWidth))
        Next

        Dim built(GridWidth - 1, GridHeight - 1) As Boolean
        Dim compoundPlaced As Boolean = False
        Dim majors As Integer = 0
        GameManager.Functions.ShuffleList(roads)
        For Each road In roads
            For Each side In {-1, 1}
                Dim p As Integer = road.First
                While p <= road.Last
                    Dim shape As Building.BuildingShapeTypes = Building.BuildingShapeTypes.Small
                    If Not compoundPlaced Then
                        shape = Building.BuildingShapeTypes.Compound
                    ElseIf majors < MaximumMajorBuildings AndAlso RND.Next(1, 4) = 1 Then
                        shape = CType(RND.Next(1, 3), Building.BuildingShapeTypes)
                    End If
                    Dim b As Building = PlaceBuilding(map, built, road, side, p, shape)
                    ' A large shape that does not fit here gives way to a small one; the compound
                    ' waits for a place where it fits.
                    If b Is Nothing AndAlso shape <> Building.BuildingShapeTypes.Compound AndAlso shape <> Building.BuildingShapeTypes.Small Then
                        b = PlaceBuilding(map, built, road, side, p, Building.BuildingShapeTypes.Small)
                    End If
                    If b Is Nothing Then
                        p += 1
                    Else
                        If b.IsCompound Then compoundPlaced = True
                        If b.IsMajor Then majors += 1
                        p += If(road.Horizontal, b.BoundingBox.Width, b.BoundingBox.Height) \ CellSize + RND.Next(2, 6)
                    End If
                End While
            Next
        Next

        If map.MajorEntries.Count > 5 Then LocationManager.PopulateTownMap(map)
        Return map
    End Function

    ''' <summary>
    ''' Positions of the streets across one side of the map, 12 to 16 cells apart.
    ''' </summary>
    Private Shared Function PickStreetLines(ByVal size As Integer) As List(Of Integer)
        Dim lines As New List(Of Integer)
        Dim p As Integer = RND.Next(4, 8)
        While p < size - 6
            lines.Add(p)
            p += RND.Next(12, 16)
        End While
        Return lines
    End Function

    Private Shared Function LayRoad(ByVal map As TownMap, ByVal horizontal As Boolean, ByVal line As Integer, ByVal first As Integer, ByVal last As Integer, ByVal size As Integer) As Road
        Dim road As New Road With {.Name = LocationManager.GenerateStreetName(), .Horizontal = horizontal, .Line = line, .First = first, .Last = last}
        If RND.Next(1, 2) = 1 Then road.First = 0 : map.MajorEntries.Add(road.Cell(0, line))
        If RND.Next(1, 2) = 1 Then road.Last = size - 1 : map.MajorEntries.Add(road.Cell(size - 1, line))
        For a = road.First To road.Last
            For lane = 0 To 1
                Dim c As Point = road.Cell(a, line + lane)
                map.GridInformation(c.X, c.Y).Blocked = False
                map.CollisionGrid(c.X, c.Y) = 255
            Next
        Next
        Return road
    End Function

    ''' <summary>
    ''' Puts a building of the given shape on one side of the road (-1 above or left of it, 1 below
    ''' or right), starting at cell p along it, with its door in the middle of the side facing the
    ''' road. Returns Nothing when it would cover a street or come within a cell of another
    ''' building.
    ''' </summary>
    Private Shared Function PlaceBuilding(ByVal map As TownMap, ByVal built As Boolean(,), ByVal road As Road, ByVal side As Integer, ByVal p As Integer, ByVal shape As Building.BuildingShapeTypes) As Building
        Dim size As Size = BuildingSizes(shape)
        Dim alongSize As Integer = If(road.Horizontal, size.Width, size.Height)
        Dim depth As Integer = If(road.Horizontal, size.Height, size.Width)
        Dim across As Integer = If(side < 0, road.Line - depth, road.Line + 2)
        Dim corner As Point = road.Cell(p, across)
        Dim cells As New Rectangle(corner, size)
        If p + alongSize - 1 > road.Last OrElse cells.Left < 0 OrElse cells.Top < 0 OrElse cells.Right > GridWidth OrElse cells.Bottom > GridHeight Then Return Nothing
        For x = Math.Max(0, cells.Left - 1) To Math.Min(GridWidth - 1, cells.Right)
            For y = Math.Max(0, cells.Top - 1) To Math.Min(GridHeight - 1, cells.Bottom)
                If built(x, y) OrElse (cells.Contains(x, y) AndAlso map.GridInformation(x, y).Blocked = False) Then Return Nothing
            Next
        Next

        Dim b As New Building With {.BuildingShapeType = shape, .RoadName = road.Name,
                                    .IsMajor = shape <> Building.BuildingShapeTypes.Small,
                                    .IsCompound = shape = Building.BuildingShapeTypes.Compound,
                                    .BoundingBox = New Rectangle(cells.X * CellSize, cells.Y * CellSize, cells.Width * CellSize, cells.Height * CellSize)}
        Dim door As Point = road.Cell(p + alongSize \ 2, If(side < 0, road.Line - 1, road.Line + 2))
        b.EntryPoint = New Point(door.X * CellSize, door.Y * CellSize)
        For x = Math.Max(0, cells.Left - 1) To Math.Min(GridWidth - 1, cells.Right)
            For y = Math.Max(0, cells.Top - 1) To Math.Min(GridHeight - 1, cells.Bottom)
                If cells.Contains(x, y) Then
                    built(x, y) = True
                ElseIf map.GridInformation(x, y).Blocked = False Then
                    b.AdjacentTownBits.Add(map.GridInformation(x, y))
                    map.GridInformation(x, y).AdjacentBuilding = b
                End If
            Next
        Next
        b.ConnectedToRoad = CalculateStreetAddressForBuilding(b)
        map.Buildings.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' The house number comes from the door's cell along the street: odd on the side above or
    ''' left of it, even on the other, so "13 Elm Street" and "14 Elm Street" face each other.
    ''' </summary>
    Public Shared Function CalculateStreetAddressForBuilding(ByVal b As Building) As String
        Dim box As Rectangle = b.BoundingBox
        Dim door As Point = b.EntryPoint
        Dim along As Integer = door.X
        Dim oddSide As Boolean = True
        ' The door sits on the side that faces the street, which tells the street's direction.
        Select Case True
            Case door.Y = box.Top : oddSide = False
            Case door.Y = box.Bottom - CellSize
            Case door.X = box.Left : along = door.Y : oddSide = False
            Case Else : along = door.Y
        End Select
        Return ((along \ CellSize \ 2) * 2 + If(oddSide, 1, 2)).ToString & " " & b.RoadName
    End Function

#End Region

    ''' <summary>
    ''' New zombies walk into town where its streets leave the map.
    ''' </summary>
    Public Shared Function GetRandomOuterCell() As TownBit
        Dim entry As Point = GameMap.MajorEntries(RND.Next(0, GameMap.MajorEntries.Count - 1))
        Return GameMap.GridInformation(entry.X, entry.Y)
    End Function

    ''' <summary>
    ''' Positions are in pixels (BoundingBox, EntryPoint) or in cells (GridInformation, MajorEntries);
    ''' a pixel position divided by GridSize gives its cell.
    ''' </summary>
    Public Class TownMap
        Public Buildings As New List(Of Building)
        <Core.Save> Public GridSize As Integer
        Public GridInformation As TownBit(,)
        ''' <summary>
        ''' 255 where the way is open (the streets) and 0 where it is closed, the values of
        ''' PathFinder.CollisionGrid.
        ''' </summary>
        Public CollisionGrid As Byte(,)
        <Core.Save> Public MajorEntries As New List(Of Point)

        ''' <summary>
        ''' The grids go into the saved game cell by cell, column after column, with their width.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            saver.Save("Buildings", Buildings)
            If GridInformation Is Nothing OrElse CollisionGrid Is Nothing Then Exit Sub
            saver.Save("Width", GridInformation.GetLength(0))
            saver.Save("Cells", GridInformation.Cast(Of TownBit).ToList)
            saver.Save("Collision", CollisionGrid.Cast(Of Byte).ToList)
        End Sub

        ''' <summary>
        ''' Rebuilds the grids and ties each building to the cells in front of it.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of TownMap))
            Dim map = loader.GameObject, width = loader.Load(Of Integer)("Width")
            Dim cells = loader.Load(Of List(Of TownBit))("Cells"), collision = loader.Load(Of List(Of Byte))("Collision")
            map.Buildings = loader.Load(Of List(Of Building))("Buildings")
            If cells Is Nothing Then Exit Sub
            Dim height As Integer = cells.Count \ width
            ReDim map.GridInformation(width - 1, height - 1)
            ReDim map.CollisionGrid(width - 1, height - 1)
            For i = 0 To cells.Count - 1
                map.GridInformation(i \ height, i Mod height) = cells(i)
                map.CollisionGrid(i \ height, i Mod height) = collision(i)
            Next
            For Each b In map.Buildings
                For Each p In b.AdjacentPoints
                    b.AdjacentTownBits.Add(map.GridInformation(p.X, p.Y))
                    map.GridInformation(p.X, p.Y).AdjacentBuilding = b
                Next
            Next
        End Sub

        ''' <summary>
        ''' Once the locations and zombies are back, the buildings get their locations and the
        ''' cells their zombies.
        ''' </summary>
        Public Shared Sub PostLoadState(ByRef gameObject As Object)
            For Each b As Building In DirectCast(gameObject, TownMap).Buildings
                If b.LocationIndex <> -1 Then b.Location = LocationManager.Locations(b.LocationIndex)
            Next
            For Each z In ZombieManager.Zombies
                If z.CurrentTownBit IsNot Nothing Then z.CurrentTownBit.Zombies.Add(z)
            Next
        End Sub

        ''' <summary>
        ''' Runs once a simulated minute.
        ''' </summary>
        Public Sub FadeNoise()
            For Each tb As TownBit In GridInformation
                tb.FadeNoise()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One cell of the map. Cells inside buildings and between streets are Blocked; the others
    ''' carry the zombies, survivor groups and noise of the streets.
    ''' </summary>
    Public Class TownBit
        <Core.Save> Public Location As Point
        Public Property Zombies As New ZombieManager.ZombieCollection
        Public Survivors As New List(Of SurvivorManager.Survivor)
        Public DeadSurvivors As New List(Of SurvivorManager.Survivor)
        Public Items As New ItemManager.ItemCollection
        <Core.Save> Public Corpses As Integer
        <Core.Save> Public Blocked As Boolean
        <Core.Save> Public Noise As Single
        ''' <summary>
        ''' Scales how fast the noise fades; it goes back to 1 once the cell is quiet.
        ''' </summary>
        <Core.Save> Public NoiseFadeRate As Single = 1
        ''' <summary>
        ''' True for the minute after the cell grew louder.
        ''' </summary>
        Public IsLouder As Boolean
        Public AdjacentBuilding As Building
        Private _grewLouder As Boolean

        ''' <summary>
        ''' The cell's noise. Setting it with markLouder True counts a rise as the cell growing
        ''' louder, which IsLouder shows from the next fade.
        ''' </summary>
        Default Public Property NoiseValue(ByVal markLouder As Boolean) As Single
            Get
                Return Noise
            End Get
            Set(value As Single)
                If markLouder AndAlso value > Noise Then _grewLouder = True
                Noise = value
            End Set
        End Property

        ''' <summary>
        ''' Raises the noise here and, unless spotNoise, in the open cells around, falling off with
        ''' the distance: the reach is 2 cells at VeryLow up to 10 at VeryHigh. dampenPercentage (0
        ''' to 1) takes its share off. A cell already louder keeps its noise.
        ''' </summary>
        Public Sub MakeNoise(ByVal loudness As Loudness, ByVal spotNoise As Boolean, ByVal dampenPercentage As Single)
            Dim amount As Single = NoiseByLoudness(loudness) * (1 - dampenPercentage)
            Dim reach As Integer = If(spotNoise, 0, CInt(loudness) * 2)
            For Each tb In GetOpenBitsAround(reach)
                tb(True) = Math.Max(tb.Noise, CSng(amount * (1 - DistanceTo(tb) / (reach + 1))))
            Next
        End Sub

        Friend Sub FadeNoise()
            IsLouder = _grewLouder
            _grewLouder = False
            If Noise > 0 Then
                Noise = Math.Max(0, Noise - NoiseFadePerMinute * NoiseFadeRate)
                If Noise = 0 Then NoiseFadeRate = 1
            End If
        End Sub

        ''' <summary>
        ''' A cell counts when its squared distance in cells is at most radius × GridSize, the scale
        ''' GetZombiesInRadiusAroundLocation gives a building's width: with GridSize 16, radius 0.5
        ''' reaches about 2.8 cells.
        ''' </summary>
        Public Function GetZombiesInCellsInRadius(ByVal radius As Single, ByVal includeSelf As Boolean) As ZombieManager.ZombieCollection
            Dim found As New ZombieManager.ZombieCollection
            For Each tb In GetOpenBitsAround(Math.Sqrt(radius * GameMap.GridSize))
                If includeSelf OrElse tb IsNot Me Then found.AddRange(tb.Zombies)
            Next
            Return found
        End Function

        Public Function GetAllZombiesInBitAndAdjacentBits() As ZombieManager.ZombieCollection
            Dim found As New ZombieManager.ZombieCollection
            For Each tb In GetOpenBitsAround(1.5)
                found.AddRange(tb.Zombies)
            Next
            Return found
        End Function

        ''' <summary>
        ''' This cell, unless a neighbour is louder. Never Nothing.
        ''' </summary>
        Public Function GetLoudestAdjacentBit(ByVal exclude As TownBit) As TownBit
            Dim loudest As TownBit = Me
            For Each tb In GetAdjacentBits(exclude)
                If tb.Noise > loudest.Noise Then loudest = tb
            Next
            Return loudest
        End Function

        ''' <summary>
        ''' Nothing when no neighbouring cell is open.
        ''' </summary>
        Public Function GetRandomAdjacentBit(ByVal exclude As TownBit) As TownBit
            Dim bits As List(Of TownBit) = GetAdjacentBits(exclude)
            If bits.Count = 0 Then Return Nothing
            Return bits(RND.Next(0, bits.Count - 1))
        End Function

        ''' <summary>
        ''' The open cells of the eight around. At a dead end the excluded cell, the way back, is
        ''' kept as the only way on.
        ''' </summary>
        Private Function GetAdjacentBits(ByVal exclude As TownBit) As List(Of TownBit)
            Dim bits As List(Of TownBit) = GetOpenBitsAround(1.5)
            bits.Remove(Me)
            If bits.Count > 1 Then bits.Remove(exclude)
            Return bits
        End Function

        ''' <summary>
        ''' The open cells of GameMap within reach cells of this one, itself included when open.
        ''' </summary>
        Private Function GetOpenBitsAround(ByVal reach As Double) As List(Of TownBit)
            Dim bits As New List(Of TownBit)
            Dim grid As TownBit(,) = GameMap.GridInformation
            Dim r As Integer = CInt(Math.Floor(reach))
            For x = Math.Max(0, Location.X - r) To Math.Min(grid.GetUpperBound(0), Location.X + r)
                For y = Math.Max(0, Location.Y - r) To Math.Min(grid.GetUpperBound(1), Location.Y + r)
                    If grid(x, y).Blocked = False AndAlso DistanceTo(grid(x, y)) <= reach Then bits.Add(grid(x, y))
                Next
            Next
            Return bits
        End Function

        Private Function DistanceTo(ByVal tb As TownBit) As Double
            Return Math.Sqrt((tb.Location.X - Location.X) ^ 2 + (tb.Location.Y - Location.Y) ^ 2)
        End Function
    End Class

    ''' <summary>
    ''' A building on the map; LocationManager.PopulateTownMap gives each its Location.
    ''' ConnectedToRoad holds its street address, RoadName the street alone.
    ''' </summary>
    Public Class Building
        Public Location As LocationManager.Location
        ''' <summary>
        ''' The open cells touching the building: the stretch of street in front of it.
        ''' </summary>
        Public AdjacentTownBits As New List(Of TownBit)
        <Core.Save> Public IsCompound As Boolean
        <Core.Save> Public IsMajor As Boolean
        <Core.Save> Public RoadName As String
        <Core.Save> Public BoundingBox As Rectangle
        <Core.Save> Public BuildingShapeType As BuildingShapeTypes
        <Core.Save> Public ConnectedToRoad As String
        ''' <summary>
        ''' The door: the cell in the middle of the side facing the street, in pixels.
        ''' </summary>
        <Core.Save> Public EntryPoint As Point
        <Core.Save> Private _mapSymbols As New List(Of MapSymbolNames)
        ''' <summary>From the saved game, until the map ties the building up again.</summary>
        Friend LocationIndex As Integer = -1, AdjacentPoints As New List(Of Point)

        ''' <summary>The location and the cells in front go into the saved game by index and point.</summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            saver.Save("Location", LocationManager.Locations.IndexOf(Location))
            saver.Save("Adjacent", AdjacentTownBits.Select(Function(tb) tb.Location).ToList)
        End Sub

        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Building))
            loader.GameObject.LocationIndex = loader.Load(Of Integer)("Location")
            loader.GameObject.AdjacentPoints = loader.Load(Of List(Of Point))("Adjacent")
        End Sub

        Public Enum BuildingShapeTypes
            Small
            Large
            BigHorizontal
            BigVertical
            Compound
        End Enum

        ''' <summary>
        ''' Makes the noise in every cell in front of the building.
        ''' </summary>
        Public Sub MakeNoise(ByVal loudness As Loudness, ByVal spotNoise As Boolean, ByVal dampenPercentage As Single)
            For Each tb In AdjacentTownBits
                tb.MakeNoise(loudness, spotNoise, dampenPercentage)
            Next
        End Sub

        Public Function HasMapSymbol(ByVal symbol As MapSymbolNames) As Boolean
            Return _mapSymbols.Contains(symbol)
        End Function

        Public Sub AddMapSymbol(ByVal symbol As MapSymbolNames)
            If Not HasMapSymbol(symbol) Then _mapSymbols.Add(symbol)
        End Sub

        Public Sub RemoveMapSymbol(ByVal symbol As MapSymbolNames)
            _mapSymbols.Remove(symbol)
        End Sub

        Public Sub ClearAllMapSymbols(ByVal redraw As Boolean)
            _mapSymbols.Clear()
            If redraw Then InterfaceManager.GameWindow.ForceRedraw()
        End Sub

        ''' <summary>
        ''' Opens the building's cells to the path finder, so a path can start or end at its door.
        ''' </summary>
        Public Sub DisableCollision()
            SetCollision(255)
        End Sub

        Public Sub EnableCollision()
            SetCollision(0)
        End Sub

        Private Sub SetCollision(ByVal value As Byte)
            For x = BoundingBox.Left \ GameMap.GridSize To BoundingBox.Right \ GameMap.GridSize - 1
                For y = BoundingBox.Top \ GameMap.GridSize To BoundingBox.Bottom \ GameMap.GridSize - 1
                    GameMap.CollisionGrid(x, y) = value
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' LocationManager.PopulateTownMap hands this to the scripts' OverrideTownMapPopulator hook,
    ''' which lists in it the location types a town holds.
    ''' </summary>
    Public Class TownBuilder
        Public ReadOnly MandatoryLocations As New List(Of String)
        Public ReadOnly PrimaryLocations As New List(Of String)
        ''' <summary>
        ''' Location type to its weight among the secondary types.
        ''' </summary>
        Public ReadOnly SecondaryLocations As New Dictionary(Of String, Integer)

        Public Sub AddMandatoryLocation(ByVal locationName As String)
            MandatoryLocations.Add(locationName)
        End Sub

        Public Sub AddPrimaryLocation(ByVal locationName As String)
            PrimaryLocations.Add(locationName)
        End Sub

        Public Sub AddSecondaryLocation(ByVal locationName As String, ByVal weight As Integer)
            SecondaryLocations(locationName) = weight
        End Sub
    End Class

End Class
