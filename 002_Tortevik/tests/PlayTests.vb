''' <summary>
''' Playing as the game window joins it: a new game made by the load worker and opened on day one.
''' </summary>
<Collection("Game state")>
Public Class PlayTests
    Implements IDisposable

    Private Shared Started As Boolean

    ''' <summary>The game started once, as from its main menu.</summary>
    Private Shared Sub StartUpOnce()
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "PlayTests")).FullName
        If Started Then Exit Sub
        Started = True
        Call New Main().Show()
        ' A dilemma waits for the player's choice, which is not these tests' part.
        DebugManager.GeneralDebugOptions.DisableDilemmas = True
    End Sub

    ''' <summary>The load worker's path, new or saved game, then the game window opens on it.</summary>
    Private Shared Sub MakeGame(loading As Boolean, Optional mode As GameManager.GameModes = GameManager.GameModes.Rescue)
        StartUpOnce()
        GameManager.ClearGame()
        SurvivorManager.OccupationsDatabase.Clear()
        SurvivorManager.LoadJobs()
        ' The scripts set up their item sets once a run; each test's new game is a run of its own.
        Dim itemSets = AppDomain.CurrentDomain.GetAssemblies.Select(Function(a) a.GetType("ItemSetHelper")).FirstOrDefault(Function(t) t IsNot Nothing)
        itemSets?.GetField("initialised", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        DataManager.LoadingGame = loading
        If Not loading Then EditorTests.Run(GetType(GameManager), "SetGameMode", mode)
        CType(EditorTests.Member(GetType(GameManager), "GameLoadWorker"), ComponentModel.BackgroundWorker).WorkerReportsProgress = True
        EditorTests.Run(GetType(GameManager), "GameLoadWorker_DoWork", Nothing, New ComponentModel.DoWorkEventArgs(Nothing))
        InterfaceManager.GameWindow.OpenGame()
    End Sub

    <Theory>
    <InlineData(GameManager.GameModes.Rescue)>
    <InlineData(GameManager.GameModes.Repair)>
    <InlineData(GameManager.GameModes.Survive)>
    Public Sub ANewGameReachesDayOneWithSurvivorsItemsAndATown(mode As GameManager.GameModes)
        MakeGame(False, mode)
        Assert.Equal(mode, GameManager.CurrentGameMode)
        Assert.NotEmpty(GameState.Survivors.AllSurvivors)
        Assert.True(MapManager.GameMap.Buildings.Count > 5)
        Assert.NotEmpty(GameState.Locations.StartingLocation.GetAllItems)
        Assert.Contains(DiaryManager.DiaryEntries, Function(e) TypeOf e Is DiaryManager.DiaryDay)
        Assert.Contains(DiaryManager.DiaryEntries, Function(e) TypeOf e Is DiaryManager.StaticDiaryEntry)
    End Sub

    ''' <summary>The game is put away, so that other tests find no town of it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GameManager.ClearGame()
    End Sub

End Class
