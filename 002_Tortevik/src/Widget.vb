''' <summary>
''' An element of the game's interface that the game draws itself, not a Windows control: a texture,
''' text, or both. The frame of the control it belongs to (Parent) draws it with GDI+ onto the
''' renderer's surface, through DX9Renderer.DrawWidgetToGraphics. Its text can carry highlights,
''' ranges in their own colour that the mouse picks. Every widget made is listed in
''' WidgetManager.Widgets.
''' </summary>
Public Class Widget
    Public Name As String
    Public Texture As DX9Renderer.TexturePlus
    Public Parent As Control
    ''' <summary>Top left corner on the surface it is drawn on.</summary>
    Public Location As Point
    ''' <summary>The widget's size; left empty, a widget with a texture takes the texture's.</summary>
    Public Size As Size
    Public Text As String = ""
    Public Font As Font
    Public TextColour As Color = Color.Black
    Public Highlights As New List(Of Highlight)
    Public Visible As Boolean = True
    ''' <summary>0 to 255. Animate moves it towards TargetOpacity.</summary>
    Public Opacity As Integer = 255
    Public TargetOpacity As Integer = 255
    Public MouseOver As Boolean

    Public Event Click(sender As Widget)

    Private _glowOnHover As Boolean
    Private _glow As Integer
    Private _selectedHighlight As Highlight
    Private _bitmap As Bitmap
    Private _bitmapSource As DX9Renderer.TexturePlus

    ''' <summary>
    ''' Per animator step (5 ms): a fade takes about 0.16 s, a glow about 0.16 s.
    ''' </summary>
    Private Const FadeStep As Integer = 8
    Private Const GlowStep As Integer = 3
    Private Const GlowMaximum As Integer = 96

    ''' <summary>
    ''' A range of the widget's text, from the character at start, drawn in colour, or hoverColour
    ''' while the mouse is over it. A click on it calls callback, when there is one.
    ''' </summary>
    Public Class Highlight
        Public Start As Integer
        Public Length As Integer
        Public Colour As Color
        Public HoverColour As Color
        Public Tag As Object
        Public Callback As Action(Of Highlight)
        ''' <summary>Where the range was last drawn; Nothing until then.</summary>
        Public Area As Region

        Public Sub New(start As Integer, length As Integer, colour As Color, hoverColour As Color, tag As Object, callback As Action(Of Highlight))
            Me.Start = start
            Me.Length = length
            Me.Colour = colour
            Me.HoverColour = hoverColour
            Me.Tag = tag
            Me.Callback = callback
        End Sub
    End Class

    Public Sub New(Optional name As String = "", Optional parent As Control = Nothing, Optional location As Point = Nothing, Optional texture As DX9Renderer.TexturePlus = Nothing)
        Me.Name = name
        Me.Parent = parent
        Me.Location = location
        Me.Texture = texture
        SyncLock WidgetManager.Widgets
            WidgetManager.Widgets.Add(Me)
        End SyncLock
    End Sub

    Public ReadOnly Property Bounds As Rectangle
        Get
            If Size.IsEmpty AndAlso Texture IsNot Nothing Then Return New Rectangle(Location, New Size(Texture.Width, Texture.Height))
            Return New Rectangle(Location, Size)
        End Get
    End Property

    ''' <summary>
    ''' Draws the texture at the widget's opacity, lightened by its glow, then the text with its
    ''' highlights. A snapshot draws the widget into an image rather than the frame, so it is not
    ''' entered in the draw order where the mouse finds widgets.
    ''' </summary>
    Public Sub Draw(g As Graphics, snapshot As Boolean)
        If Not snapshot Then WidgetManager.AddToDrawOrder(Me)
        Dim r As Rectangle = Bounds
        If DebugManager.GeneralDebugOptions.DrawWidgetDebug Then g.DrawRectangle(Pens.Red, r)
        If Opacity <= 0 Then Exit Sub

        If Texture IsNot Nothing Then
            ' The bitmap is made once per texture rather than on every frame.
            If _bitmapSource IsNot Texture Then
                If _bitmap IsNot Nothing Then _bitmap.Dispose()
                _bitmap = Texture.ToGDIPlusBitmap()
                _bitmapSource = Texture
            End If
            If Opacity = 255 AndAlso _glow = 0 Then
                g.DrawImage(_bitmap, r)
            Else
                ' Row 4 of the matrix adds to red, green and blue: the glow lightens towards white.
                Dim m As New Imaging.ColorMatrix With {.Matrix33 = Opacity / 255.0F, .Matrix40 = _glow / 255.0F, .Matrix41 = _glow / 255.0F, .Matrix42 = _glow / 255.0F}
                Using ia As New Imaging.ImageAttributes
                    ia.SetColorMatrix(m)
                    g.DrawImage(_bitmap, r, 0, 0, _bitmap.Width, _bitmap.Height, GraphicsUnit.Pixel, ia)
                End Using
            End If
        End If

        If Text.Length > 0 AndAlso Font IsNot Nothing Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            ' The plain text is drawn outside the highlights' areas and each highlight inside its own.
            Using sf As New StringFormat(StringFormat.GenericTypographic), plain As New Region(r)
                For Each h In Highlights
                    sf.SetMeasurableCharacterRanges({New CharacterRange(h.Start, h.Length)})
                    If h.Area IsNot Nothing Then h.Area.Dispose()
                    h.Area = g.MeasureCharacterRanges(Text, Font, r, sf)(0)
                    plain.Exclude(h.Area)
                Next
                Dim clip As Region = g.Clip
                g.Clip = plain
                DrawText(g, TextColour, r, sf)
                For Each h In Highlights
                    g.Clip = h.Area
                    DrawText(g, If(h Is _selectedHighlight, h.HoverColour, h.Colour), r, sf)
                Next
                g.Clip = clip
            End Using
        End If
    End Sub

    Private Sub DrawText(g As Graphics, colour As Color, r As Rectangle, sf As StringFormat)
        Using b As New SolidBrush(Color.FromArgb(Opacity * colour.A \ 255, colour))
            g.DrawString(Text, Font, b, r, sf)
        End Using
    End Sub

    ''' <summary>
    ''' Takes effect at once, so that a snapshot taken right after leaves the widget out.
    ''' </summary>
    Public Sub Hide()
        Visible = False
    End Sub

    Public Sub Show()
        Visible = True
    End Sub

    ''' <summary>
    ''' One step of the widget's foreground animation, run by the animator after AnimateWidget:
    ''' the opacity moves towards TargetOpacity. True once it is there.
    ''' </summary>
    Public Function Animate() As Boolean
        Opacity = StepTowards(Opacity, TargetOpacity, FadeStep)
        Return Opacity = TargetOpacity
    End Function

    ''' <summary>
    ''' One step of the widget's background animation: the glow grows while the mouse is over a
    ''' widget that glows on hover, and fades otherwise. True once it is steady.
    ''' </summary>
    Public Function BackgroundAnimate() As Boolean
        Dim target As Integer = If(_glowOnHover AndAlso MouseOver, GlowMaximum, 0)
        _glow = StepTowards(_glow, target, GlowStep)
        Return _glow = target
    End Function

    Private Shared Function StepTowards(value As Integer, target As Integer, stepSize As Integer) As Integer
        If value < target Then Return Math.Min(value + stepSize, target)
        Return Math.Max(value - stepSize, target)
    End Function

    Public Sub EnableGlowOnHover()
        _glowOnHover = True
    End Sub

    ''' <summary>
    ''' Told by WidgetManager where the mouse is, and whether this widget is the topmost under it.
    ''' Picks the highlight under the mouse and starts the glow when the hover changes.
    ''' </summary>
    Friend Sub MouseMoved(p As Point, isTopmost As Boolean)
        If isTopmost <> MouseOver Then
            MouseOver = isTopmost
            If _glowOnHover Then InterfaceManager.Animator.AnimateBackgroundWidget(Me)
        End If
        _selectedHighlight = Nothing
        If isTopmost Then
            For Each h In Highlights
                If h.Area IsNot Nothing AndAlso h.Area.IsVisible(p) Then _selectedHighlight = h
            Next
        End If
    End Sub

    ''' <summary>
    ''' A click on the widget: the callback of the highlight under the mouse runs first.
    ''' </summary>
    Public Sub PerformClick()
        If _selectedHighlight IsNot Nothing AndAlso _selectedHighlight.Callback IsNot Nothing Then _selectedHighlight.Callback(_selectedHighlight)
        RaiseEvent Click(Me)
    End Sub

    ''' <summary>The highlight under the mouse, or Nothing.</summary>
    Public Function GetSelectedHighlight() As Highlight
        Return _selectedHighlight
    End Function

    Public Sub PurgeSelectedHighlight()
        _selectedHighlight = Nothing
    End Sub

    ''' <summary>
    ''' Forgets the hover, as when the widget is hidden under the mouse; the next move sets it again.
    ''' </summary>
    Public Sub ResetMouseState()
        MouseOver = False
        _selectedHighlight = Nothing
    End Sub
End Class
