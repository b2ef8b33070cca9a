''' <summary>
''' The game window's views besides the diary: moving, dilemmas, new survivors, supplies, and the
''' diary read back from the main menu.
''' </summary>
Public Class ViewsTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own Home, with the one room
    ''' the constructor adds.
    ''' </summary>
    Private ReadOnly Home As New LocationManager.Location With {.Name = "Police station"}

    ''' <summary>
    ''' This runs before each test and resets the shared managers it touches.
    ''' </summary>
    Public Sub New()
        ' All three handwriting fonts are set to the system default font.
        InterfaceManager.HandwritingFont = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontBold = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontLarge = SystemFonts.DefaultFont
        DataManager.GameUserDataPath = IO.Path.GetTempPath
        ' The diary is cleared so each test sees only the entries it writes.
        DiaryManager.DiaryEntries.Clear()
        MapManager.GameMap = New MapManager.TownMap
        ' The game window is made once and then shared by every test that follows.
        If InterfaceManager.GameWindow Is Nothing Then
            ' Loaded as the game loads it, which makes the diary's Map widget.
            InterfaceManager.GameWindow = New GameWindow
            GetType(Windows.Forms.Form).GetMethod("OnLoad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(InterfaceManager.GameWindow, {EventArgs.Empty})
        End If
        Home.Rooms.Add(New LocationManager.Location.Room)
        ' Home becomes the only location.
        LocationManager.Locations = New List(Of LocationManager.Location) From {Home}
    End Sub

    ''' <summary>
    ''' Runs after each test and empties the move groups and the location list that the tests fill.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SurvivorManager.SurvivorMoveGroups.Clear()
        LocationManager.Locations = New List(Of LocationManager.Location)
    End Sub

    Private Function SurvivorAtHome(name As String) As SurvivorManager.Survivor
        ' The survivor is given an Occupation, and the survivor's location cache is refreshed once
        ' they are in Home's list.
        Dim s As New SurvivorManager.Survivor With {.Name = name, .Occupation = New SurvivorManager.Occupation}
        Home.Survivors.Add(s)
        s.RefreshLocationCache()
        Return s
    End Function

    <Fact>
    Public Sub AGroupSentToALocationWithZombiesArrivesAndTheBattleIsWrittenInTheDiary()
        ' The scripts write the battle; their arrival, which needs all their tasks, stands aside
        ' for one that leads the group in by the front door.
        Dim scripts As Type = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Scripts.dll")).GetType("CoreFunctions")
        ' Both battle processors are the script's own methods, bound as delegates to these
        ' signatures.
        EventsManager.ExternalDelegates.SetBattleResultProcessor([Delegate].CreateDelegate(GetType(EventsManager.ExternalDelegates.BattleResultProcessorDelegate), scripts.GetMethod("ProcessBattleResultsForLocation")))
        EventsManager.ExternalDelegates.SetPreBattleSetupProcessor([Delegate].CreateDelegate(GetType(EventsManager.ExternalDelegates.PreBattleSetupForLocationDelegate), scripts.GetMethod("PreBattleSetupForLocation")))
        ' -1 is not one of the actions set here, so the later assertion can tell that the arrival
        ' processor actually ran.
        Dim raid As LocationManager.RaidActions = -1
        EventsManager.ExternalDelegates.SetArrivingSurvivorsProcessor(Function(arriving, origin, destination, action, pool, cell, returning, original)
                                                                          raid = action
                                                                          ' The group always enters through the first
                                                                          ' entrance, so it arrives in the room that entrance
                                                                          ' leads to.
                                                                          Return destination.Entrances(0).LeadsToRoom
                                                                      End Function)
        ' As MapManagerTests: a town whose spare building rolls a large house throws, and another is
        ' made; the locations of the towns given up stay in the list, so the destination is one of the map's.
        Do
            Try
                ' A town that throws KeyNotFoundException is dropped and another one is generated.
                MapManager.GameMap = MapManager.GenerateTownMap()
            Catch ex As KeyNotFoundException
            End Try
        Loop While MapManager.GameMap.MajorEntries.Count <= 5
        ' The destination is the first building that has a location other than the safehouse.
        Dim dest = MapManager.GameMap.Buildings.First(Function(b) b.Location IsNot Nothing AndAlso b.Location IsNot LocationManager.Safehouse).Location
        Dim hall As New LocationManager.Location.Room
        dest.Rooms.Add(hall)
        dest.Entrances.Add(New LocationManager.Location.Entrance With {.LeadsToRoom = hall})
        dest.DiscoveryState = LocationManager.DiscoveryStates.Investigated
        ' A single zombie waits in the hall, so arriving there leads to a battle.
        hall.Zombies.Add(New ZombieManager.Zombie(True) With {.AccuracyPenalty = 1})
        Dim s As New SurvivorManager.Survivor With {.Name = "Ann", .Occupation = New SurvivorManager.Occupation}
        LocationManager.Safehouse.Survivors.Add(s)
        s.RefreshLocationCache()

        With InterfaceManager.GameWindow
            .MoveGroup.Add(s)
            .MoveAction = LocationManager.RaidActions.Assault
            .SendMoveGroup(dest)
        End With
        ' Movement is stepped at most 200 times, stopping as soon as Ann is at the destination.
        For i = 1 To 200
            If dest.Survivors.Contains(s) Then Exit For
            SurvivorManager.MoveSurvivors()
        Next
        ' The turn's end lets the location fight again.
        dest.DisableCombatAtLocationForTurn = False
        ' Battle state left from earlier is cleared before the ten simulation ticks.
        BattleManager.Reset()
        For i = 1 To 10
            BattleManager.DoBattleSimulationTickForLocation(dest)
        Next
        ' A new day is opened, the battle's entries are created, and the update moves them into
        ' DiaryEntries.
        DiaryManager.CreateNewDay()
        BattleManager.CreateBattleDiaryEntries()
        DiaryManager.DoDiaryUpdate()

        Assert.Equal(LocationManager.RaidActions.Assault, raid)
        Assert.Contains(s, hall.Survivors)
        Assert.Contains(DiaryManager.DiaryEntries.OfType(Of DiaryManager.StaticDiaryEntry), Function(e) e.LocationName = dest.Name AndAlso e.StaticText.Length > 0)
    End Sub

    <Fact>
    Public Sub ADilemmasChoiceRunsItsScriptWritesTheDiaryAndGivesTheDiaryBack()
        Dim ran As Boolean
        ' The choice is made with a name, a source, a function for its label, and a function that
        ' runs the outcome and returns the diary text.
        Dim choice As New EventsManager.Dilemma("Help", "Tests", Function(ByRef d As EventsManager.Dilemma) "Help them",
                                                 Function(ByRef d As EventsManager.Dilemma)
                                                     ran = d.Location Is Home
                                                     Return "We helped them."
                                                 End Function)
        ' The parent dilemma at Home holds the choice and is both active and current, as when it
        ' is on screen.
        Dim dilemma As New EventsManager.Dilemma With {.Location = Home}
        dilemma.ChildDilemmas.Add(choice)
        GameState.Dilemmas.ActiveDilemmas.Add(dilemma)
        EventsManager.CurrentDilemma = dilemma

        InterfaceManager.GameWindow.ChooseDilemmaOption(choice)

        Assert.True(ran)
        ' Choosing an option removes the dilemma from the active list.
        Assert.Empty(GameState.Dilemmas.ActiveDilemmas)
        Assert.Equal(InterfaceManager.GameViewStates.Diary, InterfaceManager.GameViewState)
        ' The update writes the pending outcome text into DiaryEntries.
        DiaryManager.DoDiaryUpdate()
        Assert.Contains("We helped them.", DiaryManager.DiaryEntries.OfType(Of DiaryManager.StaticDiaryEntry).Select(Function(e) e.StaticText))
    End Sub

    <Fact>
    Public Sub AnAcceptedSurvivorJoinsWithWhatTheyCarryAndARejectedOneDoesNot()
        Dim offered As New ItemManager.Item("Tin of beans", "Tins of beans")
        ' Every new survivor is offered a tin of beans.
        Dim offer As SurvivorManager.OnNewSurvivorItemsCreatedEventHandler = Sub(s, ByRef items, ByRef clue) items.Add(offered)
        ' Accepting adds the survivor to the game at Home and puts the first offered item there
        ' too.
        Dim join As SurvivorManager.OnNewSurvivorAcceptedEventHandler = Sub(s, items, clue)
                                                                             SurvivorManager.AddSurvivorToGame(s, Home)
                                                                             Home.AddItem(items.First)
                                                                         End Sub
        AddHandler SurvivorManager.OnNewSurvivorItemsCreated, offer
        AddHandler SurvivorManager.OnNewSurvivorAccepted, join
        Dim ann As New SurvivorManager.Survivor With {.Name = "Ann"}, bob As New SurvivorManager.Survivor With {.Name = "Bob"}
        Try
            ' Ann is accepted and Bob is rejected; each one is put in the pool before being shown.
            For Each s In {ann, bob}
                SurvivorManager.SurvivorPool.Add(s)
                InterfaceManager.GameWindow.NewSurvivorView.SetNewSurvivor(s)
                InterfaceManager.GameWindow.NewSurvivorView.Decide(s Is ann)
            Next
        Finally
            RemoveHandler SurvivorManager.OnNewSurvivorItemsCreated, offer
            RemoveHandler SurvivorManager.OnNewSurvivorAccepted, join
        End Try
        Assert.Contains(ann, Home.Survivors)
        Assert.Contains(ann, SurvivorManager.Survivors)
        Assert.Contains(offered, Home.GetAllItems)
        Assert.DoesNotContain(bob, Home.Survivors)
        Assert.DoesNotContain(bob, SurvivorManager.Survivors)
        Assert.Equal(InterfaceManager.GameViewStates.Diary, InterfaceManager.GameViewState)
    End Sub

    <Fact>
    Public Sub ARejectedSurvivorIsToldWhatTheyCarriedAsAnAcceptedOneIs()
        ' As the scripts: the offer notes what the survivor carries, and the rejection names it.
        Dim offer As SurvivorManager.OnNewSurvivorItemsCreatedEventHandler = Sub(s, ByRef items, ByRef clue) s.CustomValues("items_carried") = ItemManager.Item.GameItemTypes.Food
        ' This is set only if the rejection handler runs.
        Dim named As Object = Nothing
        ' On rejection the handler reads back the value that the offer stored on the survivor.
        Dim reject As SurvivorManager.OnNewSurvivorRejectedEventHandler = Sub(s) named = s.CustomValues("items_carried")
        AddHandler SurvivorManager.OnNewSurvivorItemsCreated, offer
        AddHandler SurvivorManager.OnNewSurvivorRejected, reject
        Try
            InterfaceManager.GameWindow.NewSurvivorView.SetNewSurvivor(New SurvivorManager.Survivor With {.Name = "Bob"})
            InterfaceManager.GameWindow.NewSurvivorView.Decide(False)
        Finally
            RemoveHandler SurvivorManager.OnNewSurvivorItemsCreated, offer
            RemoveHandler SurvivorManager.OnNewSurvivorRejected, reject
        End Try
        ' The rejection sees the item type noted when the items were offered.
        Assert.Equal(ItemManager.Item.GameItemTypes.Food, named)
    End Sub

    <Fact>
    Public Sub ALoadoutSetInTheSuppliesGoesWithARaidInItsPool()
        ' Cy is at Home and will be the raid's one survivor.
        Dim s = SurvivorAtHome("Cy")
        Dim axe As New ItemManager.Item("Test axe", "Test axes")
        axe.AddProperty(New ItemManager.Item.WeaponProperties With {.AccuracyNear = 5})
        Home.AddItem(axe)
        ' One stack of 12 rounds, which must travel as a whole.
        Home.AddItem(New ItemManager.Item("Test round", "Test rounds") With {.Stacks = True, .Quantity = 12})
        Dim school As New LocationManager.Location With {.Name = "School"}

        ' Each supply's "+" in the supplies view.
        For Each i In Home.GetAllItems.ToList
            ' A copy of the item list is walked while each item is toggled into the Breach
            ' loadout.
            GameWindow.ToggleLoadoutItem(LocationManager.RaidActions.Breach, i)
        Next
        With InterfaceManager.GameWindow
            .MoveAction = LocationManager.RaidActions.Breach
            .MoveGroup.Add(s)
            .SendMoveGroup(school)
        End With
        ' A group from Home to the school is built directly, and the private
        ' SortOutSurvivorMoveGroupItems fills its pool.
        Dim group As New SurvivorManager.SurvivorGroup With {.StartLocation = Home, .EndLocation = school}
        EditorTests.Run(GetType(SurvivorManager), "SortOutSurvivorMoveGroupItems", group)

        Assert.Contains(axe, group.ItemPool)
        ' The stack keeps its quantity of 12 in the pool.
        Assert.Equal(12, group.ItemPool.GetItemWithName("Test round").Quantity)
        ' Everything in the loadout has left Home.
        Assert.Empty(Home.GetAllItems)
    End Sub

    <Fact>
    Public Sub ADiaryReadBackHoldsTheExportedPages()
        DiaryManager.CreateNewDay()
        DiaryManager.AddEntry(Home, "We raided the school.")
        DiaryManager.DoDiaryUpdate()
        ' A new empty temp file receives the export.
        Dim file As String = IO.Path.GetTempFileName
        DiaryManager.Export(file, Nothing)
        ' Clearing the diary leaves the imported file as the only source of the pages.
        DiaryManager.DiaryEntries.Clear()

        DiaryManager.Import(file)

        ' The text must appear among the items of the renderer's pages.
        Assert.Contains("We raided the school.", DiaryManager.Renderer.Pages.SelectMany(Function(p) p.Items).Select(Function(i) i.Text))
    End Sub
End Class
