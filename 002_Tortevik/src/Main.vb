''' <summary>
''' The main menu, the game's first form. Its Load runs the start sequence. The menu is drawn through
''' the renderer into pn_Menu as widgets: the background, the clouds, the logo, the items and the
''' greenlight button. Start new game opens the mode menu; a game, new or continued, is made by
''' GameManager.NewGame, whose progress shows in lbl_Progress, and then plays in the game window.
''' </summary>
Public Class Main
    Private Shared ReadOnly FrameArea As New Rectangle(0, 0, 1024, 768)
    Private MenuWidgets As New List(Of Widget)
    ''' <summary>Widgets that swap to their second texture while the mouse is over them or they are chosen.</summary>
    Private HoverTextures As New Dictionary(Of Widget, String())
    Private ModeItems As New Dictionary(Of Widget, GameManager.GameModes)
    Private SelectedMode As GameManager.GameModes = GameManager.GameModes.Rescue
    Private Clouds As Widget
    Private CloudSteps As Integer
    Private Redraw As Boolean
    Private LastFrame As Integer
    ''' <summary>The custom editor, made once at the start: making it reads the saved custom items.</summary>
    Private ContentEditor As ContentManagerView

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not StartUp() Then
            Close()
            Exit Sub
        End If
        ApplyWindowMode(Me, pn_Menu)
        ShowMainMenu()
    End Sub

    ''' <summary>
    ''' The start sequence. False where the game must not go on, when the requirements are not met or
    ''' the renderer cannot start; the player has then been told why.
    ''' </summary>
    Public Function StartUp() As Boolean
        ' Read first, as reading clears it: a restarted game has asked for updates already.
        Dim restarting As Boolean = Core.IsRestarting()
        GameManager.GameOptions.Load()
        ' Started with -debug, the game is in developer mode and opens the debug window.
        If My.Application.CommandLineArgs.Contains("-debug") Then DebugManager.InternalDebugOptions.DeveloperMode = True
        DebugManager.Initialise()
        If Not Core.CheckRequirements() Then Return False
        If Not restarting AndAlso Not GameManager.GameOptions.DisableUpdate Then Core.CheckForUpdates()
        If Core.Distribution = Core.DistributionIdentifier.Steam Then SteamManager.Initialise()

        InterfaceManager.MainWindow = Me
        InterfaceManager.GameWindow = GameWindow
        If Not DX9Renderer.Initialise(pn_Menu.Handle, GameManager.GameOptions.EnableDirect2D) Then Return False
        DX9Renderer.SetPresentHandle(pn_Menu.Handle)
        DX9Renderer.InitialiseDrawingEngine()

        ' What the interface expects to find made.
        InterfaceManager.DefaultCultureInfo = New Globalization.CultureInfo("en-US")
        InterfaceManager.ImageAssets = New Dictionary(Of String, Image)
        InterfaceManager.SharedFontCollection = New Drawing.Text.PrivateFontCollection
        InterfaceManager.WeatherPhotos = New Dictionary(Of GameState.Environment.WeatherStates, DX9Renderer.TexturePlus)
        InterfaceManager.SurviveResourcePhotos = New Dictionary(Of String, DX9Renderer.TexturePlus)
        InterfaceManager.FortificationPhotos = New Dictionary(Of Integer, DX9Renderer.TexturePlus)
        InterfaceManager.UseDXT5CompressionForAssetCreation = GameManager.GameOptions.DXT5AssetCreation
        InterfaceManager.Initialise()
        InterfaceManager.InitialiseAssets()
        InterfaceManager.Animator.Initialise()
        GameManager.Cleaner.Initialise()
        CustomContentManager.Initialise()
        SurvivorManager.LoadJobs()
        SurvivorManager.LoadCustomJobs()
        ContentEditor = New ContentManagerView

        lbl_Version.Text = "Version " & Core.GameVersion
        AddHandler GameManager.GameLoadProgressChanged, AddressOf GameLoadProgressChanged
        AddHandler GameManager.GameLoadCompleted, AddressOf GameLoadCompleted
        AddHandler InterfaceManager.Animator.CompletedAnimations, AddressOf AnimationsReported
        Return True
    End Function

    ''' <summary>
    ''' Outside windowed mode a form fills the screen without a border, its 1024 by 768 panel in the
    ''' middle.
    ''' </summary>
    Friend Shared Sub ApplyWindowMode(f As Form, panel As Control)
        If GameManager.GameOptions.WindowedMode Then Exit Sub
        f.FormBorderStyle = FormBorderStyle.None
        AddHandler f.Resize, Sub() panel.Location = New Point((f.ClientSize.Width - panel.Width) \ 2, (f.ClientSize.Height - panel.Height) \ 2)
        f.WindowState = FormWindowState.Maximized
    End Sub

    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        SteamManager.CleanUp()
        AudioManager.CleanUp()
        InterfaceManager.CleanUpMainMenuAssets()
        DX9Renderer.CleanUp()
    End Sub

#Region "Menus"
    ''' <summary>
    ''' Shows the main menu, over one of the four backgrounds: one not shown lately, as
    ''' GameOptions.LastShownBackgrounds remembers them.
    ''' </summary>
    Public Sub ShowMainMenu()
        DX9Renderer.SetPresentHandle(pn_Menu.Handle)
        ClearMenu()
        Dim shown As List(Of String) = GameManager.GameOptions.LastShownBackgrounds.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList
        If shown.Count >= 4 Then shown.Clear()
        Dim left As List(Of String) = (From n In {"1", "2", "3", "4"} Where Not shown.Contains(n)).ToList
        Dim background As String = left(RND.Next(0, left.Count - 1))
        shown.Add(background)
        GameManager.GameOptions.LastShownBackgrounds = String.Join(",", shown)
        GameManager.GameOptions.Save()

        AddMenuWidget("main_background" & background & ".jpg", Point.Empty).Size = FrameArea.Size
        Clouds = AddMenuWidget("clouds.png", Point.Empty)
        AddMenuWidget("logo.png", New Point(48, 40))
        Dim rating As Widget = AddMenuWidget("rating.png", Point.Empty)
        rating.Location = New Point(FrameArea.Width - rating.Bounds.Width - 16, FrameArea.Height - rating.Bounds.Height - 16)
        ShowMenuItems()

        InterfaceManager.Animator.AddNewAnimation("MainMenuClouds", AddressOf DriftClouds)
        InterfaceManager.Animator.PlayAnimation("MainMenuClouds", inBackground:=True)
        Show()
    End Sub

    ''' <summary>
    ''' Continue is offered when there is a saved game, game update when a newer version is out, the
    ''' greenlight button unless the options hide it.
    ''' </summary>
    Private Sub ShowMenuItems()
        RemoveMenuItems()
        Dim y As Integer = 300
        y = AddMenuItem("mainmenu_startnewgame.png", y, AddressOf ShowModeMenu)
        If IO.File.Exists(DataManager.SavedGamePath) Then y = AddMenuItem("mainmenu_continuegame.png", y, Sub() StartGame(True))
        y = AddMenuItem("mainmenu_readdiary.png", y, AddressOf ReadDiary)
        y = AddMenuItem("mainmenu_customeditor.png", y, Sub() ContentEditor.Show(Me))
        y = AddMenuWidget("mainmenu_divider.png", New Point(700, y)).Bounds.Bottom + 8
        y = AddMenuItem("mainmenu_options.png", y, AddressOf ShowOptions)
        If Core.LatestVersion <> Core.GameVersion Then y = AddMenuItem("mainmenu_gameupdate.png", y, Sub() MessageBox.Show("Version " & Core.LatestVersion & " is available; this is version " & Core.GameVersion & ".", Text))
        AddMenuItem("mainmenu_exittowindows.png", y, AddressOf Close)

        If Not GameManager.GameOptions.HideGreenlightButton Then
            Dim greenlight As Widget = AddMenuWidget("greenlight_off.png", Point.Empty)
            greenlight.Location = New Point(16, FrameArea.Height - greenlight.Bounds.Height - 32)
            HoverTextures(greenlight) = {"greenlight_off.png", "greenlight_on.png"}
            AddHandler greenlight.Click, Sub() Call New PromoWindow().ShowDialog(Me)
        End If
        Redraw = True
    End Sub

    ''' <summary>Classic, repair or survive, the chosen one marked; then start game or return to menu.</summary>
    Private Sub ShowModeMenu()
        RemoveMenuItems()
        Dim y As Integer = 300
        For Each m In {GameManager.GameModes.Rescue, GameManager.GameModes.Repair, GameManager.GameModes.Survive}
            Dim name As String = "gamemodemenu_" & If(m = GameManager.GameModes.Rescue, "classic", m.ToString.ToLower)
            Dim mode As GameManager.GameModes = m
            Dim item As Widget = AddMenuWidget(name & ".png", New Point(700, y))
            HoverTextures(item) = {name & ".png", name & "_hover.png"}
            ModeItems(item) = m
            AddHandler item.Click, Sub()
                                       SelectedMode = mode
                                       UpdateHoverTextures()
                                   End Sub
            y = item.Bounds.Bottom + 8
        Next
        y = AddMenuItem("gamemodemenu_startgame.png", y + 16, Sub() StartGame(False))
        AddMenuItem("gamemodemenu_returntomenu.png", y, AddressOf ShowMenuItems)
        UpdateHoverTextures()
        Redraw = True
    End Sub

    Private Function AddMenuWidget(textureName As String, location As Point) As Widget
        Dim w As New Widget(textureName, pn_Menu, location, InterfaceManager.TextureAssets(textureName))
        MenuWidgets.Add(w)
        Return w
    End Function

    ''' <summary>An item that glows under the mouse and runs action when clicked; returns the y of the next.</summary>
    Private Function AddMenuItem(textureName As String, y As Integer, action As Action) As Integer
        Dim w As Widget = AddMenuWidget(textureName, New Point(700, y))
        w.EnableGlowOnHover()
        AddHandler w.Click, Sub() action()
        Return w.Bounds.Bottom + 8
    End Function

    Private Sub RemoveMenuWidget(w As Widget)
        MenuWidgets.Remove(w)
        HoverTextures.Remove(w)
        ModeItems.Remove(w)
        SyncLock WidgetManager.Widgets
            WidgetManager.Widgets.Remove(w)
        End SyncLock
    End Sub

    Private Sub RemoveMenuItems()
        For Each w In MenuWidgets.ToArray
            If w.Name.StartsWith("mainmenu_") OrElse w.Name.StartsWith("gamemodemenu_") OrElse w.Name.StartsWith("greenlight_") Then RemoveMenuWidget(w)
        Next
    End Sub

    Private Sub ClearMenu()
        InterfaceManager.Animator.StopAnimation("MainMenuClouds")
        For Each w In MenuWidgets.ToArray
            RemoveMenuWidget(w)
        Next
    End Sub

    Private Sub UpdateHoverTextures()
        For Each pair In HoverTextures
            Dim chosen As Boolean = ModeItems.ContainsKey(pair.Key) AndAlso ModeItems(pair.Key) = SelectedMode
            pair.Key.Texture = InterfaceManager.TextureAssets(pair.Value(If(pair.Key.MouseOver OrElse chosen, 1, 0)))
        Next
    End Sub

    ''' <summary>The clouds drift a pixel right every 40 ms, and come round again from the left.</summary>
    Private Function DriftClouds() As Boolean
        CloudSteps += 1
        If CloudSteps Mod 8 = 0 AndAlso Clouds IsNot Nothing Then
            Dim x As Integer = Clouds.Location.X + 1
            If x > FrameArea.Width Then x = -Clouds.Bounds.Width
            Clouds.Location = New Point(x, 0)
            Redraw = True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The renderer owns pn_Menu, which paints nothing itself: a frame is drawn on the animator's
    ''' report when the menu has changed or a glow is running, at most one every 15 ms.
    ''' </summary>
    Private Sub AnimationsReported(animations As List(Of String))
        If Not Visible OrElse lbl_Progress.Visible OrElse Environment.TickCount - LastFrame < 15 Then Exit Sub
        If Redraw OrElse InterfaceManager.Animator.GetRunningAnimations.Exists(Function(a) a <> "MainMenuClouds") Then
            Redraw = False
            DX9Renderer.StartDrawing()
            WidgetManager.QueueWidgets(pn_Menu)
            DX9Renderer.EndDrawing(Nothing, FrameArea, FrameArea)
            LastFrame = Environment.TickCount
        End If
    End Sub

    Private Sub pn_Menu_MouseMove(sender As Object, e As MouseEventArgs) Handles pn_Menu.MouseMove
        WidgetManager.MouseMove(e.Location)
        UpdateHoverTextures()
        Redraw = True
    End Sub

    Private Sub pn_Menu_MouseUp(sender As Object, e As MouseEventArgs) Handles pn_Menu.MouseUp
        Dim w As Widget = WidgetManager.GetWidgetAt(e.Location)
        If w IsNot Nothing AndAlso e.Button = MouseButtons.Left Then w.PerformClick()
    End Sub
#End Region

#Region "Items"
    ''' <summary>A new game in the chosen mode, or the saved game; the game window opens when it is made.</summary>
    Private Sub StartGame(continueSavedGame As Boolean)
        DataManager.LoadingGame = continueSavedGame
        If Not continueSavedGame Then GameManager.SetGameMode(SelectedMode)
        ClearMenu()
        lbl_Progress.Text = ""
        lbl_Progress.Show()
        GameManager.NewGame()
    End Sub

    Private Sub GameLoadProgressChanged(state As GameManager.GameLoadStates, percent As Integer)
        lbl_Progress.Text = "Loading... " & percent.ToString & "%"
    End Sub

    ''' <summary>
    ''' Raised after an error too, which the load has reported: without survivors there is no game,
    ''' and the menu comes back.
    ''' </summary>
    Private Sub GameLoadCompleted()
        lbl_Progress.Hide()
        If GameState.Survivors.AllSurvivors.Count = 0 Then
            ShowMainMenu()
            Exit Sub
        End If
        OpenGameWindow()
    End Sub

    Private Sub OpenGameWindow()
        Hide()
        InterfaceManager.CleanUpMainMenuAssets()
        InterfaceManager.GameWindow.OpenGame()
    End Sub

    ''' <summary>
    ''' A diary written out by a game, read in and shown in the game window to read. A file that is
    ''' not one is refused with a word, and the menu stays.
    ''' </summary>
    Private Sub ReadDiary()
        Using d As New OpenFileDialog With {.InitialDirectory = DataManager.GameUserDataPath, .Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"}
            If d.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                DiaryManager.Import(d.FileName)
            Catch ex As Exception
                MessageBox.Show("""" & IO.Path.GetFileName(d.FileName) & """ is not a diary that can be read.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End Using
        InterfaceManager.DiaryReadingMode = True
        ClearMenu()
        OpenGameWindow()
    End Sub

    Private Sub ShowOptions()
        Using d As New OptionsDialog
            If d.ShowDialog(Me) = DialogResult.OK Then ShowMenuItems()
        End Using
    End Sub
#End Region

End Class
