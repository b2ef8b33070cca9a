Partial Public Class GameManager

    ''' <summary>
    ''' Puts away the game played, each manager clearing its own part, so that another game can be
    ''' made or the saved one loaded in its place.
    ''' </summary>
    Public Shared Sub ClearGame()
        ' The Globals first: the dilemmas' set-up in EventsManager.ClearGame writes its own.
        GameState.ClearGame()
        EventsManager.ClearGame()
        LocationManager.ClearGame()
        SurvivorManager.ClearGame()
        ZombieManager.ClearGame()
        CustomContentManager.ClearGame()
        SurvivorManager.SurvivorPool.Clear()
        SurvivorManager.DeadSurvivors.Clear()
        RandomNameGenerator.GeneratedNames.Clear()
        MapManager.GameMap = Nothing
        DiaryManager.DiaryEntries.Clear()
        RescueItemManager.ClearGame()
        ItemManager.GameModeStartingItems.Clear()
        ItemManager.EquipmentLoadouts.Clear()
        SurvivorCausesOfDeath.Clear()
        _gameOver = False
        EventsManager.EngageSimulation()
        _victoryState = GameVictoryStates.None
        DataManager.ResultsSent = False
        RecordKeeper.Clear()
        InterfaceManager.InitialiseSurvivorTokens()
        StartDate = Nothing
        CurrentDate = Nothing
    End Sub

    Partial Public Class RecordKeeper
        ''' <summary>The records of the game put away, so that the next one starts its own.</summary>
        Friend Shared Sub Clear()
            Values.Clear()
            ScoreCollections.Clear()
            CombatActivities.Clear()
            FinalGameStatistics.Clear()
            CustomValues.Clear()
        End Sub
    End Class

End Class
