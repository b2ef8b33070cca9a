''' <summary>
''' The game window's views besides the diary: moving, dilemmas, new survivors, supplies, and the
''' diary read back from the main menu.
''' </summary>
Public Class ViewsTests
    Private ReadOnly Home As New LocationManager.Location With {.Name = "Police station"}

    Public Sub New()
        InterfaceManager.HandwritingFont = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontBold = SystemFonts.DefaultFont
        InterfaceManager.HandwritingFontLarge = SystemFonts.DefaultFont
        DataManager.GameUserDataPath = IO.Path.GetTempPath
        DiaryManager.DiaryEntries.Clear()
        MapManager.GameMap = New MapManager.TownMap
        If InterfaceManager.GameWindow Is Nothing Then
            ' Loaded as the game loads it, which makes the diary's Map widget.
            InterfaceManager.GameWindow = New GameWindow
            GetType(Windows.Forms.Form).GetMethod("OnLoad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(InterfaceManager.GameWindow, {EventArgs.Empty})
        End If
        Home.Rooms.Add(New LocationManager.Location.Room)
        LocationManager.Locations = New List(Of LocationManager.Location) From {Home}
    End Sub

    Private Function SurvivorAtHome(name As String) As SurvivorManager.Survivor
        Dim s As New SurvivorManager.Survivor With {.Name = name, .Occupation = New SurvivorManager.Occupation}
        Home.Survivors.Add(s)
        s.RefreshLocationCache()
        Return s
    End Function

    <Fact>
    Public Sub ADilemmasChoiceRunsItsScriptWritesTheDiaryAndGivesTheDiaryBack()
        Dim ran As Boolean
        Dim choice As New EventsManager.Dilemma("Help", "Tests", Function(ByRef d As EventsManager.Dilemma) "Help them",
                                                 Function(ByRef d As EventsManager.Dilemma)
                                                     ran = d.Location Is Home
                                                     Return "We helped them."
                                                 End Function)
        Dim dilemma As New EventsManager.Dilemma With {.Location = Home}
        dilemma.ChildDilemmas.Add(choice)
        GameState.Dilemmas.ActiveDilemmas.Add(dilemma)
        EventsManager.CurrentDilemma = dilemma

        InterfaceManager.GameWindow.ChooseDilemmaOption(choice)

        Assert.True(ran)
        Assert.Empty(GameState.Dilemmas.ActiveDilemmas)
        Assert.Equal(InterfaceManager.GameViewStates.Diary, InterfaceManager.GameViewState)
        DiaryManager.DoDiaryUpdate()
        Assert.Contains("We helped them.", DiaryManager.DiaryEntries.OfType(Of DiaryManager.StaticDiaryEntry).Select(Function(e) e.StaticText))
    End Sub

    <Fact>
    Public Sub AnAcceptedSurvivorJoinsWithWhatTheyCarryAndARejectedOneDoesNot()
        Dim offered As New ItemManager.Item("Tin of beans", "Tins of beans")
        Dim offer As SurvivorManager.OnNewSurvivorItemsCreatedEventHandler = Sub(s, ByRef items, ByRef clue) items.Add(offered)
        Dim join As SurvivorManager.OnNewSurvivorAcceptedEventHandler = Sub(s, items, clue)
                                                                             SurvivorManager.AddSurvivorToGame(s, Home)
                                                                             Home.AddItem(items.First)
                                                                         End Sub
        AddHandler SurvivorManager.OnNewSurvivorItemsCreated, offer
        AddHandler SurvivorManager.OnNewSurvivorAccepted, join
        Dim ann As New SurvivorManager.Survivor With {.Name = "Ann"}, bob As New SurvivorManager.Survivor With {.Name = "Bob"}
        Try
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
    Public Sub AnEquippedWeaponIsCarriedAndLeavesTheSupplies()
        Dim s = SurvivorAtHome("Cy")
        Dim axe As New ItemManager.Item("Test axe", "Test axes")
        axe.AddProperty(New ItemManager.Item.WeaponProperties With {.AccuracyNear = 5})
        Home.AddItem(axe)

        GameWindow.EquipSurvivor(s)

        Assert.Contains(axe, s.Items)
        Assert.DoesNotContain(axe, Home.GetAllItems)
    End Sub

    <Fact>
    Public Sub ADiaryReadBackHoldsTheExportedPages()
        DiaryManager.CreateNewDay()
        DiaryManager.AddEntry(Home, "We raided the school.")
        DiaryManager.DoDiaryUpdate()
        Dim file As String = IO.Path.GetTempFileName
        DiaryManager.Export(file, Nothing)
        DiaryManager.DiaryEntries.Clear()

        DiaryManager.Import(file)

        Assert.Contains("We raided the school.", DiaryManager.Renderer.Pages.SelectMany(Function(p) p.Items).Select(Function(i) i.Text))
    End Sub
End Class
