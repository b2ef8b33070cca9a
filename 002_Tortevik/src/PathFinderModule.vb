''' <summary>
''' Paths across the town map for survivors on the move.
''' </summary>
Public Module PathFinderModule

    ''' <summary>
    ''' The way from start to finish (map positions) through the open cells of the town map's
    ''' collision grid, start first. Empty when the two are not connected.
    ''' </summary>
    Public Function CreatePath(start As Point, finish As Point) As List(Of Point)
        Dim map As MapManager.TownMap = MapManager.GameMap
        Dim finder As New PathFinder With {.GridDivider = map.GridSize,
            .CollisionGrid = New Byte(map.CollisionGrid.GetUpperBound(0), map.CollisionGrid.GetUpperBound(1)) {}}
        For x = 0 To map.CollisionGrid.GetUpperBound(0)
            For y = 0 To map.CollisionGrid.GetUpperBound(1)
                If map.CollisionGrid(x, y) Then finder.CollisionGrid(x, y) = 255
            Next
        Next
        Return finder.FindPath(start, finish)
    End Function

End Module
