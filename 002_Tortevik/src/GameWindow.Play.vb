''' <summary>
''' The play in the game window: the diary's open page, the survivors' tasks offered from their
''' photos, the watch that ends the turn, the system menu and the end page.
''' </summary>
Partial Public Class GameWindow
    ''' <summary>Where the diary's open page lies, over a sheet of paper.</summary>
    Private Shared ReadOnly PageLocation As New Point(300, 84)
    ''' <summary>The system menu's and the end page's widgets.</summary>
    Private PlayWidgets As New List(Of Widget)

    ''' <summary>
    ''' Day one of a new game: the scripts' start routines, the starting items and the first page.
    ''' </summary>
    Private Sub StartPlay()
        RemoveHandler InterfaceManager.StateChangeCompleted, AddressOf ViewChanged
        AddHandler InterfaceManager.StateChangeCompleted, AddressOf ViewChanged
        If Not DataManager.LoadingGame AndAlso Not InterfaceManager.DiaryReadingMode Then
            ' The town map, the supplies and the tasks' conditions start at the survivors' house.
            SetSelectedLocation(GameState.Locations.StartingLocation)
            EventsManager.DoFirstEvents()
        End If
    End Sub

    ''' <summary>The view's own drawing, under the widgets.</summary>
    Private Sub DrawView()
        ' The other views draw themselves into GameView (RenderView); the system menu and the end page darken it.
        If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.SystemMenu OrElse InterfaceManager.GameViewState = InterfaceManager.GameViewStates.EndGame Then
            DX9Renderer.PaintToGraphics(FrameArea, Color.Black, 0.85F)
            Exit Sub
        ElseIf InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.Diary Then
            Exit Sub
        End If
        DX9Renderer.PaintToGraphics(New Rectangle(PageLocation, DiaryManager.DiaryRenderer.PageSize), Color.FromArgb(236, 226, 200))
        DiaryManager.Renderer.Draw(PageLocation)
    End Sub

    Private Sub PlayKeyDown(key As Keys)
        Select Case key
            Case Keys.Left, Keys.PageUp
                InterfaceManager.PlayTurnPageAnimation(InterfaceManager.PageTurnDirection.Backwards)
            Case Keys.Right, Keys.PageDown
                InterfaceManager.PlayTurnPageAnimation(InterfaceManager.PageTurnDirection.Forwards)
            Case Keys.Escape
                If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.Diary Then
                    If Not EventsManager.IsSimulationRunning Then InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.SystemMenu)
                ElseIf InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.EndGame Then
                    InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary)
                End If
            Case Keys.F12
                DX9Renderer.TakePNGScreenshot(Me)
        End Select
        ForceRedraw()
    End Sub

    ''' <summary>The watch ends the turn: an hour of the town goes by.</summary>
    Private Sub EndTurn()
        If InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.Diary OrElse GameManager.IsGameOver OrElse InterfaceManager.DiaryReadingMode Then Exit Sub
        EventsManager.StartSimulation(60)
    End Sub

    ''' <summary>
    ''' With social sharing on, a written entry clicked on the diary's page is offered to be posted,
    ''' unless a post is under way or the entry was shared already.
    ''' </summary>
    Private Sub pn_Game_MouseClick(sender As Object, e As MouseEventArgs) Handles pn_Game.MouseClick
        Dim r = DiaryManager.Renderer
        If Not GameManager.GameOptions.EnableSocialMediaIntegration OrElse InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.Diary OrElse r.ViewingPageIndex < 0 OrElse r.ViewingPageIndex >= r.Pages.Count Then Exit Sub
        Dim item = r.Pages(r.ViewingPageIndex).Items.FirstOrDefault(Function(i) TypeOf i.Entry Is DiaryManager.StaticDiaryEntry AndAlso i.Bounds.Contains(e.X - PageLocation.X, e.Y - PageLocation.Y))
        If item Is Nothing OrElse SocialMediaManager.PostingInProgress OrElse SocialMediaManager.CheckIfDiaryEntryAlreadyShared(item.Entry) Then Exit Sub
        If MessageBox.Show("Share this diary entry on Facebook?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        item.Entry.SocialPostInProgress = True
        SocialMediaManager.ShareDiaryEntryViaFacebook(item.Entry)
    End Sub

#Region "Task view"
    ''' <summary>
    ''' The tasks the survivor can be set to where they are (idle tasks they choose themselves),
    ''' each with a dot coloured by the survivor's stars for it; the one chosen is the
    ''' survivor's task until it is done.
    ''' </summary>
    Public Sub ShowTaskMenu(s As SurvivorManager.Survivor)
        If InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.Diary OrElse EventsManager.IsSimulationRunning OrElse s.Dead OrElse s.Location Is Nothing Then Exit Sub
        InterfaceManager.SharedContextMenuConfigurer.Clear()
        ' The tasks' conditions read the selected location.
        SetSelectedLocation(s.Location)
        For Each template In TaskManager.TaskDatabase.Values.Where(Function(t) Not t.IsIdleTask AndAlso Not t.IsRestTask).ToList
            Dim task As TaskManager.Task = template.Clone
            task.Location = s.Location
            task.AssignedSurvivors.Add(s)
            If Not task.ConditionsMet Then Continue For
            Dim stars As Integer = TaskManager.GetStarCountForTaskForSurvivor(s, task)
            Dim colour As Color = InterfaceManager.ColourFromPercentage(stars, 5)
            InterfaceManager.SharedContextMenuConfigurer.AddItem(task.Name & " " & New String("*"c, stars), New TaskView.TaskWidgetData With {.colorData = colour}, Sub() AssignTask(s, task))
            ' The renderer leaves white items without their dot, and the menu's items are white.
            InterfaceManager.SharedContextMenu.Items(InterfaceManager.SharedContextMenu.Items.Count - 1).ForeColor = colour
        Next
        InterfaceManager.SharedContextMenu.Show(pn_Game, pn_Game.PointToClient(Cursor.Position))
    End Sub

    ''' <summary>
    ''' The survivor leaves their task for this one, joining whoever already does it there. A task
    ''' left with nobody leaves the location's active tasks.
    ''' </summary>
    Private Shared Sub AssignTask(s As SurvivorManager.Survivor, task As TaskManager.Task)
        s.StopPerformingIdleTask()
        For Each t In s.Location.ActiveTasks.ToList
            If t.AssignedSurvivors.Remove(s) AndAlso t.AssignedSurvivors.Count = 0 Then s.Location.ActiveTasks.Remove(t)
        Next
        Dim same = s.Location.ActiveTasks.FirstOrDefault(Function(t) t.Name = task.Name)
        If same Is Nothing Then s.Location.ActiveTasks.Add(task) Else same.AssignedSurvivors.Add(s)
    End Sub
#End Region

#Region "System menu and end page"
    ''' <summary>The system menu's and the end page's widgets come with their view and go with it.</summary>
    Private Sub ViewChanged(state As InterfaceManager.GameViewStates, previous As InterfaceManager.GameViewStates)
        For Each w In PlayWidgets
            SyncLock WidgetManager.Widgets
                WidgetManager.Widgets.Remove(w)
            End SyncLock
        Next
        PlayWidgets.Clear()
        Select Case state
            Case InterfaceManager.GameViewStates.SystemMenu
                AddViewWidget("Return to the diary", New Point(380, 300), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary))
                AddViewWidget("Save and leave for the main menu", New Point(380, 360), AddressOf LeaveForMainMenu)
            Case InterfaceManager.GameViewStates.EndGame
                Dim highlights As New List(Of Widget.Highlight)
                Dim text As String = If(GameManager.GameVictoryState = GameManager.GameVictoryStates.Won, GameManager.WinGameText, GameManager.LoseGameText) & Environment.NewLine & Environment.NewLine
                Dim statistics = AddViewWidget(text & GameManager.RecordKeeper.FinalStatisticsToString(highlights), New Point(100, 40), Nothing)
                statistics.Size = New Size(700, 620)
                For Each h In highlights
                    h.Start += text.Length
                    statistics.Highlights.Add(h)
                Next
                AddViewWidget("Leave for the main menu", New Point(100, 680), AddressOf LeaveForMainMenu)
        End Select
        ForceRedraw()
    End Sub

    Private Function AddViewWidget(text As String, location As Point, action As Action) As Widget
        Dim w As New Widget("View_" & PlayWidgets.Count, pn_Game, location) With {.Size = New Size(400, 40), .Font = InterfaceManager.HandwritingFont, .Text = text, .TextColour = Color.White}
        If action IsNot Nothing Then
            w.EnableGlowOnHover()
            AddHandler w.Click, Sub() action()
        End If
        PlayWidgets.Add(w)
        Return w
    End Function

    ''' <summary>
    ''' The game is saved (unless it is over) and put away, and the main menu comes back, offering
    ''' to continue it.
    ''' </summary>
    Public Sub LeaveForMainMenu()
        If Not GameManager.IsGameOver AndAlso Not InterfaceManager.DiaryReadingMode Then DataManager.SaveGame()
        Hide()
        SurvivorWidgetGroups.Clear()
        ConsolidateSurvivorPhotoWidgets()
        InterfaceManager.DiaryReadingMode = False
        InterfaceManager.ResetGameViewState()
        ViewChanged(InterfaceManager.GameViewStates.Diary, InterfaceManager.GameViewStates.Diary)
        GameManager.ClearGame()
        InterfaceManager.MainWindow.ShowMainMenu()
    End Sub
#End Region

End Class
