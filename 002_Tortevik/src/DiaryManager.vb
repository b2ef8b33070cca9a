''' <summary>
''' The diary the game is told through. Entries made during a turn wait in PendingEntries until
''' DoDiaryUpdate writes them into DiaryEntries, one day at a time: by priority, then grouped by
''' location, each group in the order its first entry came. The diary is then laid out into pages
''' and written to DiaryFilePath, which the main menu reads back to read the diary.
''' </summary>
Public Class DiaryManager

    Public Shared DiaryEntries As New List(Of DiaryEntry)
    Public Shared Renderer As New DiaryRenderer

    Private Shared PendingEntries As New List(Of DiaryEntry)
    ''' <summary>
    ''' Entries made between BeginDiaryEntryBuffering and EndDiaryEntryBuffering, held here until
    ''' FlushDiaryEntryBuffer, so they follow whatever was written in the meantime.
    ''' </summary>
    Private Shared HeldEntries As New List(Of DiaryEntry)
    Private Shared _buffering As Boolean

    ''' <summary>
    ''' The diary of the game being played, rewritten at every diary update.
    ''' </summary>
    Public Shared ReadOnly Property DiaryFilePath As String
        Get
            Return DataManager.GameUserDataPath & "\diary.xml"
        End Get
    End Property

    ''' <summary>
    ''' True while entries made since the last diary update wait to be written. A new day alone is
    ''' not an entry.
    ''' </summary>
    Public Shared ReadOnly Property BufferedEntriesExist As Boolean
        Get
            Return PendingEntries.Any(Function(e) Not TypeOf e Is DiaryDay)
        End Get
    End Property

    Public Shared Sub AddEntry(entry As DiaryEntry)
        If _buffering Then HeldEntries.Add(entry) Else PendingEntries.Add(entry)
    End Sub

    ''' <summary>
    ''' The parts are joined, as written, into one entry of normal priority.
    ''' </summary>
    Public Shared Sub AddEntry(l As LocationManager.Location, ParamArray textParts As String())
        AddEntry(New StaticDiaryEntry(String.Concat(textParts), l))
    End Sub

    ''' <summary>
    ''' A photo made from a texture asset, with the shader and the caption written under it.
    ''' </summary>
    Public Shared Sub AddEntry(l As LocationManager.Location, textureName As String, shader As DX9Renderer.ShaderEffect, caption As String)
        AddEntry(New PhotoDiaryEntry(InterfaceManager.CreatePhotoTexture(InterfaceManager.TextureAssets(textureName), caption, shader), l))
    End Sub

    ''' <summary>
    ''' A note is pasted in straight and at up to the page's width, where photos are smaller and
    ''' askew.
    ''' </summary>
    Public Shared Sub AddNoteEntry(l As LocationManager.Location, texture As DX9Renderer.TexturePlus)
        AddEntry(New PhotoDiaryEntry(texture, l) With {.IsNote = True})
    End Sub

    Public Shared Sub AddRescueItemNoteEntry(l As LocationManager.Location, ri As RescueItemManager.RescueItem)
        AddNoteEntry(l, ri.UIWidget.Texture)
    End Sub

    Public Shared Sub AddRescueItemPhotoEntry(l As LocationManager.Location, ri As RescueItemManager.RescueItem)
        AddEntry(New PhotoDiaryEntry(ri.UIWidget.Texture, l))
    End Sub

    ''' <summary>
    ''' Battle reports are written at the end of the turn with High priority. Text given here goes
    ''' before every High entry of the current day, and so before the report of the location.
    ''' </summary>
    Public Shared Sub PrependToBattleResults(l As LocationManager.Location, text As String)
        PendingEntries.Insert(PendingEntries.FindLastIndex(Function(e) TypeOf e Is DiaryDay) + 1, New StaticDiaryEntry(text, l, DiaryEntry.DiaryEntryPriorities.High))
    End Sub

    Public Shared Sub BeginDiaryEntryBuffering()
        _buffering = True
    End Sub

    Public Shared Sub EndDiaryEntryBuffering()
        _buffering = False
    End Sub

    Public Shared Sub FlushDiaryEntryBuffer()
        PendingEntries.AddRange(HeldEntries)
        HeldEntries.Clear()
    End Sub

    ''' <summary>
    ''' Starts a new page, headed with today's date.
    ''' </summary>
    Public Shared Sub CreateNewDay()
        PendingEntries.Add(New DiaryDay(GameState.Time.Now))
    End Sub

    ''' <summary>
    ''' Writes the waiting entries into the diary, lays out the pages and opens the diary where the
    ''' new entries begin. The diary file is rewritten and, while the game goes on, the game saved.
    ''' </summary>
    Public Shared Sub DoDiaryUpdate()
        Dim firstNew As Integer = DiaryEntries.Count
        Dim day As New List(Of DiaryEntry)
        Dim writeDay = Sub()
                           ' OrderBy is stable, so entries of one priority keep the order they came in.
                           DiaryEntries.AddRange(day.OrderBy(Function(e) e.Priority).GroupBy(Function(e) e.SourceLocation).SelectMany(Function(g) g))
                           day.Clear()
                       End Sub
        For Each e In PendingEntries
            If TypeOf e Is DiaryDay Then
                writeDay()
                DiaryEntries.Add(e)
            Else
                day.Add(e)
            End If
        Next
        writeDay()
        PendingEntries.Clear()

        Renderer.Layout(DiaryEntries, firstNew)
        Export(Nothing, Nothing)
        If Not GameManager.IsGameOver Then DataManager.SaveGame()
    End Sub

    ''' <summary>
    ''' Writes the entries (the whole diary when Nothing) to the file (DiaryFilePath when Nothing).
    ''' Photos are written as images; locations by the name the diary gives them.
    ''' </summary>
    Public Shared Sub Export(fileName As String, entries As IEnumerable(Of DiaryEntry))
        If fileName Is Nothing Then fileName = DiaryFilePath
        If entries Is Nothing Then entries = DiaryEntries
        Dim diary = <diary><%= From e In entries Select EntryToXML(e) %></diary>
        diary.Save(fileName)
    End Sub

    ''' <summary>
    ''' Replaces the diary with the one in the file and opens it at its first page. The entries
    ''' keep their locations' names but belong to no location.
    ''' </summary>
    Public Shared Sub Import(fileName As String)
        DiaryEntries = XElement.Load(fileName).Elements.Select(Function(x) EntryFromXML(x)).ToList
        PendingEntries.Clear()
        Renderer.Layout(DiaryEntries, 0)
    End Sub

    Private Shared Function EntryToXML(e As DiaryEntry) As XElement
        Dim x As XElement
        If TypeOf e Is DiaryDay Then
            Return <day date=<%= DirectCast(e, DiaryDay).Day %>/>
        ElseIf TypeOf e Is PhotoDiaryEntry Then
            Dim p As PhotoDiaryEntry = e
            x = <photo note=<%= p.IsNote %>><%= From t In p.Photos Select <texture><%= t.ToGlobal %></texture> %></photo>
        Else
            x = <text><%= DirectCast(e, StaticDiaryEntry).StaticText %></text>
        End If
        x.Add(New XAttribute("priority", e.Priority.ToString), New XAttribute("tag", e.Tag), New XAttribute("location", If(e.LocationName, "")))
        Return x
    End Function

    Private Shared Function EntryFromXML(x As XElement) As DiaryEntry
        Dim e As DiaryEntry
        Select Case x.Name.LocalName
            Case "day"
                Return New DiaryDay(CDate(x.Attribute("date")))
            Case "photo"
                Dim photos = x.<texture>.Select(Function(t) DirectCast(DX9Renderer.TexturePlus.FromGlobal(t.Value), DX9Renderer.TexturePlus)).ToList
                Dim photo = If(photos.Count = 1, New PhotoDiaryEntry(photos(0), Nothing), New PhotoDiaryEntry(photos, Nothing))
                photo.IsNote = CBool(x.@note)
                e = photo
            Case Else
                e = New StaticDiaryEntry(x.Value)
        End Select
        e.Priority = [Enum].Parse(GetType(DiaryEntry.DiaryEntryPriorities), x.@priority)
        e.Tag = x.@tag
        e.ImportedLocationName = If(x.@location = "", Nothing, x.@location)
        Return e
    End Function

    Public Class DiaryEntry
        Public SourceLocation As LocationManager.Location
        Public Priority As DiaryEntryPriorities
        ''' <summary>
        ''' Comma-separated parts; "S:First Last" names a survivor in a photo, "L:n" a location by
        ''' its index in AllLocations.
        ''' </summary>
        Public Tag As String = ""
        Public SocialPostInProgress As Boolean
        Friend ImportedLocationName As String

        ''' <summary>
        ''' The location's diary name where it has one. Nothing for an entry of no location.
        ''' </summary>
        Public ReadOnly Property LocationName As String
            Get
                If SourceLocation Is Nothing Then Return ImportedLocationName
                Return If(String.IsNullOrEmpty(SourceLocation.DiaryNameOverride), SourceLocation.Name, SourceLocation.DiaryNameOverride)
            End Get
        End Property

        ''' <summary>
        ''' The order of entries within a day, first to last.
        ''' </summary>
        Public Enum DiaryEntryPriorities
            High = -1
            None = 0
            Low = 1
            VeryLow = 2
            AlwaysLast = 3
        End Enum
    End Class

    ''' <summary>
    ''' Marks the start of a day: the entries after it are written on a new page under its date.
    ''' </summary>
    Public Class DiaryDay
        Inherits DiaryEntry
        Public Day As Date
        Public Sub New(day As Date)
            Me.Day = day
        End Sub
    End Class

    Public Class StaticDiaryEntry
        Inherits DiaryEntry
        Public StaticText As String
        Public Sub New(Optional text As String = "", Optional l As LocationManager.Location = Nothing, Optional priority As DiaryEntryPriorities = DiaryEntryPriorities.None)
            StaticText = text
            SourceLocation = l
            Me.Priority = priority
        End Sub
    End Class

    ''' <summary>
    ''' One photo (PhotoTexture) or a group pasted in together (PhotoTextures, empty for one photo).
    ''' </summary>
    Public Class PhotoDiaryEntry
        Inherits DiaryEntry
        Public PhotoTexture As DX9Renderer.TexturePlus
        Public PhotoTextures As New List(Of DX9Renderer.TexturePlus)
        Public IsNote As Boolean

        Public Sub New(texture As DX9Renderer.TexturePlus, l As LocationManager.Location)
            PhotoTexture = texture
            SourceLocation = l
        End Sub
        Public Sub New(textures As List(Of DX9Renderer.TexturePlus), l As LocationManager.Location)
            PhotoTextures = textures
            SourceLocation = l
        End Sub

        Friend ReadOnly Property Photos As List(Of DX9Renderer.TexturePlus)
            Get
                If PhotoTextures.Count > 0 Then Return PhotoTextures
                Return New List(Of DX9Renderer.TexturePlus) From {PhotoTexture}.Where(Function(t) t IsNot Nothing).ToList
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The diary's pages as the game window shows them. Pages are transparent, handwritten
    ''' overlays of PageSize, drawn over the book; each is rendered the first time it is shown.
    ''' </summary>
    Public Class DiaryRenderer
        Public Shared ReadOnly PageSize As New Size(420, 600)
        Private Const Margin As Integer = 24, Spacing As Integer = 12, PhotoWidth As Integer = 200
        Private Const ColumnWidth As Integer = 420 - 2 * Margin
        Private Shared InkBrush As New SolidBrush(Color.FromArgb(30, 30, 70))

        Public ViewingPageIndex As Integer
        ''' <summary>
        ''' The page where the entries of the last diary update begin.
        ''' </summary>
        Public EventsPageIndex As Integer
        ''' <summary>
        ''' At most one splat a page, by page index.
        ''' </summary>
        Public BloodSplats As New Dictionary(Of Integer, DX9Renderer.TexturePlus)
        Public Pages As New List(Of Page)

        Public Class Page
            Public Items As New List(Of PageItem)
            Friend Texture As DX9Renderer.TexturePlus
        End Class

        ''' <summary>
        ''' A date, a location's name or an entry, and where it is written on the page.
        ''' </summary>
        Public Class PageItem
            Public Entry As DiaryEntry
            Public Text As String
            Public Font As Font
            Public Bounds As Rectangle
        End Class

        ''' <summary>
        ''' Lays the entries out from the first page. A day begins a page; an entry that does not
        ''' fit goes on to the next, with the location's name if it begins a new location. The
        ''' view turns to the page of entries(firstNew), or to the last page.
        ''' </summary>
        Public Sub Layout(entries As List(Of DiaryEntry), firstNew As Integer)
            For Each p In Pages
                If p.Texture IsNot Nothing Then p.Texture.Dispose()
            Next
            Pages.Clear()
            EventsPageIndex = -1
            Dim y As Integer, lastPlace As String = Nothing
            For i = 0 To entries.Count - 1
                Dim e = entries(i), items As New List(Of PageItem)
                If TypeOf e Is DiaryDay Then
                    lastPlace = Nothing
                    Pages.Add(New Page) : y = Margin
                    items.Add(MeasureItem(e, DirectCast(e, DiaryDay).Day.ToString("dddd, d MMMM", InterfaceManager.DefaultCultureInfo), InterfaceManager.HandwritingFontLarge))
                Else
                    If e.LocationName IsNot Nothing AndAlso e.LocationName <> lastPlace Then items.Add(MeasureItem(Nothing, e.LocationName, InterfaceManager.HandwritingFontBold))
                    lastPlace = e.LocationName
                    items.Add(MeasureItem(e, TryCast(e, StaticDiaryEntry)?.StaticText, InterfaceManager.HandwritingFont))
                    Dim height = items.Sum(Function(item) item.Bounds.Height + Spacing)
                    If Pages.Count = 0 OrElse (y + height > PageSize.Height - Margin AndAlso Pages.Last.Items.Count > 0) Then
                        Pages.Add(New Page) : y = Margin
                    End If
                End If
                For Each item In items
                    item.Bounds.Y = y
                    y += item.Bounds.Height + Spacing
                    Pages.Last.Items.Add(item)
                Next
                If i = firstNew Then EventsPageIndex = Pages.Count - 1
            Next
            If EventsPageIndex = -1 Then EventsPageIndex = Pages.Count - 1
            ViewingPageIndex = EventsPageIndex
        End Sub

        Private Shared Function MeasureItem(e As DiaryEntry, text As String, font As Font) As PageItem
            Dim height As Integer
            If TypeOf e Is PhotoDiaryEntry Then
                height = PhotoRectangles(e, 0).Select(Function(r) r.Height).DefaultIfEmpty(0).Max
            Else
                height = Math.Ceiling(InterfaceManager.GraphicsHelpers.MeasureString(text, font, ColumnWidth).Height)
            End If
            Return New PageItem With {.Entry = e, .Text = text, .Font = font, .Bounds = New Rectangle(Margin, 0, ColumnWidth, height)}
        End Function

        ''' <summary>
        ''' A single photo is centred; a group is fanned out over the column's width, overlapping.
        ''' </summary>
        Private Shared Function PhotoRectangles(e As PhotoDiaryEntry, top As Integer) As List(Of Rectangle)
            Dim photos = e.Photos, rects As New List(Of Rectangle)
            For i = 0 To photos.Count - 1
                Dim scale = Math.Min(1, If(e.IsNote, ColumnWidth, PhotoWidth) / photos(i).Width)
                Dim w As Integer = photos(i).Width * scale, h As Integer = photos(i).Height * scale
                Dim x = If(photos.Count = 1, (ColumnWidth - w) \ 2, i * (ColumnWidth - w) \ (photos.Count - 1))
                rects.Add(New Rectangle(Margin + x, top, w, h))
            Next
            Return rects
        End Function

        ''' <summary>
        ''' Writes the page's text in ink and pastes its photos into a new texture.
        ''' </summary>
        Private Shared Function RenderPage(p As Page) As DX9Renderer.TexturePlus
            Using bmp As New Bitmap(PageSize.Width, PageSize.Height), g = Graphics.FromImage(bmp)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                For Each item In p.Items
                    Dim photoEntry = TryCast(item.Entry, PhotoDiaryEntry)
                    If photoEntry Is Nothing Then
                        g.DrawString(item.Text, item.Font, InkBrush, item.Bounds, InterfaceManager.GraphicsHelpers.GetStringFormatter)
                        Continue For
                    End If
                    Dim rects = PhotoRectangles(photoEntry, item.Bounds.Y)
                    For i = 0 To rects.Count - 1
                        Using img = photoEntry.Photos(i).ToGDIPlusBitmap
                            ' Photos are pasted a few degrees askew, varying down the page.
                            g.TranslateTransform(rects(i).X + rects(i).Width / 2, rects(i).Y + rects(i).Height / 2)
                            If Not photoEntry.IsNote Then g.RotateTransform((rects(i).Y + i * 3) Mod 7 - 3)
                            g.DrawImage(img, -rects(i).Width \ 2, -rects(i).Height \ 2, rects(i).Width, rects(i).Height)
                            g.ResetTransform()
                        End Using
                    Next
                Next
                Using ms As New IO.MemoryStream
                    ' PNG keeps the page's transparency.
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    ms.Position = 0
                    Return New DX9Renderer.TexturePlus(ms, SlimDX.Direct3D9.Format.A8R8G8B8, SlimDX.Direct3D9.Pool.Managed, SlimDX.Direct3D9.Usage.None)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Queues the viewing page, and its splat, into the frame being drawn. A splat that is
        ''' fading in is drawn at the book's splat opacity.
        ''' </summary>
        Public Sub Draw(location As Point)
            If ViewingPageIndex < 0 OrElse ViewingPageIndex >= Pages.Count Then Exit Sub
            Dim p = Pages(ViewingPageIndex)
            If p.Texture Is Nothing Then p.Texture = RenderPage(p)
            DX9Renderer.DrawToGraphics(p.Texture, p.Texture.GetBounds, location)
            If BloodSplats.ContainsKey(ViewingPageIndex) Then
                Dim splat = BloodSplats(ViewingPageIndex)
                DX9Renderer.DrawToGraphics(splat, splat.GetBounds, location, 0, If(splat Is InterfaceManager.BookBloodSplatTexture, InterfaceManager.BookBloodSplatOpacity, 255))
            End If
        End Sub

        ''' <summary>
        ''' Turns one page, if there is one that way. Returns whether the page turned.
        ''' </summary>
        Public Function TurnPage(direction As InterfaceManager.PageTurnDirection) As Boolean
            Dim target = ViewingPageIndex + If(direction = InterfaceManager.PageTurnDirection.Forwards, 1, -1)
            If target < 0 OrElse target >= Pages.Count Then Return False
            ViewingPageIndex = target
            Return True
        End Function
    End Class
End Class
