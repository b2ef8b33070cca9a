Partial Public Class GameManager

    ''' <summary>
    ''' Puts away the game played, each manager clearing its own part, so that another game can be
    ''' made or the saved one loaded in its place.
    ''' </summary>
    Public Shared Sub ClearGame()
        EventsManager.ClearGame()
        LocationManager.ClearGame()
        SurvivorManager.ClearGame()
        ZombieManager.ClearGame()
        GameState.ClearGame()
        SurvivorManager.SurvivorPool.Clear()
        SurvivorManager.DeadSurvivors.Clear()
        MapManager.GameMap = Nothing
        DiaryManager.DiaryEntries.Clear()
        ItemManager.GameModeStartingItems.Clear()
        SurvivorCausesOfDeath.Clear()
        _gameOver = False
        _victoryState = GameVictoryStates.None
        DataManager.ResultsSent = False
    End Sub

End Class
