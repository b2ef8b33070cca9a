''' <summary>
''' Playing as the game window joins it: a new game made by the load worker and opened on day one,
''' its tasks and turns, saving and continuing, and its end.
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
        ' The periodic events' chances (an explorer stumbling on a zombie and dying ends the
        ' turn's tasks) are not what the tests check, so no turn of theirs runs them.
        DebugManager.GeneralDebugOptions.DisableEvents = True
    End Sub

    ''' <summary>The load worker's path, new or saved game, then the game window opens on it.</summary>
    Friend Shared Sub MakeGame(loading As Boolean, Optional mode As GameManager.GameModes = GameManager.GameModes.Rescue)
        StartUpOnce()
        GameManager.ClearGame()
        ' What a load outside the worker left waiting would be finished on this game's map.
        DataManager.GameObjectsWaitingPostLoad.Clear()
        SurvivorManager.OccupationsDatabase.Clear()
        SurvivorManager.LoadJobs()
        DataManager.LoadingGame = loading
        If Not loading Then EditorTests.Run(GetType(GameManager), "SetGameMode", mode)
        CType(EditorTests.Member(GetType(GameManager), "GameLoadWorker"), ComponentModel.BackgroundWorker).WorkerReportsProgress = True
        EditorTests.Run(GetType(GameManager), "GameLoadWorker_DoWork", Nothing, New ComponentModel.DoWorkEventArgs(Nothing))
        InterfaceManager.GameWindow.OpenGame()
    End Sub

    ''' <summary>
    ''' Waits, with the window's messages served, until done or 60 s pass; a message box is closed.
    ''' A modal loop, not DoEvents: that one does not return while the animator's frames keep coming.
    ''' </summary>
    Friend Shared Sub WaitFor(done As Func(Of Boolean))
        Dim dismiss = DebugTests.DismissMessageBoxes(), until = Date.Now.AddSeconds(60)
        Using waiter As New Windows.Forms.Form With {.ShowInTaskbar = False, .StartPosition = Windows.Forms.FormStartPosition.Manual, .Location = New Drawing.Point(-200, -200), .Size = New Drawing.Size(10, 10)},
              check As New Windows.Forms.Timer With {.Interval = 20}
            AddHandler check.Tick, Sub() If done() OrElse Date.Now > until Then waiter.Close()
            AddHandler waiter.Shown, Sub() check.Start()
            waiter.ShowDialog()
        End Using
        dismiss.Dispose()
    End Sub

    ''' <summary>Ends the turn with the watch and waits for the simulation's end.</summary>
    Private Shared Sub EndTurn()
        EditorTests.Run(InterfaceManager.GameWindow, "EndTurn")
        WaitFor(Function() Not EventsManager.IsSimulationRunning)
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

    <Fact>
    Public Sub ASurvivorOnATaskAndTheWatchAdvanceTheClockAndWriteTheTask()
        MakeGame(False)
        Dim s = GameState.Survivors.AllSurvivors.First
        InterfaceManager.GameWindow.ShowTaskMenu(s)
        InterfaceManager.SharedContextMenu.Items.Cast(Of Windows.Forms.ToolStripItem).First(Function(i) i.Text.StartsWith("CreateDistraction")).PerformClick()
        Assert.Equal("CreateDistraction", s.AssignedToTask.Name)
        Dim before = GameState.Time.Now, entries = DiaryManager.DiaryEntries.Count
        EndTurn()
        Assert.Equal(before.AddHours(1), GameState.Time.Now)
        Assert.Contains(DiaryManager.DiaryEntries.Skip(entries).OfType(Of DiaryManager.StaticDiaryEntry), Function(e) e.StaticText.Contains(s.Name & " created a minor distraction"))
    End Sub

    <Fact>
    Public Sub ATaskItsOnlySurvivorLeavesIsNoLongerRun()
        MakeGame(False)
        Dim s = GameState.Survivors.AllSurvivors.First
        For Each pick In {True, False}
            InterfaceManager.GameWindow.ShowTaskMenu(s)
            InterfaceManager.SharedContextMenu.Items.Cast(Of Windows.Forms.ToolStripItem).First(Function(i) i.Text.StartsWith("CreateDistraction") = pick).PerformClick()
        Next
        Assert.NotEqual("CreateDistraction", s.AssignedToTask.Name)
        Assert.DoesNotContain(s.Location.ActiveTasks, Function(t) t.Name = "CreateDistraction")
    End Sub

    <Fact>
    Public Sub TwoSurvivorsBarricadingQuicklyTakeAnEntranceEachAndKeepAtIt()
        MakeGame(False)
        Dim home = GameState.Locations.StartingLocation, pair = home.Survivors.Take(2).ToList
        ' No barricades in the house yet: chairs to break into some, so that neither runs out of material.
        home.AddItem(ItemManager.ItemDatabase.GetItemWithName("Chair").Clone(True))
        home.AddItem(ItemManager.ItemDatabase.GetItemWithName("Chair").Clone(True))
        For Each s In pair
            InterfaceManager.GameWindow.ShowTaskMenu(s)
            InterfaceManager.SharedContextMenu.Items.Cast(Of Windows.Forms.ToolStripItem).First(Function(i) i.Text.StartsWith("BarricadeEntrances")).PerformClick()
        Next
        Dim task = pair(0).AssignedToTask
        Assert.Equal("fast", task.GetDynamicVariableObject(Of String)("barricade_strategy"))
        ' One tick, at the turn's end: the first breaks a chair (a barricade put up by a lucky roll could
        ' reorder the entrances), so the second picks from the entrances as the first found them.
        task.TickInterval = 60
        EndTurn()
        Assert.All(pair, Sub(s) Assert.Same(task, s.AssignedToTask))
        Dim picks = pair.Select(Function(s) s.GetCustomTaskValue(Of LocationManager.Location.Entrance)(task, "!current_entrance")).ToList
        Assert.All(picks, Sub(e) Assert.Contains(e, home.Entrances))
        Assert.NotSame(picks(0), picks(1))
    End Sub

    <Fact>
    Public Sub ASavedGameContinuesWithTheSameSurvivorsAndDay()
        MakeGame(False)
        EndTurn()
        Dim names = GameState.Survivors.AllSurvivors.Select(Function(s) s.Name).ToList, now = GameState.Time.Now
        InterfaceManager.GameWindow.LeaveForMainMenu()
        Assert.Empty(GameState.Survivors.AllSurvivors)
        MakeGame(True)
        Assert.Equal(names, GameState.Survivors.AllSurvivors.Select(Function(s) s.Name).ToList)
        Assert.Equal(now, GameState.Time.Now)
    End Sub

    <Fact>
    Public Sub AGameSavedAfterAnotherInTheSameRunContinues()
        ' The first game's task is counted by the scripts' tracker with its place.
        ASurvivorOnATaskAndTheWatchAdvanceTheClockAndWriteTheTask()
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(False)
        Dim now = GameState.Time.Now
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(True)
        Assert.Equal(now, GameState.Time.Now)
    End Sub

    <Fact>
    Public Sub AGameOfAnotherModeAfterALeftOneIsSavedWithItsOwnRescueItemsAndContinues()
        MakeGame(False, GameManager.GameModes.Rescue)
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(False, GameManager.GameModes.Repair)
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(True)
        Dim inGame = RescueItemManager.RescueItemDatabase.Values.Where(Function(r) r.IsInGame).ToList
        Assert.NotEmpty(inGame)
        Assert.All(inGame, Sub(r) Assert.Equal("repair", r.RescueItemGroup))
    End Sub

    <Fact>
    Public Sub ARescueItemFoundBeforeASaveIsFoundAfterContinueAndItsLocationHoldsIt()
        MakeGame(False)
        Dim held = Function() CType(GameState.Globals("RescueLocationDictionary"), Dictionary(Of LocationManager.Location, RescueItemManager.RescueItem))
        Dim place = held().First, index = LocationManager.Locations.IndexOf(place.Key)
        place.Value.Discover(False)
        InterfaceManager.GameWindow.LeaveForMainMenu()
        Assert.Empty(GameState.RescueItems.Discovered)
        MakeGame(True)
        Assert.Contains(place.Value, GameState.RescueItems.Discovered)
        Assert.Same(place.Value, held()(LocationManager.Locations(index)))
    End Sub

    <Fact>
    Public Sub ARaidLoadoutWeaponLeftByABreachIsInTheLoadoutOnceAfterContinue()
        MakeGame(False)
        Dim home = GameState.Locations.StartingLocation, gun = home.GetAllItems.First(Function(i) i.PrimaryItemType = ItemManager.Item.GameItemTypes.Weapon AndAlso Not i.Stacks)
        GameWindow.ToggleLoadoutItem(LocationManager.RaidActions.Breach, gun)
        ' As a group that breached the house with it left it in the rooms and in the breach's list.
        home.EquipmentBroughtForBreach.Add(gun)
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(True)
        Assert.Single(ItemManager.EquipmentLoadouts(LocationManager.RaidActions.Breach))
    End Sub

    <Fact>
    Public Sub LosingEverySurvivorEndsTheGameWithTheStatisticsPage()
        MakeGame(False)
        DataManager.SaveGame()
        For Each s In GameState.Survivors.AllSurvivors.ToList
            s.Kill("test")
        Next
        EndTurn()
        Assert.Equal(GameManager.GameVictoryStates.Lost, GameManager.GameVictoryState)
        WaitFor(Function() InterfaceManager.GameViewState = InterfaceManager.GameViewStates.EndGame)
        Assert.Equal(InterfaceManager.GameViewStates.EndGame, InterfaceManager.GameViewState)
        Assert.NotEmpty(GameManager.RecordKeeper.FinalGameStatistics)
        Assert.False(IO.File.Exists(DataManager.SavedGamePath))
    End Sub

    <Fact>
    Public Sub ASecondNewcomerAfterAnAcceptedOneIsShown()
        MakeGame(False)
        ' One survivor and newcomers to find, as a survive game has.
        For Each s In GameState.Survivors.AllSurvivors.Skip(1).ToList
            s.Kill("test")
        Next
        SurvivorManager.GenerateSurvivorPool()
        For Each s In SurvivorManager.SurvivorPool.Take(2).ToList
            ' Found at the house, as the scripts' search finds a newcomer.
            s.CustomValues("found_location") = GameState.Locations.StartingLocation
            s.CustomValues("discoverers") = New SurvivorManager.SurvivorCollection
            s.CustomValues("attracted") = True
            SurvivorManager.PreparePoolSurvivorForNewSurvivorView(s)
            InterfaceManager.GameWindow.NewSurvivorView.SetNewSurvivor(s)
            ' The story on their page.
            Assert.NotEmpty(SurvivorManager.GetNewSurvivorBiography(s))
            InterfaceManager.GameWindow.NewSurvivorView.Decide(True)
        Next
        ' Left as a player leaves, so that the next game shows none of their photos.
        InterfaceManager.GameWindow.LeaveForMainMenu()
    End Sub

    <Fact>
    Public Sub ANewGameAfterALostOneHasItsDilemmasSetUpAndItsTurnsRun()
        ' Survive games, whose start sets up the scripts' survivor pool.
        MakeGame(False, GameManager.GameModes.Survive)
        EndTurn()
        GameManager.LoseGame()
        InterfaceManager.GameWindow.LeaveForMainMenu()
        MakeGame(False, GameManager.GameModes.Survive)
        ' Day one is written.
        Assert.NotEmpty(DiaryManager.DiaryEntries)
        Assert.Equal(False, GameState.Globals("GirlScout_Bitten"))
        Assert.Equal(0, GameState.Globals("RainDuration"))
        Dim s = GameState.Survivors.AllSurvivors.First, hunger = s.Hunger
        EndTurn()
        Assert.NotEqual(hunger, s.Hunger)
    End Sub

    <Fact>
    Public Sub AMilitaryAttackWhoseHourHasPassedIsCalledOffWithoutABomb()
        MakeGame(False)
        EndTurn()
        GameState.Globals("Outpost_Completed") = True
        GameState.Globals("next_military_attack_date") = GameState.Time.Now.AddHours(-1)
        Dim start = GameState.Locations.StartingLocation, survivors = start.Survivors.Count
        DataManager.ScriptsAssembly.GetType("ZafehouseScript_OutpostEvents").GetMethod("PeriodicEvent_OutpostEvents_OnTrigger").Invoke(Nothing, {GameState.Time.Now})
        Assert.False(start.Inaccessible)
        Assert.Equal(survivors, start.Survivors.Count)
        Assert.Null(GameState.Globals("next_military_attack_date"))
    End Sub

    <Fact>
    Public Sub ASaboteurFindsNothingToSabotageWhereNoEntranceIsFullyBarricaded()
        MakeGame(False, GameManager.GameModes.Survive)
        Dim start = GameState.Locations.StartingLocation, entries = DiaryManager.DiaryEntries.Count
        Assert.DoesNotContain(start.Entrances, Function(e) e.BarricadeStrength = e.MaxBarricadeStrength)
        Dim unlock = DataManager.ScriptsAssembly.GetType("Tortevik.ZafehouseScript_PoolEvents").GetMethod("TriggerUnlockResult")
        Assert.Equal(False, unlock.Invoke(Nothing, {start, "Rex"}))
        Assert.Equal(entries, DiaryManager.DiaryEntries.Count)
    End Sub

    ''' <summary>The game is put away, so that other tests find no town of it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GameManager.ClearGame()
    End Sub

End Class

''' <summary>
''' A repair game's end, in a process of its own: the scripts are loaded once, for the mode of the first
''' game played, and only a repair game's load registers the task that leaves town.
''' </summary>
<Collection("Game state")>
Public Class RepairEndTests
    Implements IDisposable

    <Fact>
    Public Sub ASurvivorLeavingTownAloneAsTheOneLeftBehindShootsEndsTheGame()
        PlayTests.MakeGame(False, GameManager.GameModes.Repair)
        Dim home = GameState.Locations.StartingLocation, driver = home.Survivors.First
        ' The vehicle found at the house and repaired, and the map found.
        GameState.Globals("VehicleLocation") = home
        Dim parts = CType(GameState.Globals("VehiclePartsInstallationProgress"), Dictionary(Of String, Integer))
        For Each part In parts.Keys.ToList
            parts(part) = 100
        Next
        RescueItemManager.RescueItemDatabase("RepairMap").Discover(False)
        ' A handgun and a round found at the house for those left behind, all of the least acumen.
        home.AddItem(ItemManager.ItemDatabase.GetItemWithName("Handgun").Clone(True))
        home.AddItem(ItemManager.ItemDatabase.GetItemWithName("9mm round").Clone(True))
        For Each i In home.GetAllItems
            i.MarkAsFound(home)
        Next
        For Each s In home.Survivors
            s.Statistics.Acumen.BaseValue = 0
        Next
        InterfaceManager.GameWindow.ShowTaskMenu(driver)
        InterfaceManager.SharedContextMenu.Items.Cast(Of Windows.Forms.ToolStripItem).First(Function(i) i.Text.StartsWith("LeaveTown")).PerformClick()
        EditorTests.Run(InterfaceManager.GameWindow, "EndTurn")
        PlayTests.WaitFor(Function() Not EventsManager.IsSimulationRunning)
        Assert.Null(EditorTests.Member(GetType(EventsManager), "SimulationError"))
        Assert.True(GameManager.IsGameOver)
        Assert.Contains(" fired at the ", GameManager.WinGameText & GameManager.LoseGameText)
    End Sub

    ''' <summary>The game is put away, so that other tests find no town of it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GameManager.ClearGame()
    End Sub

End Class
