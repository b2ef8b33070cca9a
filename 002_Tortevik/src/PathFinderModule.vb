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
        ' The map's grid holds PathFinder's own values (255 open, 0 closed), and the search only reads it.
        Dim finder As New PathFinder With {.GridDivider = map.GridSize, .CollisionGrid = map.CollisionGrid}
        Return finder.FindPath(start, finish)
    End Function

End Module
