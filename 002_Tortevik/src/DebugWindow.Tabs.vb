Imports System.Reflection

''' <summary>
''' The developer's tool window. Each tab is filled when it is chosen, unless debug window
''' updates are disabled; the battle tabs follow the fights through BattleResultTimer.
''' </summary>
Partial Public Class DebugWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The last preview made by UpdateTestShader and painted by pn_TestShader_Paint. The window
    ''' owns it and disposes it on each update. It stays Nothing while the test shader is invalid or
    ''' no texture is chosen, which leaves the preview panel blank.
    ''' </summary>
    Private ShaderPreview As Bitmap = Nothing

    Public Sub New()
        InitializeComponent()
        ' The battle panel is put inside its frame here, after the designer has built both
        ' controls.
        pn_BattleLocationFrame.Controls.Add(pn_BattleLocation)
        ' The magic list holds MethodInfo objects themselves. This shows only their Name, while
        ' SelectedItem remains the MethodInfo that Cheat_Click invokes.
        cb_MagicDebug.DisplayMember = "Name"
        ' GetNames lists the names in the order of their values. The index chosen here is later
        ' passed straight to the simulation as the quality, so it matches the enum when its values
        ' run 0, 1, 2 and so on.
        cb_SimEnemyWeaponQuality.Items.AddRange([Enum].GetNames(GetType(BattleManager.EnemyWeaponQualities)))
        ' Starting at 0 means the simulation never receives an index of -1.
        cb_SimEnemyWeaponQuality.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Adds a line to the Output tab.
    ''' </summary>
    Public Sub WriteLine(text As String)
        ' Appending keeps earlier output, where assigning Text would replace it.
        tb_Debug.AppendText(text & vbNewLine)
    End Sub

    ''' <summary>
    ''' The designer's components, BattleResultTimer among them, go with the window.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub DebugWindow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The shared reference is cleared only while it still points at this window, so a newer
        ' debugger window is not dropped when an old one closes.
        If InterfaceManager.Debugger Is Me Then InterfaceManager.Debugger = Nothing
    End Sub

    ''' <summary>
    ''' Runs when the window is first shown and after every tab change. Exceptions raised while
    ''' reading game data, for example before a game exists, end up on the Output tab and do not
    ''' leave the handler.
    ''' </summary>
    Private Sub RefreshSelectedTab(sender As Object, e As EventArgs) Handles Me.Shown, tc_DebugOptions.SelectedIndexChanged
        If DebugManager.GeneralDebugOptions.DisableDebugUpdates Then Exit Sub
        Try
            RefreshTab(tc_DebugOptions.SelectedTab)
        Catch ex As Exception
            WriteLine("[Debug window] " & ex.Message)
        End Try
    End Sub

    Private Sub RefreshTab(tab As TabPage)
        ' Tabs are matched by Name. A tab with no case here, such as the two battle tabs, is not
        ' filled on selection; the battle tabs are kept current by BattleResultTimer instead.
        Select Case tab.Name
            Case tp_Stats.Name
                ' Each survivor becomes a root node. With depth 1, its members are listed, and
                ' objects held in those members open one level further.
                tv_Debug.Nodes.Clear()
                For Each s As SurvivorManager.Survivor In GameState.Survivors.AllSurvivors
                    AddPropertyNodes(tv_Debug.Nodes.Add(s.Name).Nodes, s, 1)
                Next
            Case tp_Tasks.Name
                tv_Location.Nodes.Clear()
                Dim l As LocationManager.Location = GameState.Locations.SelectedLocation
                ' Only the selected location is shown, so with no selection the tree stays empty.
                If l IsNot Nothing Then AddPropertyNodes(tv_Location.Nodes.Add(l.Name).Nodes, l, 1)
            Case tp_Cheats.Name
                FillComboBox(cb_AddItemList, ItemManager.ItemDatabase.Select(Function(i) i.Name))
                FillComboBox(cb_Injuries, SurvivorManager.InjuryDatabase.Keys)
                FillComboBox(cb_Dilemmas, EventsManager.DilemmaDatabase.Keys)
                ' Collects the static methods of MagicDebug (public and non-public) together with
                ' the public static methods of a type named exactly MagicDebug in the scripts
                ' assembly, if one is loaded.
                Dim MagicMethods As New List(Of MethodInfo)(GetType(MagicDebug).GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static))
                If DataManager.ScriptsAssembly IsNot Nothing AndAlso DataManager.ScriptsAssembly.GetType("MagicDebug") IsNot Nothing Then
                    MagicMethods.AddRange(DataManager.ScriptsAssembly.GetType("MagicDebug").GetMethods(BindingFlags.Public Or BindingFlags.Static))
                End If
                ' Only methods without parameters are kept, because Cheat_Click invokes the chosen
                ' one with no arguments. Sorting by name gives a stable order.
                FillComboBox(cb_MagicDebug, MagicMethods.Where(Function(m) m.GetParameters.Length = 0).OrderBy(Function(m) m.Name))
            Case tp_Relationships.Name
                ' Builds a grid of N+1 columns. The first column, with a blank header, holds the
                ' row names, and cell (s, t) holds the score from GetRelationship(s, t). For
                ' example, three survivors give four columns and three rows of three cells each.
                Dim Survivors As SurvivorManager.SurvivorCollection = GameState.Survivors.LivingSurvivors
                lv_Relationships.Clear()
                lv_Relationships.Columns.Add("", 128)
                For Each s As SurvivorManager.Survivor In Survivors
                    lv_Relationships.Columns.Add(s.Name, 96)
                Next
                For Each s As SurvivorManager.Survivor In Survivors
                    Dim Row As ListViewItem = lv_Relationships.Items.Add(s.Name)
                    For Each t As SurvivorManager.Survivor In Survivors
                        ' The diagonal shows "-" rather than a survivor's relationship with
                        ' itself. Both (s, t) and (t, s) are looked up, so each pair appears
                        ' twice.
                        Row.SubItems.Add(If(s Is t, "-", GameState.Survivors.Relationships.GetRelationship(s, t).Score.ToString("0.0")))
                    Next
                Next
            Case tp_Diary.Name
                tv_DiaryEntries.Nodes.Clear()
                For Each Entry As DiaryManager.DiaryEntry In DiaryManager.DiaryEntries
                    ' Depth 0 lists only each entry's own members, without expanding them. Each
                    ' node is named after the entry's runtime type.
                    AddPropertyNodes(tv_DiaryEntries.Nodes.Add(Entry.GetType.Name).Nodes, Entry, 0)
                Next
            Case tp_Renderer.Name
                FillComboBox(cb_Shaders, DataManager.GetShaderList)
                FillComboBox(cb_Assets, InterfaceManager.TextureAssets.Keys)
            Case tp_Impromptu.Name
                Dim Equipment As ItemManager.ItemCollection = ItemManager.ItemDatabase.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon)
                ' Weapons are listed first and ammunition after them, in one list.
                Equipment.AddRange(ItemManager.ItemDatabase.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition))
                FillComboBox(cb_WeaponsAndAmmo, Equipment.Select(Function(i) i.Name))
        End Select
    End Sub

    ''' <summary>
    ''' Refills a list, keeping the choice when it is still offered.
    ''' </summary>
    Private Sub FillComboBox(c As ComboBox, items As IEnumerable)
        ' The old choice is kept before Clear empties the list. IndexOf compares with Equals, so a
        ' string still on offer is found by value. If the old choice is gone, IndexOf returns -1
        ' and Max turns that into 0, the first item. For example, "Axe" in {"Bat", "Axe"} is
        ' reselected at index 1. An empty list is left with no selection.
        Dim Chosen As Object = c.SelectedItem
        c.Items.Clear()
        For Each i In items
            c.Items.Add(i)
        Next
        If c.Items.Count > 0 Then c.SelectedIndex = If(Chosen Is Nothing, 0, Math.Max(0, c.Items.IndexOf(Chosen)))
    End Sub

    ''' <summary>
    ''' One node per public field and property, "Name: value". Collections list their elements, and
    ''' other objects open one level further while depth remains.
    ''' </summary>
    Private Sub AddPropertyNodes(nodes As TreeNodeCollection, obj As Object, depth As Integer)
        ' GetMembers with no flags returns public members, both instance and static. Only fields
        ' and properties are kept here, so methods and events are skipped.
        For Each p As MemberInfo In obj.GetType.GetMembers.Where(Function(m) TypeOf m Is FieldInfo OrElse TypeOf m Is PropertyInfo)
            ' Indexed properties need arguments to be read, so they are left out.
            If TypeOf p Is PropertyInfo AndAlso CType(p, PropertyInfo).GetIndexParameters.Length > 0 Then Continue For
            Dim Value As Object
            Try
                ' A getter that throws does not stop the listing. Reflection wraps the error, and
                ' GetBaseException reaches the innermost message, which is then shown as the
                ' member's value.
                Value = If(TypeOf p Is FieldInfo, CType(p, FieldInfo).GetValue(obj), CType(p, PropertyInfo).GetValue(obj, Nothing))
            Catch ex As Exception
                Value = ex.GetBaseException.Message
            End Try
            Dim Node As TreeNode = nodes.Add(p.Name & ": " & If(Value, "Nothing").ToString)
            ' Strings are IEnumerable of characters, so they are excluded here. A collection gets
            ' one child per element, and those elements are not expanded further.
            If depth > 0 AndAlso TypeOf Value Is IEnumerable AndAlso Not TypeOf Value Is String Then
                For Each Element In CType(Value, IEnumerable)
                    Node.Nodes.Add(If(Element, "Nothing").ToString)
                Next
            ElseIf depth > 0 AndAlso Value IsNot Nothing AndAlso Not Value.GetType.IsValueType AndAlso Not TypeOf Value Is String Then
                AddPropertyNodes(Node.Nodes, Value, depth - 1)
            End If
        Next
    End Sub

    Private Sub CollapseAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CollapseAllToolStripMenuItem.Click
        ' SourceControl is the control the menu was opened over. The cast assumes the menu is
        ' attached only to tree views.
        CType(cms_Debug.SourceControl, TreeView).CollapseAll()
    End Sub

    Private Sub ExpandAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExpandAllToolStripMenuItem.Click
        CType(cms_Debug.SourceControl, TreeView).ExpandAll()
    End Sub

#Region "Cheats"

    Private Sub GeneralOption_CheckedChanged(sender As Object, e As EventArgs) Handles cb_OneTickOnly.CheckedChanged, cb_DisableEvents.CheckedChanged, cb_DisableCombat.CheckedChanged,
            cb_DisableBattleMap.CheckedChanged, cb_DisableDilemmas.CheckedChanged, cb_DisableDebugWindowUpdates.CheckedChanged, cb_DisableLogOutput.CheckedChanged,
            cb_WidgetDebug.CheckedChanged, cb_DisableInjuries.CheckedChanged
        ' All nine boxes share this handler, and every box is copied on each change, so the
        ' options always match the whole set of boxes.
        DebugManager.GeneralDebugOptions.SimOneTick = cb_OneTickOnly.Checked
        DebugManager.GeneralDebugOptions.DisableEvents = cb_DisableEvents.Checked
        DebugManager.GeneralDebugOptions.DisableCombat = cb_DisableCombat.Checked
        DebugManager.GeneralDebugOptions.DisableBattleMap = cb_DisableBattleMap.Checked
        DebugManager.GeneralDebugOptions.DisableDilemmas = cb_DisableDilemmas.Checked
        ' RefreshSelectedTab reads this flag before it fills any tab.
        DebugManager.GeneralDebugOptions.DisableDebugUpdates = cb_DisableDebugWindowUpdates.Checked
        DebugManager.GeneralDebugOptions.DisableDebugOutput = cb_DisableLogOutput.Checked
        DebugManager.GeneralDebugOptions.DrawWidgetDebug = cb_WidgetDebug.Checked
        DebugManager.GeneralDebugOptions.DisableInjuries = cb_DisableInjuries.Checked
    End Sub

    ''' <summary>
    ''' Most cheats act on the selected location or the first survivor, so they need a game. A
    ''' cheat that fails reports why on the Output tab.
    ''' </summary>
    Private Sub Cheat_Click(sender As Object, e As EventArgs) Handles btn_AddItem.Click, Button7.Click, Button8.Click, Button6.Click, btn_TriggerDilemma.Click,
            btn_AddZombiesToLocation.Click, btn_SetBarricades.Click, btn_PositionSurvivorsForCombat.Click, Button3.Click, btn_MagicDebug.Click
        ' Read once for every cheat and possibly Nothing. A cheat that needs the location then
        ' throws, and the Catch below writes the message to Output.
        Dim Location As LocationManager.Location = GameState.Locations.SelectedLocation
        Try
            ' Select Case True runs the first case whose comparison holds. Both Button3 and
            ' btn_MagicDebug fall to Case Else.
            Select Case True
                Case sender Is btn_AddItem
                    Dim Source As ItemManager.Item = ItemManager.ItemDatabase.GetItemWithName(cb_AddItemList.Text)
                    ' A stacking item is added as one clone with Quantity set to the count. Any
                    ' other item is added as that many separate clones. With a count of 5, that is
                    ' one stack of 5 or five single items; with a count of 0, it is a stack of 0
                    ' or nothing at all.
                    If Source.Stacks Then
                        Dim Stack As ItemManager.Item = Source.Clone(True)
                        Stack.Quantity = nup_AddItemCount.Value
                        Location.AddItem(Stack)
                    Else
                        For i As Integer = 1 To nup_AddItemCount.Value
                            Location.AddItem(Source.Clone(True))
                        Next
                    End If
                Case sender Is Button7
                    ' The injury goes to the first survivor in AllSurvivors, looked up by the name
                    ' in the list.
                    GameState.Survivors.AllSurvivors(0).Inflict(SurvivorManager.InjuryDatabase(cb_Injuries.Text))
                Case sender Is Button8
                    Dim Medicines As ItemManager.ItemCollection = ItemManager.ItemDatabase.GetItemsOfType(ItemManager.Item.GameItemTypes.Medicine)
                    GameState.Survivors.AllSurvivors(0).Treat(Medicines(Core.RND.Next(0, Medicines.Count - 1)).Clone(True))
                Case sender Is Button6
                    For Each Item As ItemManager.Item In Location.GetAllItems
                        ' Every item at the selected location is marked as found there.
                        Item.MarkAsFound(Location)
                    Next
                Case sender Is btn_TriggerDilemma
                    ' Handed to the simulation, which brings it up in the next turn, at the location and
                    ' with the variables that the game's starters give: the survivors there arriving
                    ' with its items (CoreFunctions' arrivals) and fighting its zombies (Overwhelmed).
                    Dim Chosen As EventsManager.Dilemma = EventsManager.DilemmaDatabase(cb_Dilemmas.Text)
                    ' The same collection object is stored under arriving_ss, first_ss and
                    ' survivors, so all three keys see one list. lagging_ss gets its own empty
                    ' collection.
                    Dim Here As New SurvivorManager.SurvivorCollection(Location.Survivors)
                    Chosen.Location = Location
                    Chosen.Variables = New Dictionary(Of String, Object) From {{"items", Location.GetAllItems}, {"arriving_ss", Here}, {"origin_loc", Location}, {"first_ss", Here},
                        {"lagging_ss", New SurvivorManager.SurvivorCollection}, {"survivors", Here}, {"zombies", Location.GetZombies}, {"location", Location}}
                    ' Setting DebugDilemma is the only hand-over; nothing here shows the dilemma
                    ' straight away.
                    DebugManager.GeneralDebugOptions.DebugDilemma = Chosen
                Case sender Is btn_AddZombiesToLocation
                    ' One more zombie in every room, listed in the town's zombies as seeding does.
                    For Each Room As LocationManager.Location.Room In Location.Rooms
                        Dim Zombie As New ZombieManager.Zombie(True)
                        ZombieManager.Zombies.Add(Zombie)
                        Room.Zombies.Add(Zombie)
                    Next
                Case sender Is btn_SetBarricades
                    For Each Entrance As LocationManager.Location.Entrance In GameState.Locations.StartingLocation.Entrances
                        ' This acts on the starting location, not the selected one. Integer
                        ' division rounds down, so a maximum of 15 gives 7.
                        Entrance.BarricadeStrength = Entrance.MaxBarricadeStrength \ 2
                    Next
                Case sender Is btn_PositionSurvivorsForCombat
                    ' A new, empty BattleResult is passed, so survivors are placed without any
                    ' running battle's result.
                    BattleManager.PositionSurvivorsWithinLocation(Location, New BattleManager.BattleResult)
                Case Else
                    ' The method is static and has no parameters, as the filter in RefreshTab
                    ' requires, hence Nothing for both the target and the arguments. Its own
                    ' exceptions arrive wrapped, and GetBaseException below unwraps them.
                    CType(cb_MagicDebug.SelectedItem, MethodInfo).Invoke(Nothing, Nothing)
            End Select
        Catch ex As Exception
            WriteLine("[Cheat] " & ex.GetBaseException.Message)
        End Try
    End Sub

#End Region

    Private Sub TownMapOption_CheckedChanged(sender As Object, e As EventArgs) Handles cb_DrawCollision.CheckedChanged, cb_DrawAdjacentTownBits.CheckedChanged, cb_DrawZombies.CheckedChanged,
            cb_DrawNoise.CheckedChanged, cb_DrawGroups.CheckedChanged, cb_SpotAllZombies.CheckedChanged, cb_MakeNoise.CheckedChanged, cb_PlotCircle.CheckedChanged, cb_MapSymbols.CheckedChanged
        ' Every box is copied on each change, as with the general options.
        DebugManager.TownMapDebugOptions.DrawCollision = cb_DrawCollision.Checked
        DebugManager.TownMapDebugOptions.DrawTownBits = cb_DrawAdjacentTownBits.Checked
        DebugManager.TownMapDebugOptions.DrawZombieCounts = cb_DrawZombies.Checked
        DebugManager.TownMapDebugOptions.DrawNoise = cb_DrawNoise.Checked
        DebugManager.TownMapDebugOptions.DrawSurvivorGroups = cb_DrawGroups.Checked
        DebugManager.TownMapDebugOptions.SpotAllZombies = cb_SpotAllZombies.Checked
        DebugManager.TownMapDebugOptions.MakeNoise = cb_MakeNoise.Checked
        DebugManager.TownMapDebugOptions.PlotCircle = cb_PlotCircle.Checked
        DebugManager.TownMapDebugOptions.SetMapSymbols = cb_MapSymbols.Checked
        ' Redraws straight away when the town map is showing, so the change is seen without
        ' waiting for another render.
        If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.TownMap Then InterfaceManager.GameWindow.RenderView()
    End Sub

#Region "Battles"

    ''' <summary>
    ''' Keeps the battle tabs up to date while they are shown. A game whose scripts disable
    ''' developer mode closes the window.
    ''' </summary>
    Private Sub BattleResultTimer_Tick(sender As Object, e As EventArgs) Handles BattleResultTimer.Tick
        ' Checked on every tick before either battle tab, even when neither tab is shown.
        If Core.Scar = "DEVNO" Then
            Me.Close()
        ElseIf tc_DebugOptions.SelectedTab Is tp_Battle Then
            ' DisableBattleMap stops the repaints, which leaves the last picture in place.
            If Not DebugManager.GeneralDebugOptions.DisableBattleMap Then pn_BattleLocation.Invalidate()
        ElseIf tc_DebugOptions.SelectedTab Is tp_BattleResults Then
            Dim Text As New System.Text.StringBuilder
            ' Enumerates an array copy of the entries, so results added while the text is built
            ' appear on a later tick.
            For Each Result As KeyValuePair(Of LocationManager.Location, BattleManager.BattleResult) In BattleManager.CumulativeBattleResults.ToArray
                Dim b As BattleManager.BattleResult = Result.Value
                Text.AppendLine("[" & Result.Key.Name & "] " & b.BattleDurationInMinutes & " minutes, " & b.ZombiesInvolved.Count & " zombies")
                Text.AppendLine("Survivors alive: " & b.SurvivorsAlive.Count & ", killed: " & b.SurvivorsKilled.Count & ", infected: " & b.SurvivorsInfected.Count)
                Text.AppendLine("Enemies alive: " & b.EnemySurvivorsAlive.Count & ", killed: " & b.EnemySurvivorsKilled.Count)
                For Each Line As String In b.SurvivorCombatGroupStrings
                    Text.AppendLine(Line)
                Next
                Text.AppendLine()
            Next
            ' Text is assigned only when it has changed, so an unchanged report is not reset on
            ' every tick.
            If tb_BattleResults.Text <> Text.ToString Then tb_BattleResults.Text = Text.ToString
        End If
    End Sub

    ''' <summary>
    ''' The rooms of the location being fought over (or the selected one) side by side, each with
    ''' its zombies and its survivors at their battle positions, front at the top.
    ''' </summary>
    Private Sub pn_BattleLocation_Paint(sender As Object, e As PaintEventArgs) Handles pn_BattleLocation.Paint
        ' Shows the first location in battle, or else the selected one. With neither, nothing is
        ' drawn.
        Dim l As LocationManager.Location = If(BattleManager.BattleLocations.Count > 0, BattleManager.BattleLocations(0), GameState.Locations.SelectedLocation)
        If l Is Nothing Then Exit Sub
        e.Graphics.DrawString(l.Name, Font, Brushes.Black, 8, 8)
        For r As Integer = 0 To l.Rooms.Count - 1
            Dim Room As LocationManager.Location.Room = l.Rooms(r)
            ' Rooms are 160 pixels wide with an 8-pixel gap, so room r starts at x = 8 + r*168
            ' (room 2 at 344). Each is 48 + 5*40 = 248 high: a 48-pixel header, then five 40-pixel
            ' rows.
            Dim Bounds As New Rectangle(8 + r * 168, 32, 160, 48 + 5 * 40)
            e.Graphics.DrawRectangle(Pens.Black, Bounds)
            e.Graphics.DrawString(Room.Name & vbNewLine & Room.Zombies.Count & " zombies", Font, Brushes.DarkRed, Bounds.X + 4, Bounds.Y + 4)
            For Each s As SurvivorManager.Survivor In Room.Survivors.ToArray
                ' BattlePosition picks the row: position 0 is drawn at y 80 and position 4 at y
                ' 240. Higher positions fall below the box.
                e.Graphics.DrawString(s.Name, Font, Brushes.Black, Bounds.X + 4, Bounds.Y + 48 + s.BattleProperties.BattlePosition * 40)
            Next
        Next
    End Sub

#End Region

#Region "Shaders"

    Private Sub cb_Shaders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_Shaders.SelectedIndexChanged
        ' Setting the text fires TextChanged on rtb_ShaderCode, which compiles the loaded code
        ' through UpdateTestShader.
        rtb_ShaderCode.Text = DataManager.GetString(cb_Shaders.Text)
    End Sub

    ''' <summary>
    ''' The code is compiled as the test shader as it is typed, and the chosen texture is drawn
    ''' through it.
    ''' </summary>
    Private Sub UpdateTestShader(sender As Object, e As EventArgs) Handles rtb_ShaderCode.TextChanged, cb_Assets.SelectedIndexChanged
        ' The shader is compiled only when the code has changed. Choosing another texture reuses
        ' the shader already compiled. The returned text is shown as the errors.
        If sender Is rtb_ShaderCode Then tb_ShaderErrors.Text = DX9Renderer.CompileTestShader(rtb_ShaderCode.Text)
        If ShaderPreview IsNot Nothing Then ShaderPreview.Dispose()
        ShaderPreview = Nothing
        If cb_Assets.SelectedItem IsNot Nothing AndAlso DX9Renderer.IsTestShaderValid Then
            Dim Source As DX9Renderer.TexturePlus = InterfaceManager.TextureAssets(cb_Assets.SelectedItem)
            ' StartDrawing, DrawToGraphics and EndDrawing must run in this order. EndDrawing
            ' applies the Test effect and returns a new texture, which is disposed below.
            DX9Renderer.StartDrawing(True)
            DX9Renderer.DrawToGraphics(Source, Source.GetBounds, Point.Empty)
            Dim Result As DX9Renderer.TexturePlus = DX9Renderer.EndDrawing(Source.GetBounds, DX9Renderer.ShaderEffect.Test)
            Using s As IO.Stream = DX9Renderer.SaveTextureToStream(Result), Img As Image = Image.FromStream(s)
                ' Image.FromStream needs its stream for as long as the image lives. Copying into a
                ' new Bitmap lets both the stream and Img be disposed.
                ShaderPreview = New Bitmap(Img)
            End Using
            Result.Dispose()
        End If
        pn_TestShader.Invalidate()
    End Sub

    Private Sub pn_TestShader_Paint(sender As Object, e As PaintEventArgs) Handles pn_TestShader.Paint
        If ShaderPreview IsNot Nothing Then e.Graphics.DrawImage(ShaderPreview, 0, 0)
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ' Suggests the selected shader's file name and saves the editor's text as it stands, edits
        ' included.
        Dim DialogWindow As New SaveFileDialog With {.Filter = "Shaders (*.fx)|*.fx|All files (*.*)|*.*", .FileName = IO.Path.GetFileName(cb_Shaders.Text)}
        If DialogWindow.ShowDialog(Me) = DialogResult.OK Then IO.File.WriteAllText(DialogWindow.FileName, rtb_ShaderCode.Text)
    End Sub

#End Region

#Region "Impromptu sim"

    Private Sub btn_AddWeapon_Click(sender As Object, e As EventArgs) Handles btn_AddWeapon.Click
        ' Only the item's name is stored; btn_RunImpromptuSim_Click looks each one up again.
        If cb_WeaponsAndAmmo.SelectedItem IsNot Nothing Then lb_WeaponsAndAmmo.Items.Add(cb_WeaponsAndAmmo.SelectedItem)
    End Sub

    Private Function RollBetween(min As NumericUpDown, max As NumericUpDown) As Integer
        ' The bounds are put in order first. Random.Next excludes its upper bound, so min 3 and
        ' max 6 give 3, 4 or 5, and equal bounds give that value. CInt rounds the decimal values.
        Return Core.RND.Next(CInt(Math.Min(min.Value, max.Value)), CInt(Math.Max(min.Value, max.Value)))
    End Function

    ''' <summary>
    ''' Fights a party made from the tab's settings against the enemies it sets, as often as
    ''' Iterations says, on copies only, and reports the totals. The party's relationships stand
    ''' among the game's for the run, since the simulation copies them from there.
    ''' </summary>
    Private Sub btn_RunImpromptuSim_Click(sender As Object, e As EventArgs) Handles btn_RunImpromptuSim.Click
        lbl_SimState.Text = "Running..."
        ' Refresh paints the label now, because the run below blocks the UI thread until it
        ' finishes.
        lbl_SimState.Refresh()
        Dim Party As New SurvivorManager.SurvivorCollection
        For i As Integer = 1 To nup_SimSurvivors.Value
            ' Each member is made as an NPC, then marked as not an NPC, with its four statistics
            ' rolled separately.
            Dim s As SurvivorManager.Survivor = SurvivorManager.CreateNewNPCSurvivor()
            s.IsNPC = False
            s.Statistics = New SurvivorManager.Survivor.SurvivorStatistics(RollBetween(nup_SimVigour, nup_SimVigourMax), RollBetween(nup_SimAcumen, nup_SimAcumenMax),
                                                                           RollBetween(nup_SimWits, nup_SimWitsMax), RollBetween(nup_SimGrit, nup_SimGritMax), s)
            Party.Add(s)
        Next
        Dim Relationships As New List(Of SurvivorManager.Relationship)
        ' One relationship per unordered pair: n survivors give n(n-1)/2, so four give six. Each
        ' is also added to the game's relationships and taken out again in the Finally block.
        For a As Integer = 0 To Party.Count - 1
            For b As Integer = a + 1 To Party.Count - 1
                Relationships.Add(New SurvivorManager.Relationship(Party(a), Party(b)) With {.Score = RollBetween(nup_SimRelationships, nup_SimRelationshipsMax)})
                GameState.Survivors.Relationships.Add(Relationships.Last)
            Next
        Next
        Dim Equipment As New ItemManager.ItemCollection
        For Each Name As String In lb_WeaponsAndAmmo.Items
            ' Each listed name adds its own clone, so a name listed twice gives two items. The
            ' same collection is passed to every iteration.
            Equipment.Add(ItemManager.ItemDatabase.GetItemWithName(Name).Clone(True))
        Next

        Dim Victories, SurvivorsKilled, EnemiesKilled As Integer
        ' The Finally block resets this flag and removes the added relationships even when an
        ' iteration throws.
        BattleManager.ImpromptuBattleSimulationMode = True
        Try
            For i As Integer = 1 To nup_Iterations.Value
                ' The enemy weapon quality is passed as the list's SelectedIndex.
                Dim b As BattleManager.BattleResult = BattleManager.DoImpromptuBattleSimulation(Party, nup_SimEnemySurvivors.Value, nup_SimPercentRanged.Value, cb_SimEnemyWeaponQuality.SelectedIndex,
                                                                                                False, Nothing, nup_SimDuration.Value, nup_SimHandicap.Value, False, BattleManager.SurvivorBattleResult.CombatDistances.Close, Equipment)
                ' A battle counts as a victory when at least one party survivor is alive at its
                ' end.
                If b.SurvivorsAlive.Count > 0 Then Victories += 1
                SurvivorsKilled += b.SurvivorsKilled.Count
                EnemiesKilled += b.EnemySurvivorsKilled.Count
            Next
        Finally
            BattleManager.ImpromptuBattleSimulationMode = False
            For Each r As SurvivorManager.Relationship In Relationships
                GameState.Survivors.Relationships.Remove(r)
            Next
        End Try

        ' Every total is out of what all iterations could give. For example, 20 iterations with 13
        ' victories give 65.0%, and a party of 4 gives 80 possible survivor deaths.
        tb_SimResults.Text = "Iterations: " & nup_Iterations.Value & vbNewLine &
                             "Victories: " & Victories & " (" & (Victories / nup_Iterations.Value * 100).ToString("0.0") & "%)" & vbNewLine &
                             "Survivors killed: " & SurvivorsKilled & " of " & (Party.Count * nup_Iterations.Value) & vbNewLine &
                             "Enemies killed: " & EnemiesKilled & " of " & (nup_SimEnemySurvivors.Value * nup_Iterations.Value)
        lbl_SimState.Text = "Sim results"
    End Sub

#End Region

End Class
