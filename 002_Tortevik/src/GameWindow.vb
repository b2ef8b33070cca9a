''' <summary>
''' The game's window. The renderer presents each frame into pn_Game: the image of the current view
''' (GameView), the candle glow over the diary, the visible widgets of pn_Game and the screen
''' effects. The views themselves fill GameView and the widgets; the window keeps the survivors'
''' photos and the watch, routes the mouse to the widgets and the keys held to the scripts through
''' InterfaceManager.RaiseOnInterfaceKeyDownEvent.
''' </summary>
Public Class GameWindow
    ''' <summary>The image of the current view, drawn first in each frame.</summary>
    Public GameView As DX9Renderer.TexturePlus
    Public mapFadeValue As Integer
    Public IsMapVisible As Boolean
    ''' <summary>Set when move groups leave a location, so that the town map redraws its origin tiles.</summary>
    Public RefreshOriginTexture As Boolean
    ''' <summary>The photo widgets of the survivors in the game. Lock it to change it.</summary>
    Public SurvivorWidgetGroups As New Dictionary(Of SurvivorManager.Survivor, SurvivorWidgetGroup)
    Public NewSurvivorView As New NewSurvivorViewControl
    Public Shared GameToolTip As New GameToolTipControl
    ''' <summary>The survivor whose photo the mouse is over, or Nothing.</summary>
    Public OverSurvivor As SurvivorManager.Survivor

    Private Shared ReadOnly FrameArea As New Rectangle(0, 0, 1024, 768)
    ''' <summary>Every key, True while it is held; the scripts' chords read it.</summary>
    Private KeysHeld As New Dictionary(Of Keys, Boolean)
    Private Watch As Widget
    ''' <summary>The darkness over the view while FadeView lightens it, 255 to 0.</summary>
    Private _fade As Integer
    Private LastFrame As Integer

    Public Class SurvivorWidgetGroup
        Public Survivor As SurvivorManager.Survivor
        Public PhotoWidget As Widget
    End Class

    ''' <summary>The view of a survivor who asks to join.</summary>
    Public Class NewSurvivorViewControl
        Public Survivor As SurvivorManager.Survivor

        Public Sub SetNewSurvivor(s As SurvivorManager.Survivor)
            Survivor = s
            ' What each of the group would start with them, should they join (AddPoolSurvivorToGame).
            SurvivorManager.StoredRelationshipScoresForNewSurvivor.Clear()
            For Each other In GameState.Survivors.LivingSurvivors
                SurvivorManager.StoredRelationshipScoresForNewSurvivor(other) = SurvivorManager.GetNewRelationshipScore(s, other)
            Next
            InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.NewSurvivor)
        End Sub
    End Class

    ''' <summary>The tooltip the views show over the game.</summary>
    Public Class GameToolTipControl
        Inherits ToolTip

        Public Sub Clear()
            If InterfaceManager.GameWindow IsNot Nothing Then Hide(InterfaceManager.GameWindow.pn_Game)
        End Sub
    End Class

    Public Class TaskView
        ''' <summary>Carried in a task's menu item; the menu renderer draws a dot of its colour.</summary>
        Public Class TaskWidgetData
            Public colorData As Color
        End Class
    End Class

    Private Sub GameWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Main.ApplyWindowMode(Me, pn_Game)
        For Each k As Keys In [Enum].GetValues(GetType(Keys))
            KeysHeld(k) = False
        Next
        Watch = New Widget("Watch", pn_Game, New Point(16, 696)) With {.Size = New Size(110, 30), .Font = InterfaceManager.DigitalFont, .TextColour = Color.FromArgb(192, 0, 0)}
        Watch.EnableGlowOnHover()
        AddHandler Watch.Click, Sub() EndTurn()
        InitialiseViews()
        AddHandler InterfaceManager.Animator.CompletedAnimations, AddressOf AnimationsReported
    End Sub

    ''' <summary>
    ''' Opens the window on the game just made or loaded: the frames go to pn_Game, and every
    ''' survivor has a photo.
    ''' </summary>
    Public Sub OpenGame()
        DX9Renderer.SetPresentHandle(pn_Game.Handle)
        Show()
        For Each s In GameState.Survivors.AllSurvivors
            If Not SurvivorWidgetGroups.ContainsKey(s) Then CreateWidgetGroupForSurvivor(s)
        Next
        ConsolidateSurvivorPhotoWidgets()
        StartPlay()
        ' The view, and the diary's ways out of it, as the game opens; the last game may have left another.
        RenderView()
        DoWatchUpdate(True)
    End Sub

    Private Sub GameWindow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        InterfaceManager.MainWindow.Close()
    End Sub

#Region "Frame"
    ''' <summary>
    ''' The renderer owns pn_Game, which paints nothing itself: a frame is drawn on each report of
    ''' the animator, at most one every 15 ms.
    ''' </summary>
    Private Sub AnimationsReported(animations As List(Of String))
        If Visible AndAlso Environment.TickCount - LastFrame >= 15 Then DrawFrame()
    End Sub

    Private Sub DrawFrame()
        If Not DX9Renderer.CanRender Then Exit Sub
        DX9Renderer.StartDrawing()
        If GameView IsNot Nothing Then DX9Renderer.DrawToGraphics(GameView, GameView.GetBounds, Point.Empty)
        DrawView()
        If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.Diary Then InterfaceManager.DrawCandleGlow()
        WidgetManager.QueueWidgets(pn_Game)
        InterfaceManager.DrawShake()
        InterfaceManager.DrawLightning()
        If _fade > 0 Then DX9Renderer.PaintToGraphics(FrameArea, Color.Black, _fade / 255.0F)
        DX9Renderer.EndDrawing(Nothing, FrameArea, FrameArea)
        ' Counted from the frame's end: a frame slower than 15 ms still leaves the reports between frames cheap.
        LastFrame = Environment.TickCount
    End Sub

    ''' <summary>
    ''' Draws a frame at once, on the window's thread; with redirection on, it becomes a snapshot.
    ''' </summary>
    Public Sub ForceRedraw()
        If InvokeRequired Then
            Invoke(New MethodInvoker(AddressOf DrawFrame))
        Else
            DrawFrame()
        End If
    End Sub

    ''' <summary>Lets the view come up out of black.</summary>
    Public Sub FadeView()
        _fade = 255
        InterfaceManager.Animator.AddNewAnimation("FadeView", Function()
                                                                  _fade = Math.Max(0, _fade - 4)
                                                                  Return _fade = 0
                                                              End Function)
        InterfaceManager.Animator.PlayAnimation("FadeView")
    End Sub

    Public Function GetActivePages() As Control
        Return pn_Game
    End Function
#End Region

#Region "Mouse and keys"
    Private Sub pn_Game_MouseMove(sender As Object, e As MouseEventArgs) Handles pn_Game.MouseMove
        WidgetManager.MouseMove(e.Location)
        FixOverSurvivorFlag()
    End Sub

    Private Sub pn_Game_MouseUp(sender As Object, e As MouseEventArgs) Handles pn_Game.MouseUp
        Dim w As Widget = WidgetManager.GetWidgetAt(e.Location)
        If w IsNot Nothing AndAlso e.Button = MouseButtons.Left Then w.PerformClick()
    End Sub

    Private Sub GameWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        SetKeyHeld(e, True)
        InterfaceManager.RaiseOnInterfaceKeyDownEvent(KeysHeld)
        PlayKeyDown(e.KeyCode)
    End Sub

    Private Sub GameWindow_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        SetKeyHeld(e, False)
    End Sub

    ''' <summary>Keys let go in another window, such as a script's message box, are held no more.</summary>
    Private Sub GameWindow_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        For Each k In KeysHeld.Keys.ToList
            KeysHeld(k) = False
        Next
    End Sub

    ''' <summary>The modifiers count as keys of their own, as the chords name them (Keys.Shift).</summary>
    Private Sub SetKeyHeld(e As KeyEventArgs, held As Boolean)
        KeysHeld(e.KeyCode) = held
        KeysHeld(Keys.Shift) = e.Shift
        KeysHeld(Keys.Control) = e.Control
        KeysHeld(Keys.Alt) = e.Alt
    End Sub
#End Region

#Region "Watch"
    ''' <summary>
    ''' Sets the watch to the game's time, the simulation's while a turn runs; force also redraws now.
    ''' </summary>
    Public Sub DoWatchUpdate(force As Boolean)
        If Watch Is Nothing Then Exit Sub
        Dim t As Date = If(EventsManager.IsSimulationRunning, EventsManager.GetBufferedSimulationTime, GameState.Time.Now)
        Watch.Text = t.ToString(If(GameManager.GameOptions.MilitaryTimeFormat, "HH:mm", "h:mm tt"), InterfaceManager.DefaultCultureInfo)
        If force Then ForceRedraw()
    End Sub

    ''' <summary>The watch glows when the mouse comes over it, inviting the end of the turn.</summary>
    Public Sub DoWatchGlow()
        If Watch IsNot Nothing Then Watch.EnableGlowOnHover()
    End Sub
#End Region

#Region "Survivors' photos"
    Public Sub CreateWidgetGroupForSurvivor(s As SurvivorManager.Survivor)
        Dim g As New SurvivorWidgetGroup With {.Survivor = s, .PhotoWidget = New Widget("Photo_" & s.Name, pn_Game, Point.Empty, s.RenderedSurvivorPortrait)}
        AddHandler g.PhotoWidget.Click, Sub() ShowTaskMenu(s)
        SyncLock SurvivorWidgetGroups
            SurvivorWidgetGroups(s) = g
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops the photos of survivors who have left the game and lines up the rest down the right
    ''' edge, closer together as there are more.
    ''' </summary>
    Public Sub ConsolidateSurvivorPhotoWidgets()
        Dim photos As New List(Of Widget)
        SyncLock SurvivorWidgetGroups
            For Each g In SurvivorWidgetGroups.Values
                photos.Add(g.PhotoWidget)
            Next
        End SyncLock
        SyncLock WidgetManager.Widgets
            WidgetManager.Widgets.RemoveAll(Function(w) w.Name.StartsWith("Photo_") AndAlso w.Parent Is pn_Game AndAlso Not photos.Contains(w))
        End SyncLock
        For i = 0 To photos.Count - 1
            Dim b As Rectangle = photos(i).Bounds
            photos(i).Location = New Point(FrameArea.Width - b.Width - 8, 8 + i * Math.Min(b.Height + 4, (FrameArea.Height - b.Height - 16) \ Math.Max(1, photos.Count - 1)))
        Next
    End Sub

    Public Sub HideSurvivorPhotos()
        For Each g In SurvivorWidgetGroups.Values.ToArray
            g.PhotoWidget.Hide()
        Next
    End Sub

    Public Sub ShowSurvivorPhotos()
        For Each g In SurvivorWidgetGroups.Values.ToArray
            g.PhotoWidget.Show()
        Next
    End Sub

    Public Sub ResetSurvivorPhotoMouseStates()
        For Each g In SurvivorWidgetGroups.Values.ToArray
            g.PhotoWidget.ResetMouseState()
        Next
    End Sub

    ''' <summary>Sets OverSurvivor from the photos the mouse is over.</summary>
    Public Sub FixOverSurvivorFlag()
        OverSurvivor = Nothing
        For Each g In SurvivorWidgetGroups.Values.ToArray
            If g.PhotoWidget.MouseOver Then OverSurvivor = g.Survivor
        Next
    End Sub

    ''' <summary>Puts each photo back in step with its survivor's portrait, which bears the name.</summary>
    Public Sub UpdateSurvivorText()
        For Each g In SurvivorWidgetGroups.Values.ToArray
            If g.Survivor.RenderedSurvivorPortrait IsNot Nothing Then g.PhotoWidget.Texture = g.Survivor.RenderedSurvivorPortrait
        Next
    End Sub

    ''' <summary>Places the survivor's token on the town map at the entrance of its location.</summary>
    Public Sub RepositionTokenForSurvivor(s As SurvivorManager.Survivor)
        If s.Location IsNot Nothing AndAlso s.Location.Building IsNot Nothing Then s.TokenDrawPoint = s.Location.Building.EntryPoint
        s.RepositionToken = False
    End Sub
#End Region

#Region "Views"
    Public Sub SetSelectedLocation(l As LocationManager.Location)
        GameState.Locations.SelectedLocation = l
        InterfaceManager.LastSelectedLocation = l
    End Sub

    ''' <summary>With show, the current dilemma's page comes up.</summary>
    Public Sub ConfigureDilemmaWidgets(show As Boolean)
        If show Then InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Dilemma)
    End Sub

    ''' <summary>Brings the diary back, at the page of the latest events.</summary>
    Public Sub TurnToEventsPage()
        If InterfaceManager.GameViewState <> InterfaceManager.GameViewStates.Diary Then InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary)
        DiaryManager.Renderer.ViewingPageIndex = DiaryManager.Renderer.EventsPageIndex
    End Sub

    Public Sub PlayTurnPageAnimation(direction As InterfaceManager.PageTurnDirection)
        If DiaryManager.Renderer.TurnPage(direction) Then ForceRedraw()
    End Sub

    ''' <summary>Switches between the diary and the new survivor's view.</summary>
    Public Sub ToggleSurvivorViewMode()
        If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.NewSurvivor Then
            InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary)
        Else
            InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.NewSurvivor)
        End If
    End Sub

    ''' <summary>The relationships view draws its lines between the survivors again here.</summary>
    Public Sub CreateSurvivorRelationshipTexture()
        RenderView()
    End Sub

    ''' <summary>The supplies view forgets where the mouse was over its lists here.</summary>
    Public Sub ResetSupplyViewMousePositions()
        For Each w In ViewWidgets
            w.ResetMouseState()
        Next
    End Sub

    ''' <summary>The victory items view hands the diary back here.</summary>
    Public Sub FinaliseShiftFromVictoryItemScreen()
        ShowSurvivorPhotos()
    End Sub
#End Region

End Class
