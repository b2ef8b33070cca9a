Imports System.Windows.Forms

''' <summary>
''' The debug log and the debug window's tabs.
''' </summary>
<Collection("Game state")>
Public Class DebugTests

    ''' <summary>
    ''' A shortcut to EditorTests.Member, which reads a member of an object or type by name.
    ''' </summary>
    Private Shared Function Member(o As Object, name As String) As Object
        Return EditorTests.Member(o, name)
    End Function

    ''' <summary>Closes every message box that opens until the timer is disposed, so that none halts the run.</summary>
    Friend Shared Function DismissMessageBoxes() As Timer
        ' A Windows Forms timer ticks on the UI thread through the message loop. That loop keeps
        ' running while a modal message box is shown, so the 50 ms tick can close the box.
        Dim dismiss As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler dismiss.Tick, Sub()
                                     ' ToArray takes a snapshot, because closing a form changes
                                     ' OpenForms during the loop.
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                                         If f.GetType.Name = "MessageBoxForm" Then f.Close()
                                     Next
                                 End Sub
        Return dismiss
    End Function

    Private Shared Function ShowDebugWindowAt(tab As String) As DebugWindow
        Dim window As New DebugWindow
        ' The window is shown before its tab is chosen, and the TabControl and tab are found by
        ' field name. Callers dispose the window.
        window.Show()
        CType(Member(window, "tc_DebugOptions"), TabControl).SelectedTab = Member(window, tab)
        Return window
    End Function

    <Fact>
    Public Sub LogWriteReachesLogTxtAndTheOutputTabAndRotatesPastOneMiB()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        DataManager.GameUserDataPath = folder
        ' VB array bounds are inclusive, so New Byte(1048576) writes 1048577 bytes, one past 1
        ' MiB, which must trigger the rotation.
        IO.File.WriteAllBytes(folder & "\log.txt", New Byte(1048576) {})
        ' A new debug window gives the log an output tab to write to.
        InterfaceManager.Debugger = New DebugWindow

        DebugManager.Log.Write("Survivor arrived")
        ' LogTimerTick is run directly instead of waiting for its timer, so the write is handled
        ' at once.
        EditorTests.Run(GetType(DebugManager), "LogTimerTick", Nothing, EventArgs.Empty)

        ' The old file keeps all 1048577 bytes as log.old.txt, and log.txt starts again with the
        ' new line.
        Assert.Equal(1048577, New IO.FileInfo(folder & "\log.old.txt").Length)
        Assert.Contains("Survivor arrived", IO.File.ReadAllText(folder & "\log.txt"))
        ' The output tab shows the line with a full stop added.
        Assert.Contains("Survivor arrived.", CType(Member(InterfaceManager.Debugger, "tb_Debug"), RichTextBox).Text)
        InterfaceManager.Debugger.Dispose()
    End Sub

    <Fact>
    Public Sub AddItemsCheatPutsTheChosenCountAtTheSelectedLocation()
        Dim axe As New ItemManager.Item("Test axe", "Test axes")
        axe.AddProperty(New ItemManager.Item.WeaponProperties)
        ' The axe is registered in the item database, with WeaponProperties, before the window
        ' opens.
        ItemManager.ItemDatabase.AddOne(axe)
        Dim place As New LocationManager.Location
        place.Rooms.Add(New LocationManager.Location.Room)
        ' The cheat targets the selected location, which has a single room.
        GameState.Locations.SelectedLocation = place

        Dim window = ShowDebugWindowAt("tp_Cheats")
        CType(Member(window, "cb_AddItemList"), ComboBox).SelectedItem = "Test axe"
        CType(Member(window, "nup_AddItemCount"), NumericUpDown).Value = 3
        CType(Member(window, "btn_AddItem"), Button).PerformClick()
        window.Dispose()

        ' Exactly three items named Test axe across the location show the spin box's count was
        ' used.
        Assert.Equal(3, place.GetAllItems.Where(Function(i) i.Name = "Test axe").Count)
    End Sub

    <Fact>
    Public Sub MagicDebugEntryRunsItsMethod()
        Dim window = ShowDebugWindowAt("tp_Cheats")
        Dim entries As ComboBox = Member(window, "cb_MagicDebug")
        ' The combo lists MethodInfo objects. The one named AddEmptyListToGlobals is chosen, and
        ' Button3 runs it.
        entries.SelectedItem = entries.Items.Cast(Of Reflection.MethodInfo).First(Function(m) m.Name = "AddEmptyListToGlobals")
        CType(Member(window, "Button3"), Button).PerformClick()
        window.Dispose()

        ' The method is expected to store an empty ItemCollection under TestGlobal.
        Assert.IsType(Of ItemManager.ItemCollection)(GameState.Globals("TestGlobal"))
    End Sub

    ''' <summary>
    ''' Trigger dilemma hands the dilemma to the next turn's simulation, which brings it up with the
    ''' variables of the selected location; its choice runs and the turn goes on.
    ''' </summary>
    <Fact>
    Public Sub TriggerDilemmaBringsTheDilemmaUpInTheNextTurn()
        ' Builds a game and turns dilemmas on before the trigger.
        PlayTests.MakeGame(False)
        DebugManager.GeneralDebugOptions.DisableDilemmas = False
        Dim window = ShowDebugWindowAt("tp_Cheats")
        CType(Member(window, "cb_Dilemmas"), ComboBox).SelectedItem = "GirlScout"
        CType(Member(window, "btn_TriggerDilemma"), Button).PerformClick()
        ' No "[Cheat]" text may appear in the debug output after the click.
        Assert.DoesNotContain("[Cheat]", CType(Member(window, "tb_Debug"), RichTextBox).Text)
        window.Dispose()

        ' EndTurn is run by name on the game window, and WaitFor then polls until the simulation
        ' raises the dilemma.
        EditorTests.Run(InterfaceManager.GameWindow, "EndTurn")
        PlayTests.WaitFor(Function() EventsManager.CurrentDilemma IsNot Nothing)
        Assert.Equal("GirlScout", EventsManager.CurrentDilemma.ShortDescription)
        ' The dilemma's arriving_ss variable holds as many survivors as the selected location has.
        Assert.Equal(GameState.Locations.SelectedLocation.Survivors.Count, CType(EventsManager.CurrentDilemma.Variables("arriving_ss"), SurvivorManager.SurvivorCollection).Count)
        ' Choosing the first option lets the simulation finish the turn.
        InterfaceManager.GameWindow.ChooseDilemmaOption(EventsManager.CurrentDilemma.ChildDilemmas(0))
        PlayTests.WaitFor(Function() Not EventsManager.IsSimulationRunning)
        Assert.False(EventsManager.IsSimulationRunning)
    End Sub

    <Fact>
    Public Sub ImpromptuSimulationReportsItsResults()
        ' Without the game's data the name lists announce their failure in a message box.
        Dim dismiss = DismissMessageBoxes()
        ' Each name list gets one name, and an occupation, the injuries and a low-value crushing
        ' club are registered for the simulation.
        RandomNameGenerator.RandomFirstNamesM.Add("Tom")
        RandomNameGenerator.RandomFirstNamesF.Add("Ann")
        RandomNameGenerator.RandomLastNames.Add("Smith")
        SurvivorManager.OccupationsDatabase("Tester") = New SurvivorManager.Occupation
        BattleManagerTests.AddInjuries()
        Dim club As New ItemManager.Item("Test club", "Test clubs") With {.ItemValue = ItemManager.Item.GameItemValues.Low}
        Dim blunt As Object = New ItemManager.Item.WeaponProperties With {.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing, .MaxTargets = 1}
        ' blunt is typed Object, and its variable integers are initialised before the club takes
        ' it.
        ItemManager.InitialiseVariableIntegersForObject(blunt)
        club.AddProperty(blunt)
        ItemManager.ItemDatabase.AddOne(club)

        Dim window = ShowDebugWindowAt("tp_Impromptu")
        CType(Member(window, "nup_Iterations"), NumericUpDown).Value = 3
        ' Three iterations are set before running, and the results box is read before the window
        ' is disposed.
        CType(Member(window, "btn_RunImpromptuSim"), Button).PerformClick()
        Dim results As String = CType(Member(window, "tb_SimResults"), TextBox).Text
        window.Dispose()
        ' Disposing the timer stops the message-box dismissal.
        dismiss.Dispose()

        ' The report begins with the iteration count and includes the enemies killed.
        Assert.StartsWith("Iterations: 3", results)
        Assert.Contains("Enemies killed:", results)
    End Sub

End Class
