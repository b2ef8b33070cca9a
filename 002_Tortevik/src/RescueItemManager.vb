''' <summary>
''' The rescue items: notes, photos, the radio and the map that lead the survivors out of town.
''' The scripts define them (RescueItem_&lt;Name&gt;_Initialise and _OnAddToCurrentGame, loaded by
''' EventsManager); a game adds them, and the survivors discover them one by one.
''' </summary>
Public Class RescueItemManager

    ''' <summary>Every rescue item loaded from the scripts, by the name in its method names.</summary>
    Public Shared RescueItemDatabase As New Dictionary(Of String, RescueItem)

    ''' <summary>The items discovered in the current game, in the order they were found.</summary>
    Public Shared DiscoveredRescueItems As New List(Of RescueItem)

    Public Enum RescueItemTypes
        ''' <summary>Written on paper; the text is the note.</summary>
        Note
        ''' <summary>A photograph; its texture is a jpg unless named as a png.</summary>
        Photo
        ''' <summary>The radio; the text is what it shows.</summary>
        Radio
        Map
    End Enum

    ''' <summary>The game's items leave it with it, the discovered ones lost, their widgets hidden.</summary>
    Public Shared Sub ClearGame()
        For Each ri In DiscoveredRescueItems.ToList
            ri.Lose()
        Next
        For Each ri In RescueItemDatabase.Values
            ri._isInGame = False
        Next
    End Sub

    Public Class RescueItem

        ''' <summary>Runs when the item is added to a game, so the script can fill in its text.</summary>
        Public Delegate Sub OnGameAddDelegate(ByRef item As RescueItem)

        ''' <summary>Where the item sits beside the diary.</summary>
        Public Enum RescueItemDockings
            None
            Inside
            Right
        End Enum

        ''' <summary>The name in the script's method names, the item's key in RescueItemDatabase.</summary>
        Public InternalTokenName As String
        Public Name As String
        Public RescueItemType As RescueItemTypes
        ''' <summary>The text written on the item.</summary>
        Public Text As String
        ''' <summary>The margins of the text on the texture.</summary>
        Public Offset As Padding
        Public Texture As DX9Renderer.TexturePlus
        ''' <summary>The backing the item's photo was made on, and the photo as it normally shows (the repair photo sets both).</summary>
        Public OriginalTexture, NormalTexture As DX9Renderer.TexturePlus
        Public Font As InterfaceManager.GameFonts
        ''' <summary>The game the item belongs to: "rescue" or "repair".</summary>
        Public RescueItemGroup As String
        Public Dock As RescueItemDockings
        ''' <summary>
        ''' The item as it shows once discovered; a note in a game has its text written on it. The
        ''' diary's notes and photos take its texture.
        ''' </summary>
        Public UIWidget As Widget

        Private _sourceModule As String
        Private _onGameAdd As OnGameAddDelegate
        Friend _isInGame As Boolean

        Public Sub New(sourceModule As String, name As String, type As RescueItemTypes, text As String, offset As Padding,
                       texture As DX9Renderer.TexturePlus, onGameAdd As [Delegate], font As InterfaceManager.GameFonts, group As String)
            _sourceModule = sourceModule
            _onGameAdd = onGameAdd
            Me.Name = name
            RescueItemType = type
            Me.Text = text
            Me.Offset = offset
            Me.Texture = texture
            Me.Font = font
            RescueItemGroup = group
            UIWidget = New Widget("RescueItem_" & name, Nothing, Point.Empty, texture) With {.Visible = False}
        End Sub

        ''' <summary>The item in the game's Globals and its saved game: its token name.</summary>
        Public Function ToGlobal() As String
            Return InternalTokenName
        End Function

        Public Shared Function FromGlobal(ByVal name As String) As RescueItem
            Return RescueItemDatabase(name)
        End Function

        ''' <summary>The script library the item was loaded from.</summary>
        Public Function GetSourceModule() As String
            Return _sourceModule
        End Function

        Public ReadOnly Property IsInGame As Boolean
            Get
                Return _isInGame
            End Get
        End Property

        Public ReadOnly Property IsDiscovered As Boolean
            Get
                Return DiscoveredRescueItems.Contains(Me)
            End Get
        End Property

        ''' <summary>
        ''' Puts the item in the current game and runs its script, which fills in the text. With
        ''' discover it is discovered at once.
        ''' </summary>
        Public Sub AddToCurrentGame(Optional discover As Boolean = False)
            _isInGame = True
            _onGameAdd.Invoke(Me)
            If RescueItemType = RescueItemTypes.Note AndAlso Texture IsNot Nothing Then UIWidget.Texture = WrittenTexture()
            If discover Then Me.Discover()
        End Sub

        ''' <summary>The item's texture with its text written on it, within its margins, in its font.</summary>
        Private Function WrittenTexture() As DX9Renderer.TexturePlus
            Dim g As Graphics = DX9Renderer.CreateDrawableDX9Graphic(Texture.Width, Texture.Height)
            Using b As Bitmap = Texture.ToGDIPlusBitmap
                g.DrawImage(b, 0, 0, Texture.Width, Texture.Height)
            End Using
            g.DrawString(Text, InterfaceManager.GameFontToFont(Font), Brushes.Black, New RectangleF(Offset.Left, Offset.Top, Texture.Width - Offset.Horizontal, Texture.Height - Offset.Vertical))
            Return DX9Renderer.FinaliseDrawableDX9Graphic(g)
        End Function

        ''' <summary>
        ''' Lists the item as discovered and shows its widget, animating it in when animate is set.
        ''' An item already discovered is left as it is.
        ''' </summary>
        Public Sub Discover(Optional animate As Boolean = True)
            If IsDiscovered Then Exit Sub
            DiscoveredRescueItems.Add(Me)
            If UIWidget Is Nothing Then Exit Sub
            UIWidget.Show()
            If animate Then InterfaceManager.Animator.AnimateWidget(UIWidget)
        End Sub

        ''' <summary>
        ''' The item is no longer discovered and its widget is hidden. It stays in the game, to be
        ''' discovered again.
        ''' </summary>
        Public Sub Lose()
            DiscoveredRescueItems.Remove(Me)
            If UIWidget IsNot Nothing Then UIWidget.Hide()
        End Sub

    End Class

End Class
