''' <summary>
''' The start's pieces as the game joins them: widgets found by name and by the mouse, highlights,
''' the game window's keys, and the options dialog.
''' </summary>
Public Class StartTests

    ''' <summary>A new player's folder whose options ask for no update check over the network and no warning about the virtual screen's size.</summary>
    Private Shared Sub NewPlayerFolder()
        ' Each call makes a new folder under a random name, so every start sees a fresh player
        ' with only these options.
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName
        ' Each line of options.cfg is a name and a value separated by "|".
        IO.File.WriteAllLines(DataManager.GameUserDataPath & "\options.cfg", {"DisableUpdate|True", "SkipResolutionCheck|True"})
    End Sub

    <Fact>
    Public Sub TheStartEndsOnTheMenuWithTheVersion()
        ' In a domain of its own, so that the interface it starts is gone with it.
        Dim domain = AppDomain.CreateDomain("Menu", Nothing, AppDomain.CurrentDomain.SetupInformation)
        ' The Finally unloads the domain, so a failed assertion still removes the started
        ' interface.
        Try
            domain.DoCallBack(AddressOf ShowMenu)
            ' GetData returns Object. The values were stored by ShowMenu inside the child domain,
            ' because the form itself cannot be handed across.
            Assert.True(domain.GetData("visible"))
            ' GameVersion is read by reflection from the Tortevik.Core type in the game's
            ' assembly. The label must show "Version " followed by it.
            Assert.Equal("Version " & EditorTests.Member(GetType(Main).Assembly.GetType("Tortevik.Core"), "GameVersion"), domain.GetData("version"))
            Assert.True(domain.GetData("startItem"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub ShowMenu()
        NewPlayerFolder()
        ' A refusal (Scripts.dll missing or changed) is told in a message box, which would halt the run.
        Dim dismiss = DebugTests.DismissMessageBoxes()
        ' The form is created only after the player folder and the box dismissal are in place, so
        ' the start sequence sees both.
        Dim m As New Main
        ' Load runs the start sequence, whose CheckRequirements finds the Scripts.dll built beside the tests.
        m.Show()
        ' Disposing after Show means any box raised during the start sequence has already been
        ' dismissed.
        dismiss.Dispose()
        ' Plain values are stored in the domain's data slots for the test to read after DoCallBack
        ' returns.
        AppDomain.CurrentDomain.SetData("visible", m.Visible)
        AppDomain.CurrentDomain.SetData("version", CType(EditorTests.Member(m, "lbl_Version"), Windows.Forms.Label).Text)
        AppDomain.CurrentDomain.SetData("startItem", WidgetManager.GetWidget("mainmenu_startnewgame.png") IsNot Nothing)
        ' Closing the form lets the domain unload without a live window.
        m.Close()
    End Sub

    ''' <summary>
    ''' A refusal is told in a message box and ends the program's message loop, so each start runs in a domain
    ''' of its own, with the Scripts.dll beside the tests gone, then changed.
    ''' </summary>
    <Fact>
    Public Sub TheStartRefusesAMissingOrChangedScriptsDll()
        ' This is the Scripts.dll the start checks, in the folder the tests run from.
        Dim scripts As String = IO.Path.Combine(Windows.Forms.Application.StartupPath, "Scripts.dll")
        ' The built bytes are kept so the original file can be written back whatever happens.
        Dim built As Byte() = IO.File.ReadAllBytes(scripts)
        Try
            ' First case: the file is missing.
            IO.File.Delete(scripts)
            Assert.False(StartsInADomainOfItsOwn())
            ' Clone returns Object, which is converted to Byte() here. The copy is changed and the
            ' kept bytes are not.
            Dim changed As Byte() = built.Clone
            ' XOR with 1 flips the low bit of the last byte. The content changes while the length
            ' stays the same.
            changed(changed.Length - 1) = changed(changed.Length - 1) Xor CByte(1)
            IO.File.WriteAllBytes(scripts, changed)
            Assert.False(StartsInADomainOfItsOwn())
        Finally
            ' The original file is always restored, so other tests, and the final start below, see
            ' the built DLL.
            IO.File.WriteAllBytes(scripts, built)
        End Try
        ' With the original file back the start succeeds. This shows the two refusals came from
        ' the missing and changed file.
        Assert.True(StartsInADomainOfItsOwn())
    End Sub

    Private Shared Function StartsInADomainOfItsOwn() As Boolean
        ' Every start gets its own domain, because a refusal ends that domain's message loop.
        Dim domain = AppDomain.CreateDomain("Start", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf StartUp)
            ' This is the Boolean that StartUp stored inside the child domain.
            Return domain.GetData("started")
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Sub StartUp()
        NewPlayerFolder()
        Dim dismiss = DebugTests.DismissMessageBoxes()
        ' The result of the start sequence is stored before the box dismissal ends.
        AppDomain.CurrentDomain.SetData("started", New Main().StartUp())
        dismiss.Dispose()
    End Sub

    <Fact>
    Public Sub AClickInThePromosBuyAreaIsTakenForBuy()
        Using promo As New PromoWindow
            promo.Show()
            Dim panel As Windows.Forms.Control = EditorTests.Member(promo, "pn_PromoPanel")
            Using bmp As New Bitmap(panel.Width, panel.Height), g As Graphics = Graphics.FromImage(bmp)
                ' The panel's paint handler is run into an off-screen bitmap before
                ' PromoBuyHoverRegion is read.
                EditorTests.Run(promo, "pn_PromoPanel_Paint", panel, New Windows.Forms.PaintEventArgs(g, panel.ClientRectangle))
            End Using
            Dim buy As Rectangle = EditorTests.Member(promo, "PromoBuyHoverRegion")
            ' The centre is found with integer division. For example, X 100 and width 51 give 100
            ' + 25 = 125.
            Dim inside As New Point(buy.X + buy.Width \ 2, buy.Y + buy.Height \ 2)
            ' The real cursor is placed on the same point, converted from panel coordinates to
            ' screen coordinates, as the point passed in the move event.
            Windows.Forms.Cursor.Position = panel.PointToScreen(inside)
            EditorTests.Run(promo, "pn_PromoPanel_MouseMove", panel, New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.None, 0, inside.X, inside.Y, 0))
            Assert.True(EditorTests.Member(promo, "OverBuy"))
            ' Only the buy flag may be set; vote and cancel must both stay False.
            Assert.False(EditorTests.Member(promo, "OverVote") OrElse EditorTests.Member(promo, "OverCancel"))
        End Using
    End Sub

    <Fact>
    Public Sub TheMouseFindsTheTopmostWidgetOfTheLastFrame()
        Dim owner As New Windows.Forms.Panel
        ' Both widgets are 50 by 50. They overlap from (25,25) to (50,50).
        Dim low As New Widget("StartTests_low", owner, New Point(0, 0)) With {.Size = New Size(50, 50)}
        Dim high As New Widget("StartTests_high", owner, New Point(25, 25)) With {.Size = New Size(50, 50)}
        ' Widgets are registered by name when they are constructed.
        Assert.Same(high, WidgetManager.GetWidget("StartTests_high"))
        Using bmp As New Bitmap(100, 100), g As Graphics = Graphics.FromImage(bmp)
            ' The low widget is drawn first and the high one last, so within this frame the high
            ' one lies on top.
            low.Draw(g, False)
            high.Draw(g, False)
        End Using
        ' Ending the frame makes this draw order the one GetWidgetAt uses.
        WidgetManager.ResetDrawOrder()
        ' (30,30) lies in both widgets, and the one drawn later wins.
        Assert.Same(high, WidgetManager.GetWidgetAt(New Point(30, 30)))
        ' (10,10) lies only in the low widget.
        Assert.Same(low, WidgetManager.GetWidgetAt(New Point(10, 10)))
        ' (90,10) lies in neither: the low widget ends at x 50, and the high widget starts at y
        ' 25.
        Assert.Null(WidgetManager.GetWidgetAt(New Point(90, 10)))
    End Sub

    <Fact>
    Public Sub TheHighlightUnderTheMouseIsSelectedAndItsCallbackRunsOnClick()
        Dim clicked As Widget.Highlight = Nothing
        ' A font size in pixels keeps the measured text areas the same from one machine to the
        ' next.
        Dim w As New Widget("StartTests_text", New Windows.Forms.Panel, Point.Empty) With {.Size = New Size(400, 40), .Font = New Font(FontFamily.GenericSansSerif, 20, GraphicsUnit.Pixel), .Text = "pick this one"}
        ' Start 5 and length 4 cover "this" in "pick this one", since "pick " is five characters.
        ' The callback stores the highlight it was given.
        Dim h As New Widget.Highlight(5, 4, Color.Maroon, Color.Red, "this", Sub(x) clicked = x)
        w.Highlights.Add(h)
        Dim inside As Point
        Using bmp As New Bitmap(400, 40), g As Graphics = Graphics.FromImage(bmp)
            w.Draw(g, False)
            ' The highlight's area is only known after Draw, so its centre is taken here from that
            ' area's bounds.
            Dim r As RectangleF = h.Area.GetBounds(g)
            inside = New Point(CInt(r.X + r.Width / 2), CInt(r.Y + r.Height / 2))
        End Using
        ' Ending the frame makes the text widget the one the mouse can find.
        WidgetManager.ResetDrawOrder()

        ' Moving over the centre of "this" selects that highlight.
        WidgetManager.MouseMove(inside)
        Assert.Same(h, w.GetSelectedHighlight())
        ' A click on the widget runs the selected highlight's callback.
        w.PerformClick()
        Assert.Same(h, clicked)
        ' At x 3 the mouse is over "pick", left of the highlight, so nothing is selected.
        WidgetManager.MouseMove(New Point(3, inside.Y))
        Assert.Null(w.GetSelectedHighlight())
    End Sub

    <Fact>
    Public Sub TheGameWindowTellsTheScriptsEveryKeyAndWhichAreHeld()
        Dim seen As Dictionary(Of Windows.Forms.Keys, Boolean) = Nothing
        ' The handler copies the dictionary, so the check sees the state at the moment of the key
        ' press.
        Dim handler As InterfaceManager.OnInterfaceKeyDownEventHandler = Sub(k) seen = New Dictionary(Of Windows.Forms.Keys, Boolean)(k)
        ' OnInterfaceKeyDown is shared, so the handler is removed in Finally to keep it out of
        ' other tests.
        AddHandler InterfaceManager.OnInterfaceKeyDown, handler
        Try
            Using gw As New GameWindow
                ' The protected Form methods are called by reflection. The overload is picked by
                ' the type of the event arguments.
                Dim raise = Sub(name As String, e As EventArgs) GetType(Windows.Forms.Form).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType}, Nothing).Invoke(gw, {e})
                ' OnLoad runs before the key press, as it does when the window is shown.
                raise("OnLoad", EventArgs.Empty)
                ' One key press carries K with the Shift modifier.
                raise("OnKeyDown", New Windows.Forms.KeyEventArgs(Windows.Forms.Keys.K Or Windows.Forms.Keys.Shift))
            End Using
        Finally
            RemoveHandler InterfaceManager.OnInterfaceKeyDown, handler
        End Try
        ' Shift and K come through as separate keys marked held. A key that was not pressed, such
        ' as A, is reported as False.
        Assert.True(seen(Windows.Forms.Keys.Shift))
        Assert.True(seen(Windows.Forms.Keys.K))
        Assert.False(seen(Windows.Forms.Keys.A))
    End Sub

    <Fact>
    Public Sub OptionsChangedInTheDialogAreReadBackFromTheirFile()
        ' A fixed temp folder is used; CreateDirectory leaves an existing one as it is.
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "StartTests")).FullName
        Dim before As Boolean = GameManager.GameOptions.MilitaryTimeFormat
        Using d As New OptionsDialog
            Dim list As Windows.Forms.CheckedListBox = d.Controls.OfType(Of Windows.Forms.CheckedListBox).First
            ' The "Military Time Format" box is set to the opposite of the current option.
            list.SetItemChecked(list.Items.IndexOf("Military Time Format"), Not before)
            d.Show()
            ' The dialog's first button is clicked, which writes the options.
            d.Controls.OfType(Of Windows.Forms.Button).First.PerformClick()
        End Using
        ' The in-memory value is put back, so only Load can bring the changed value in from the
        ' file.
        GameManager.GameOptions.MilitaryTimeFormat = before
        GameManager.GameOptions.Load()
        Assert.Equal(Not before, GameManager.GameOptions.MilitaryTimeFormat)
        ' Only the in-memory value is restored; the file keeps the changed option.
        GameManager.GameOptions.MilitaryTimeFormat = before
    End Sub

    <Fact>
    Public Sub TheTextOptionsChosenInTheDialogAreReadBackFromTheirFile()
        DataManager.GameUserDataPath = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "StartTests")).FullName
        ' Each name is both a combo box in the dialog and a shared property of
        ' GameManager.GameOptions.
        Dim names As String() = {"ZombieFlowRate", "ZombiesInLocation", "AmmoDistribution", "FoodDistribution", "MedicineDistribution", "SurvivorsFight"}
        Dim chosen As New Dictionary(Of String, Object)
        Using d As New OptionsDialog
            d.Show()
            For Each name In names
                Dim box As Windows.Forms.ComboBox = d.Controls.Find(name, True).Single
                ' The last entry of each box is chosen, and its item is kept for the comparison.
                box.SelectedIndex = box.Items.Count - 1
                chosen(name) = box.SelectedItem
            Next
            d.Controls.OfType(Of Windows.Forms.Button).First.PerformClick()
        End Using
        For Each name In names
            ' Every property is set to "default" so that a value after Load can only have come
            ' from the file.
            GetType(GameManager.GameOptions).GetProperty(name).SetValue(Nothing, "default", Nothing)
        Next
        GameManager.GameOptions.Load()
        For Each name In names
            Assert.Equal(chosen(name), GetType(GameManager.GameOptions).GetProperty(name).GetValue(Nothing, Nothing))
            ' The in-memory option is reset again once checked.
            GetType(GameManager.GameOptions).GetProperty(name).SetValue(Nothing, "default", Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Read diary on the menu, answered with the player's options.cfg: the player is told, in the
    ''' menu's message box, and the menu stays.
    ''' </summary>
    <Fact>
    Public Sub ReadDiaryRefusesAFileThatIsNoDiary()
        Dim domain = AppDomain.CreateDomain("Diary", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf ReadOptionsAsDiary)
            ' The message box must carry the title "Tortevik".
            Assert.Equal("Tortevik", domain.GetData("told"))
            ' The menu must still be shown after the refusal.
            Assert.True(domain.GetData("menu"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Shared Sub ReadOptionsAsDiary()
        NewPlayerFolder()
        Dim m As New Main
        m.Show()
        ' The click below opens modal windows and does not return until they close. This 50 ms
        ' timer keeps ticking inside their message loops and answers them.
        Dim answer As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
        AddHandler answer.Tick, Sub()
                                    ' The open forms are copied to an array first, because closing
                                    ' a form changes the collection being walked.
                                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                                        If f.GetType.Name = "MessageBoxForm" Then
                                            AppDomain.CurrentDomain.SetData("told", f.Text)
                                            f.Close()
                                        ElseIf f.GetType.Name = "DialogForm" Then
                                            ' The editable combo of the file dialog gets the path
                                            ' to the player's options.cfg. Accepting then offers a
                                            ' file that is not a diary.
                                            f.Controls.OfType(Of Windows.Forms.ComboBox).First(Function(c) c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown).Text = IO.Path.Combine(DataManager.GameUserDataPath, "options.cfg")
                                            f.AcceptButton.PerformClick()
                                        End If
                                    Next
                                End Sub
        ' This returns only after the dialog and the message box have been answered by the timer.
        WidgetManager.GetWidget("mainmenu_readdiary.png").PerformClick()
        answer.Dispose()
        ' The menu has stayed if the form is visible, the game is not in diary reading mode, and
        ' the Read diary widget is still registered.
        AppDomain.CurrentDomain.SetData("menu", m.Visible AndAlso Not InterfaceManager.DiaryReadingMode AndAlso WidgetManager.GetWidget("mainmenu_readdiary.png") IsNot Nothing)
        m.Close()
    End Sub

End Class
