''' <summary>
''' The views of the game window besides the diary. Each is drawn into GameView once the window has
''' changed to it (InterfaceManager.StateChangeCompleted), with widgets for what the player picks:
''' the town map, a dilemma, a new survivor, the relationships, the supplies and the victory items.
''' </summary>
Partial Public Class GameWindow
    ''' <summary>The survivors picked on the town map to move, with the raid action they will take.</summary>
    Public MoveGroup As New SurvivorManager.SurvivorCollection
    Public MoveAction As LocationManager.RaidActions = LocationManager.RaidActions.Investigate
    ''' <summary>The widgets of the view on show; they go when the view changes.</summary>
    Private ViewWidgets As New List(Of Widget)
    ''' <summary>
    ''' The last image drawn of each view. Drawing the view again frees it unless it is on show,
    ''' as the town map's is when InterfaceManager puts it back.
    ''' </summary>
    Private ViewImages As New Dictionary(Of InterfaceManager.GameViewStates, DX9Renderer.TexturePlus)
    ''' <summary>The strip along the bottom of the town map with the selected location and the view's buttons.</summary>
    Private Shared ReadOnly Strip As New Rectangle(0, 698, 1024, 70)
    Private Shared ReadOnly Paper As Color = Color.FromArgb(226, 214, 184), Ink As Color = Color.FromArgb(40, 36, 70)
    Private Shared ReadOnly InkBrush As New SolidBrush(Ink), StripBrush As New SolidBrush(Color.FromArgb(230, Paper))

    ''' <summary>Makes the diary's ways to the town map and the victory items, and follows the view's changes.</summary>
    Private Sub InitialiseViews()
        ' RenderView shows them as the game opens.
        Dim map As New Widget("Map", pn_Game, New Point(16, 736)) With {.Size = New Size(110, 26), .Font = InterfaceManager.HandwritingFont, .Text = "Town map", .TextColour = Ink}
        AddHandler map.Click, Sub() If Not EventsManager.IsSimulationRunning Then InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.TownMap)
        Dim victory As New Widget("VictoryItems", pn_Game, New Point(140, 736)) With {.Size = New Size(130, 26), .Font = InterfaceManager.HandwritingFont, .Text = "Victory items", .TextColour = Ink}
        AddHandler victory.Click, Sub()
                                      If EventsManager.IsSimulationRunning Then Exit Sub
                                      InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.VictoryItems)
                                      ' The change to the view completes once this has played (InterfaceManager.AnimationWatcher).
                                      InterfaceManager.Animator.AddNewAnimation("ShiftViewToVictoryItems", Function() True)
                                      InterfaceManager.Animator.PlayAnimation("ShiftViewToVictoryItems")
                                  End Sub
        AddHandler InterfaceManager.StateChangeCompleted, Sub(n, o) If InvokeRequired Then Invoke(New MethodInvoker(AddressOf RenderView)) Else RenderView()
    End Sub

    ''' <summary>Draws the view on show into GameView and lays out its widgets; the diary draws itself.</summary>
    Public Sub RenderView()
        SyncLock WidgetManager.Widgets
            WidgetManager.Widgets.RemoveAll(Function(w) ViewWidgets.Contains(w))
        End SyncLock
        ViewWidgets.Clear()
        Dim inDiary As Boolean = InterfaceManager.GameViewState = InterfaceManager.GameViewStates.Diary
        ' A diary opened to read has neither.
        WidgetManager.GetWidget("Map").Visible = inDiary And Not InterfaceManager.DiaryReadingMode
        WidgetManager.GetWidget("VictoryItems").Visible = WidgetManager.GetWidget("Map").Visible And GameManager.CurrentGameMode <> GameManager.GameModes.Survive
        Dim g As Graphics = DX9Renderer.CreateDrawableDX9Graphic(FrameArea.Size)
        g.Clear(Paper)
        Select Case InterfaceManager.GameViewState
            Case InterfaceManager.GameViewStates.TownMap : DrawTownMap(g)
            Case InterfaceManager.GameViewStates.Dilemma : DrawDilemma(g)
            Case InterfaceManager.GameViewStates.NewSurvivor : DrawNewSurvivor(g)
            Case InterfaceManager.GameViewStates.Relationship : DrawRelationships(g)
            Case InterfaceManager.GameViewStates.Equip : DrawSupplies(g)
            Case InterfaceManager.GameViewStates.VictoryItems : DrawVictoryItems(g)
            Case Else
                DX9Renderer.FinaliseDrawableDX9Graphic(g).Dispose()
                If inDiary Then GameView = Nothing
                Exit Sub
        End Select
        Select Case InterfaceManager.GameViewState
            Case InterfaceManager.GameViewStates.TownMap
                AddViewButton("Diary", New Point(16, 736), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary))
                AddViewButton("Relationships", New Point(140, 736), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Relationship))
                AddViewButton("Supplies", New Point(300, 736), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Equip))
            Case InterfaceManager.GameViewStates.Relationship, InterfaceManager.GameViewStates.Equip
                AddViewButton("Town map", New Point(16, 736), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.TownMap))
            Case InterfaceManager.GameViewStates.VictoryItems
                AddViewButton("Diary", New Point(16, 736), Sub() InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary))
        End Select
        Dim old As DX9Renderer.TexturePlus = Nothing
        If ViewImages.TryGetValue(InterfaceManager.GameViewState, old) AndAlso old IsNot GameView Then old.Dispose()
        GameView = DX9Renderer.FinaliseDrawableDX9Graphic(g)
        ViewImages(InterfaceManager.GameViewState) = GameView
        ForceRedraw()
    End Sub

    Private Function AddViewButton(text As String, location As Point, onClick As Action) As Widget
        Dim w As New Widget("View_" & text, pn_Game, location) With {.Font = InterfaceManager.HandwritingFont, .Text = text, .TextColour = Ink}
        w.Size = New Size(TextRenderer.MeasureText(text, w.Font).Width + 8, w.Font.Height + 6)
        w.EnableGlowOnHover()
        AddHandler w.Click, Sub() onClick()
        ViewWidgets.Add(w)
        Return w
    End Function

    Private Shared Sub DrawPhoto(g As Graphics, t As DX9Renderer.TexturePlus, location As Point)
        If t Is Nothing Then Exit Sub
        Using b As Bitmap = t.ToGDIPlusBitmap
            g.DrawImage(b, location)
        End Using
    End Sub

#Region "Town map"
    ''' <summary>
    ''' The streets and buildings of MapManager.GameMap, the buildings' map symbols, the spotted
    ''' zombies and where the survivors are or go; below, the selected location with its survivors
    ''' to pick for a move group and the raid action. Clicking another building sends the group there.
    ''' </summary>
    Private Sub DrawTownMap(g As Graphics)
        Dim map As MapManager.TownMap = MapManager.GameMap
        Dim cell As Integer = map.GridSize
        Using road As New SolidBrush(Color.FromArgb(200, 188, 160)), pen As New Pen(Ink, 2), red As New SolidBrush(Color.DarkRed)
            For x = 0 To map.CollisionGrid.GetUpperBound(0)
                For y = 0 To map.CollisionGrid.GetUpperBound(1)
                    If map.CollisionGrid(x, y) = 255 Then g.FillRectangle(road, x * cell, y * cell, cell, cell)
                Next
            Next
            For Each b In map.Buildings
                g.DrawRectangle(pen, b.BoundingBox)
                If b.Location Is Nothing Then Continue For
                If b.Location Is GameState.Locations.SelectedLocation Then g.FillRectangle(Brushes.Wheat, b.BoundingBox)
                Dim centre As New Point(b.BoundingBox.X + b.BoundingBox.Width \ 2 - 8, b.BoundingBox.Y + b.BoundingBox.Height \ 2 - 6)
                For Each symbol As MapManager.MapSymbolNames In [Enum].GetValues(GetType(MapManager.MapSymbolNames))
                    If b.HasMapSymbol(symbol) Then g.DrawString(If(symbol = MapManager.MapSymbolNames.Cross, "X", If(symbol = MapManager.MapSymbolNames.QuestionMark, "?", "O")), InterfaceManager.HandwritingFontBold, red, centre)
                Next
                Dim l As LocationManager.Location = b.Location
                With AddViewButton(If(b.BoundingBox.Bottom > Strip.Top OrElse TextRenderer.MeasureText(l.Name, InterfaceManager.HandwritingFontSmall).Width > b.BoundingBox.Width, "", l.Name), b.BoundingBox.Location, Sub() ClickLocation(l))
                    .Font = InterfaceManager.HandwritingFontSmall
                    .Size = b.BoundingBox.Size
                End With
                If l.Survivors.Count > 0 Then g.FillEllipse(Brushes.SteelBlue, b.EntryPoint.X - 5, b.EntryPoint.Y - 5, 10, 10)
            Next
            For Each tb As MapManager.TownBit In map.GridInformation
                If tb.Zombies.GetSpottedZombies.Count > 0 Then g.FillEllipse(red, tb.Location.X * cell + 4, tb.Location.Y * cell + 4, cell - 8, cell - 8)
            Next
            For Each s In GameState.Survivors.LivingSurvivors
                If s.DestinationLocation IsNot Nothing AndAlso s.Location IsNot Nothing AndAlso s.Location.Building IsNot Nothing Then g.DrawLine(Pens.SteelBlue, s.Location.Building.EntryPoint, s.DestinationLocation.Building.EntryPoint)
            Next
            ' The debug window's town map switches: the closed cells, the cells in front of each
            ' building, each cell's zombies and noise, and the groups on the move with their paths.
            For Each tb As MapManager.TownBit In map.GridInformation
                Dim r As New Rectangle(tb.Location.X * cell, tb.Location.Y * cell, cell - 1, cell - 1)
                If DebugManager.TownMapDebugOptions.DrawCollision AndAlso map.CollisionGrid(tb.Location.X, tb.Location.Y) = 0 Then g.FillRectangle(New SolidBrush(Color.FromArgb(80, Color.Black)), r)
                If DebugManager.TownMapDebugOptions.DrawTownBits AndAlso tb.AdjacentBuilding IsNot Nothing Then g.DrawRectangle(Pens.Green, r)
                If DebugManager.TownMapDebugOptions.DrawNoise AndAlso tb.Noise > 0 Then g.FillRectangle(New SolidBrush(Color.FromArgb(CInt(Math.Min(200, tb.Noise * 2)), Color.Orange)), r)
                If DebugManager.TownMapDebugOptions.DrawZombieCounts AndAlso tb.Zombies.Count > 0 Then g.DrawString(tb.Zombies.Count.ToString, SystemFonts.DefaultFont, red, r.Location)
            Next
            If DebugManager.TownMapDebugOptions.DrawSurvivorGroups Then
                For Each group In SurvivorManager.SurvivorMoveGroups.ToList
                    If group.Path IsNot Nothing AndAlso group.Path.Count > 1 Then g.DrawLines(Pens.Blue, group.Path.ToArray)
                    If group.CurrentTownBit IsNot Nothing Then g.DrawString(group.Survivors.Count.ToString, SystemFonts.DefaultFont, Brushes.Blue, group.CurrentTownBit.Location.X * cell, group.CurrentTownBit.Location.Y * cell)
                Next
            End If
        End Using
        g.FillRectangle(StripBrush, Strip)
        Dim selected As LocationManager.Location = GameState.Locations.SelectedLocation
        If selected Is Nothing Then Exit Sub
        ' Right of the watch, which stays over the strip.
        g.DrawString(selected.Name & ":", InterfaceManager.HandwritingFontBold, InkBrush, 140, Strip.Top + 6)
        Dim left As Integer = 148 + CInt(g.MeasureString(selected.Name & ":", InterfaceManager.HandwritingFontBold).Width)
        For Each s In selected.Survivors.ToList
            Dim survivor As SurvivorManager.Survivor = s
            Dim mark As String = If(MoveGroup.Contains(s), "[x] ", "[ ] ") & s.Name & If(s.DestinationLocation IsNot Nothing, " (to " & s.DestinationLocation.Name & ")", "")
            left += AddViewButton(mark, New Point(left, Strip.Top + 4), Sub() ToggleMover(survivor)).Size.Width + 8
        Next
        AddViewButton("Raid: " & MoveAction.ToString, New Point(440, 736), Sub()
                                                                                          MoveAction = CType((MoveAction + 1) Mod [Enum].GetValues(GetType(LocationManager.RaidActions)).Length, LocationManager.RaidActions)
                                                                                          RenderView()
                                                                                      End Sub)
    End Sub

    ''' <summary>
    ''' Selects the location, or sends the move group there when it is another one. With the debug
    ''' window's Make noise on, the click makes a very loud noise in front of it first; with Plot
    ''' circle, the cells that its zombie radius (1.5) reaches are painted into the noise.
    ''' </summary>
    Private Sub ClickLocation(l As LocationManager.Location)
        If DebugManager.TownMapDebugOptions.MakeNoise Then l.MakeNoise(MapManager.Loudness.VeryHigh)
        If DebugManager.TownMapDebugOptions.PlotCircle Then l.GetZombiesInRadiusAroundLocation(1.5F, True)
        If MoveGroup.Count > 0 AndAlso l IsNot GameState.Locations.SelectedLocation Then SendMoveGroup(l)
        SetSelectedLocation(l)
        RenderView()
    End Sub

    ''' <summary>Picks a survivor for the move group, or drops them from it; a survivor already on the way stays home.</summary>
    Private Sub ToggleMover(s As SurvivorManager.Survivor)
        If s.DestinationLocation IsNot Nothing Then
            s.CancelMoveToLocation()
        ElseIf MoveGroup.Contains(s) Then
            MoveGroup.Remove(s)
        Else
            MoveGroup.Add(s)
        End If
        RenderView()
    End Sub

    ''' <summary>
    ''' Sends the move group to the destination during the next turn with the raid action; the
    ''' action's loadout goes with them from their location's supplies: its weapons and tools that
    ''' are there, and its rounds as far as the supplies have them.
    ''' </summary>
    Public Sub SendMoveGroup(destination As LocationManager.Location)
        For Each s In MoveGroup
            Dim origin As LocationManager.Location = s.Location
            origin.RaidActions(destination) = MoveAction
            If ItemManager.EquipmentLoadouts.ContainsKey(MoveAction) AndAlso Not origin.MoveItemPools.ContainsKey(destination) Then
                Dim pool As New ItemManager.ItemCollection
                For Each i In ItemManager.EquipmentLoadouts(MoveAction)
                    Dim item As ItemManager.Item = i
                    If Not item.Stacks Then
                        If origin.GetAllItems.Contains(item) Then pool.Add(item)
                    Else
                        ' A stack of its own: the departure takes its quantity from the supplies by name.
                        Dim rounds As ItemManager.Item = item.Clone(False)
                        rounds.Quantity = Math.Min(item.Quantity, origin.GetAllItems.Where(Function(o) o.Name = item.Name).Sum(Function(o) o.Quantity))
                        pool.Add(rounds)
                    End If
                Next
                origin.MoveItemPools(destination) = pool
            End If
            LocationManager.SetNewLocationForCurrentMoveGroup(origin)
            s.MoveSurvivorToLocationDuringNextTurn(destination)
        Next
        MoveGroup.Clear()
    End Sub
#End Region

#Region "Dilemma and new survivor"
    ''' <summary>The current dilemma's text and photo, and a button for each of its choices.</summary>
    Private Sub DrawDilemma(g As Graphics)
        Dim d As EventsManager.Dilemma = EventsManager.CurrentDilemma
        If d Is Nothing Then Exit Sub
        DrawPhoto(g, d.PhotoTexture, New Point(560, 60))
        g.DrawString(d.LongDescription, InterfaceManager.HandwritingFont, InkBrush, New RectangleF(60, 60, 480, 420))
        Dim y As Integer = 500
        For Each c In d.ChildDilemmas.ToList
            Dim choice As EventsManager.Dilemma = c
            AddViewButton("- " & c.ShortDescription, New Point(60, y), Sub() ChooseDilemmaOption(choice))
            y += 34
        Next
    End Sub

    ''' <summary>
    ''' Runs the choice, writes what it tells in the diary at the dilemma's location and closes
    ''' the dilemma; the next one waiting comes up, or the diary, where the simulation resumes.
    ''' </summary>
    Public Sub ChooseDilemmaOption(choice As EventsManager.Dilemma)
        Dim d As EventsManager.Dilemma = EventsManager.CurrentDilemma
        choice.Location = d.Location
        choice.Variables = d.Variables
        Dim text As String = choice.Run()
        If Not String.IsNullOrEmpty(text) Then DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(text, d.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.High))
        GameState.Dilemmas.ActiveDilemmas.Remove(d)
        EventsManager.CurrentDilemma = GameState.Dilemmas.ActiveDilemmas.FirstOrDefault
        If EventsManager.CurrentDilemma IsNot Nothing Then
            RenderView()
        Else
            InterfaceManager.SetGameViewState(InterfaceManager.GameViewStates.Diary)
        End If
    End Sub

    ''' <summary>The new survivor's photo and story, with accept and reject.</summary>
    Private Sub DrawNewSurvivor(g As Graphics)
        Dim s As SurvivorManager.Survivor = NewSurvivorView.Survivor
        If s Is Nothing Then Exit Sub
        DrawPhoto(g, s.RenderedSurvivorPortrait, New Point(560, 60))
        g.DrawString(s.Name & vbLf & vbLf & SurvivorManager.GetNewSurvivorBiography(s), InterfaceManager.HandwritingFont, InkBrush, New RectangleF(60, 60, 480, 420))
        AddViewButton("Accept", New Point(60, 520), Sub() NewSurvivorView.Decide(True))
        AddViewButton("Reject", New Point(260, 520), Sub() NewSurvivorView.Decide(False))
    End Sub

    Partial Public Class NewSurvivorViewControl
        ''' <summary>
        ''' The player's answer: the survivor joins with what they carry, or is turned away; the
        ''' diary comes back and the simulation resumes.
        ''' </summary>
        Public Sub Decide(accept As Boolean)
            ' What they carry is told either way: the scripts' rejection names it too.
            Dim hasClue As Boolean = False
            Dim items As ItemManager.ItemCollection = SurvivorManager.GetNewSurvivorItems(Survivor, hasClue)
            If accept Then
                SurvivorManager.ProcessNewSurvivorAccepted(Survivor, items, hasClue)
            Else
                SurvivorManager.ProcessNewSurvivorRejected(Survivor)
            End If
            Survivor = Nothing
            If InterfaceManager.GameWindow IsNot Nothing Then InterfaceManager.GameWindow.ToggleSurvivorViewMode()
        End Sub
    End Class
#End Region

#Region "Relationships, supplies and victory items"
    ''' <summary>The survivor the relationships view makes up rumours about, and the rumours offered.</summary>
    Private RumourSurvivor As SurvivorManager.Survivor
    Private OfferedRumours As New List(Of SurvivorManager.Rumour)

    ''' <summary>
    ''' The survivors around a circle, each pair joined by a line coloured from red (hate) to
    ''' green (love) by their relationship's score out of 10. A click on a survivor offers the
    ''' rumours that can be spread about them, one a day: a click on an option in green changes
    ''' it, and the rumour spread is applied in the next turn.
    ''' </summary>
    Private Sub DrawRelationships(g As Graphics)
        Dim all As List(Of SurvivorManager.Survivor) = GameState.Survivors.LivingSurvivors.ToList
        Dim at = Function(i As Integer) New Point(CInt(400 + 200 * Math.Cos(2 * Math.PI * i / all.Count)), CInt(250 + 200 * Math.Sin(2 * Math.PI * i / all.Count)))
        For i = 0 To all.Count - 1
            For j = i + 1 To all.Count - 1
                Dim r As SurvivorManager.Relationship = SurvivorManager.Relationships(all(i), all(j))
                If r Is Nothing Then Continue For
                Using p As New Pen(InterfaceManager.ColourFromPercentage(CInt(r.Score), 10), 3)
                    g.DrawLine(p, at(i), at(j))
                End Using
            Next
        Next
        For i = 0 To all.Count - 1
            Dim s As SurvivorManager.Survivor = all(i)
            AddViewButton(If(s Is RumourSurvivor, "> ", "") & s.Name, at(i), Sub() OfferRumours(s))
        Next
        If EventsManager.WasRumourSharedToday Then OfferedRumours.Clear()
        Dim y As Integer = 480
        For Each r In OfferedRumours.Take(4)
            Dim rumour As SurvivorManager.Rumour = r
            Dim highlights As List(Of Widget.Highlight) = Nothing
            Dim w = AddViewButton(SurvivorManager.Rumour.ParseRumourString(r.Text, r.Choices, r, highlights), New Point(40, y), Sub() Return)
            w.Size = New Size(700, 52)
            For Each h In highlights
                h.Callback = AddressOf ChangeRumourOption
            Next
            w.Highlights = highlights
            AddViewButton("Spread", New Point(760, y), Sub() SpreadRumour(rumour))
            y += 56
        Next
    End Sub

    Private Sub OfferRumours(s As SurvivorManager.Survivor)
        RumourSurvivor = s
        OfferedRumours.Clear()
        For Each kv In EventsManager.RumourDatabase
            If Not SurvivorManager.IsValidRumour(kv.Key) OrElse Not kv.Value.ConditionsMet(s) Then Continue For
            Dim r As New SurvivorManager.Rumour With {.RumourType = kv.Key, .Text = kv.Value.GetDescription(s), .Processor = kv.Value}
            For Each o In SurvivorManager.Rumour.GetRumourOptions(r.Text)
                r.Choices(o.Key) = o.Value(0)
            Next
            OfferedRumours.Add(r)
        Next
        RenderView()
    End Sub

    ''' <summary>The option clicked becomes the next of its choices.</summary>
    Private Sub ChangeRumourOption(h As Widget.Highlight)
        Dim p As SurvivorManager.Rumour.OptionPacket = h.Tag
        Dim options As List(Of String) = SurvivorManager.Rumour.GetRumourOptions(p.SourceRumour.Text)(p.Identifier)
        p.SourceRumour.Choices(p.Identifier) = options((options.IndexOf(p.SourceRumour.Choices(p.Identifier)) + 1) Mod options.Count)
        RenderView()
    End Sub

    ''' <summary>The survivor carries the rumour; the next turn applies it (EventsManager).</summary>
    Public Sub SpreadRumour(r As SurvivorManager.Rumour)
        RumourSurvivor.Rumours(r.RumourType) = r
        OfferedRumours.Clear()
        RenderView()
    End Sub

    ''' <summary>
    ''' The supplies of the selected location: a click marks an item for junk (or unmarks it), and
    ''' its "+" puts it in the loadout of the raid action shown on the right (the town map's), which
    ''' a group sent with that action takes along; a click on the loadout's entry takes it out.
    ''' </summary>
    Private Sub DrawSupplies(g As Graphics)
        Dim l As LocationManager.Location = GameState.Locations.SelectedLocation
        If l Is Nothing Then Exit Sub
        g.DrawString(l.Name & ": supplies (click to junk, + for the raid)", InterfaceManager.HandwritingFontBold, InkBrush, 40, 30)
        Dim y As Integer = 70
        For Each i As ItemManager.Item In l.GetAllItems.ToList.Take(27)
            Dim item As ItemManager.Item = i
            AddViewButton(If(i.MarkForJunk, "[junk] ", "") & i.Name & If(i.Quantity > 1, " x" & i.Quantity, ""), New Point(40, y), Sub()
                                                                                                                  item.MarkForJunk = Not item.MarkForJunk
                                                                                                                  RenderView()
                                                                                                              End Sub)
            AddViewButton("+", New Point(470, y), Sub()
                                                      ToggleLoadoutItem(MoveAction, item)
                                                      RenderView()
                                                  End Sub)
            y += 23
        Next
        AddViewButton("Raid: " & MoveAction.ToString, New Point(520, 70), Sub()
                                                                              MoveAction = CType((MoveAction + 1) Mod [Enum].GetValues(GetType(LocationManager.RaidActions)).Length, LocationManager.RaidActions)
                                                                              RenderView()
                                                                          End Sub)
        If Not ItemManager.EquipmentLoadouts.ContainsKey(MoveAction) Then Exit Sub
        y = 100
        For Each i In ItemManager.EquipmentLoadouts(MoveAction).ToList
            Dim item As ItemManager.Item = i
            AddViewButton("- " & i.Name & If(i.Stacks, " x" & i.Quantity, ""), New Point(520, y), Sub()
                                                                                                      ToggleLoadoutItem(MoveAction, item)
                                                                                                      RenderView()
                                                                                                  End Sub)
            y += 23
        Next
    End Sub

    ''' <summary>
    ''' Puts the item in the raid action's loadout (ItemManager.EquipmentLoadouts), or takes out what
    ''' the loadout holds of it. A weapon or tool goes itself, the action in its LoadoutGroups, which
    ''' its save keeps; rounds go as a stack of their own, as many as the stack clicked holds, which
    ''' the game's save keeps by their type (GameManager.StateInformation).
    ''' </summary>
    Public Shared Sub ToggleLoadoutItem(action As LocationManager.RaidActions, item As ItemManager.Item)
        If Not ItemManager.EquipmentLoadouts.ContainsKey(action) Then ItemManager.EquipmentLoadouts.Add(action, New ItemManager.ItemCollection)
        Dim loadout As ItemManager.ItemCollection = ItemManager.EquipmentLoadouts(action)
        Dim held As ItemManager.Item = loadout.FirstOrDefault(Function(i) i Is item OrElse (item.Stacks AndAlso i.Name = item.Name))
        If held IsNot Nothing Then
            loadout.Remove(held)
            held.LoadoutGroups.Remove(action)
        Else
            If Not item.Stacks Then item.LoadoutGroups.Add(action)
            loadout.Add(item)
        End If
    End Sub

    ''' <summary>The victory items found so far, each with its text, over the whole page: the photos come back with the diary.</summary>
    Private Sub DrawVictoryItems(g As Graphics)
        HideSurvivorPhotos()
        Dim x As Integer = 40
        For Each r In RescueItemManager.DiscoveredRescueItems
            DrawPhoto(g, r.Texture, New Point(x, 60))
            g.DrawString(r.Name & vbLf & r.Text, InterfaceManager.HandwritingFont, InkBrush, New RectangleF(x, 420, 300, 280))
            x += 320
        Next
    End Sub
#End Region

End Class
