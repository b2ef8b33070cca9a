' Holds the game's shared screen state and drawing helpers as one static hub. It loads the
' embedded fonts and texture assets, and builds composite textures (photos, notes, glows,
' outlines) by running draw passes through the Direct3D 9 renderer's StartDrawing, DrawToGraphics
' and EndDrawing calls. Texture lookups go through AssetDictionary, which loads a missing key from
' the data file the first time it is read. Effects and widget animations run as named delegates on
' the Animator's background loop, which reports finished names back to the UI thread.
' AnimationWatcher, subscribed in Initialise, uses those reports to end a view change begun by
' SetGameViewState and to raise StateChangeCompleted. Initialise must run before anything that
' uses the fonts, and InitialiseAssets must run before any texture lookup.
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Partial Public Class InterfaceManager
    'Graphical Elements and Text Display Functionality.
    Public Shared GameWindow As GameWindow
    ''' <summary>
    ''' The font fields below stay Nothing until Initialise runs LoadEmbeddedFonts. Their sizes are
    ''' in pixels, and GameFontToFont maps the GameFonts enum onto a subset of them.
    ''' </summary>
    Public Shared HandwritingFont As Font
    Public Shared HandwritingFontStrikeout As Font
    Public Shared HandwritingFontBold As Font
    Public Shared HandwritingFontUnderline As Font
    Public Shared HandwritingFontBoldStrikeout As Font
    Public Shared HandwritingFontSmall As Font
    Public Shared HandwritingFontSmallBold As Font
    Public Shared HandwritingFontLarge As Font
    Public Shared HandwritingFontLargeBold As Font
    Public Shared HandwritingFontExtraLarge As Font
    Public Shared HandwritingFontExtraLargeNote As Font
    Public Shared HandwritingFontFamily As FontFamily
    Public Shared OtherHandFont As Font
    Public Shared OtherHandFontBold As Font
    Public Shared OtherHandFontFamily As FontFamily
    Public Shared OtherHand2Font As Font
    Public Shared OtherHand2FontBold As Font
    Public Shared OtherHand2FontFamily As FontFamily
    Public Shared DigitalFont As Font
    Public Shared DigitalFontBold As Font
    Public Shared DigitalFontFamily As FontFamily
    Public Shared DigitalFontSmall As Font
    Public Shared Debugger As DebugWindow
    Public Shared TypewriterFont As Font
    Public Shared TypewriterFontBold As Font
    Public Shared TypewriterFontFamily As FontFamily

    ''' <summary>
    ''' GDI+ images keyed by their lowercased file name with the folder prefix removed.
    ''' InitialiseAssets fills this only while it is empty.
    ''' </summary>
    Public Shared ImageAssets As Generic.Dictionary(Of String, Image)
    ''' <summary>
    ''' Texture cache whose indexer loads any missing key from the data file on first use, so keys
    ''' not loaded up front in InitialiseAssets still resolve when first read.
    ''' </summary>
    Public Shared TextureAssets As AssetDictionary(Of String, DX9Renderer.TexturePlus)
    Public Shared BackgroundImageHandle As Integer
    Public Shared AltBackgroundImageHandle As Integer
    Public Shared BackgroundTexture As DX9Renderer.TexturePlus
    Public Shared DefaultCultureInfo As Globalization.CultureInfo
    Private Shared GrayScaleColorMatrix As System.Drawing.Imaging.ColorMatrix

    Public Shared SharedContextMenu As ContextMenuStrip

    Private Shared _TownMapDrawOffset As Point
    '* === INTERFACE MANAGER EVENTS AND MISC TEXT ==
    Public Const StarCharacter As String = "^"
    Private Shared _SuppressBreachAudio As Boolean
    Private Shared _DisableBackgrounds As Boolean
    Private Shared _QueueInjuryTutorial As Boolean
    Private Shared _QueueBookmarkTutorial As Boolean

    Private Shared _DisableTownMap As Boolean
    Private Shared _UseDXT5CompressionForAssetCreation As Boolean
    Private Shared _IsSecurityReportMessage As Boolean

    ''' <summary>
    ''' Raised through RaiseOnInterfaceKeyDownEvent with a map from each key to its state, so
    ''' listeners receive every reported key in one call.
    ''' </summary>
    Public Shared Event OnInterfaceKeyDown(keys As Dictionary(Of Keys, Boolean))

    '* === INTERFACE MANAGER STATE ==
    Private Shared _gameViewState As GameViewStates
    ''' <summary>
    ''' Gets the old value of _gameViewState in SetGameViewState. _newGameViewState is set at the
    ''' start of that method, before the snapshot is taken, so snapshot code can see both the old
    ''' view and the target view.
    ''' </summary>
    Private Shared _previousGameViewState As GameViewStates
    Private Shared _newGameViewState As GameViewStates
    Private Shared _DiaryReadingMode As Boolean
    ''' <summary>
    ''' Set True by SetGameViewState and cleared only by AcceptStateChange, so a consumer sees each
    ''' change once. _stateChanging is separate: AnimationWatcher clears it when the view's
    ''' transition animations have finished.
    ''' </summary>
    Private Shared _stateHasChanged As Boolean
    Private Shared _stateChanging As Boolean
    ''' <summary>
    ''' True only during the redirected redraw in GenerateGameViewSnapshot. IsTakingSnapshot exposes
    ''' it so drawing code can tell a capture from a normal frame.
    ''' </summary>
    Private Shared _takingSnapshot As Boolean

    '* === TURNING OFF OR CREATING NEW ASSETS >> MESSES UP THE ANIMATOR UNLESS ========================================================================================================================
    Private Shared AvailableSurvivorTokenTextureNames As New Generic.List(Of String)

    ''' <summary>
    ''' Portraits already handed out by GetValidSurvivorPortrait, excluded from later picks until
    ''' InitialiseSurvivorTokens clears the list.
    ''' </summary>
    Private Shared usedPortraits As New Generic.List(Of DX9Renderer.TexturePlus)

    '* GRAYSCALE, LIGH9TNING AND SCREEN SHAKE, CANDLE GLOW, AND OUTLINE VARIABLES ==================================================================================================================
    Private Shared LightningInitialised As Boolean
    ''' <summary>
    ''' Glow-processed copy of the screen shared by the screen shake and the grayscale glow.
    ''' DoScreenShake and DoGrayScaleGlow each dispose the previous copy before building a new one.
    ''' </summary>
    Private Shared ShakeTexture As DX9Renderer.TexturePlus
    Private Shared ShakeInitialised As Boolean
    Private Shared GrayScaleInitialised As Boolean

    ''' <summary>
    ''' DoScreenShake sets the shake bounds from the chosen ScreenShakeMagnitudes, and resets
    ''' opacity and fading at the start of each shake.
    ''' </summary>
    Private Shared CurrentShakeMagnitude As Single
    Private Shared MaximumShakeMagnitude As Single
    Private Shared MinimumShakeOffset As Single
    Private Shared MaximumShakeOffset As Single
    Private Shared ScreenShakeOpacity As Integer
    Private Shared MaxShakeOpacity As Integer
    Private Shared FadingScreenShake As Boolean
    Private Shared ShakePoint As Point

    ''' <summary>
    ''' Per-step lightning state advanced by LightningStrike: opacity ramps up, then fades.
    ''' LightningDelay counts steps to wait before the flash after a reset.
    ''' </summary>
    Private Shared LightningOpacity As Single
    Private Shared LightningFading As Boolean
    Private Shared DoLightningReset As Boolean
    Private Shared LightningDelay As Integer

    ''' <summary>
    ''' DrawCandleGlow sets CandleOpacity from the hour of game time, then draws CandleTexture at
    ''' CandlePoint scaled by CandleCurrentSize.
    ''' </summary>
    Private Shared CandleOpacity As Single
    Private Shared CandlePoint As Point
    Private Shared CandleCurrentSize As Single
    Private Shared CandleMaxSize As Single
    Private Shared CandleSpeed As Single
    Private Shared CandleFading As Boolean
    Private Shared CandleDelay As Integer

    Private Shared ResetCandle As Boolean
    Private Shared CandleInitialised As Boolean
    Private Shared CandleTexture As DX9Renderer.TexturePlus


    '* ======================================================================================================================
    Private Shared _LastSelectedLocation As LocationManager.Location
    ''' <summary>
    ''' Saved screen textures keyed by the view they show. A view's snapshot is stored when the game
    ''' leaves it moving forwards, so AnimationWatcher can restore it when the game comes back.
    ''' </summary>
    Private Shared GameViewStateSnapshots As New Dictionary(Of GameViewStates, DX9Renderer.TexturePlus)
    ''' <summary>
    ''' Screen captures made by GenerateGameViewSnapshot. SetGameViewState disposes and drops each
    ''' one that is neither the current GameView nor a stored snapshot.
    ''' </summary>
    Private Shared GeneratedTextures As New Generic.List(Of DX9Renderer.TexturePlus)
    Private Shared OriginalTownMapSnapshot As DX9Renderer.TexturePlus
    ''' <summary>
    ''' Set only in GenerateGameViewSnapshot. Transitions that method does not list keep whatever
    ''' direction the previous change left here.
    ''' </summary>
    Public Shared StateChangeDirection As StateChangeDirections
    Public Shared OldSnapshot As DX9Renderer.TexturePlus

    ''' <summary>
    ''' Win32 WM_SETREDRAW message number, used by SuspendDrawing and ResumeDrawing to turn a
    ''' window's repainting off and on.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11
    Private Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Boolean, ByVal lParam As Integer) As Int32
    ''' <summary>
    ''' GDI call that registers font data held in memory with the process. LoadFont uses it so text
    ''' drawn through GDI can also use the embedded fonts.
    ''' </summary>
    Private Declare Auto Function AddFontMemResourceEx Lib "Gdi32.dll" (ByVal pbFont As IntPtr,
        ByVal cbFont As Int32, ByVal pdv As Int32, ByRef pcFonts As Int32) As IntPtr

    Private Shared _MainWindow As Main
    ''' <summary>
    ''' Created lazily by CreatePhotoTexture and CreateNoteTexture on first use, then reused by
    ''' every later call.
    ''' </summary>
    Private Shared CentredStringFormat As StringFormat
    Private Shared NoteStringFormat As StringFormat
    Private Shared PhotoTextBrush As New SolidBrush(Color.Black)


    Private Shared _bookBloodSplatTexture As DX9Renderer.TexturePlus
    Public Shared BookBloodSplatOpacity As Integer
    Public Shared UnFadingBlood As Boolean
    Public Shared PlayedBloodSplatSound As Boolean
    Public Shared QueuedBloodSplat As Boolean
    Public Shared QueuedSplatIsOilStain As Boolean

    ''' <summary>
    ''' Shuffled bags of splat and stain asset names. DoBloodSplat and DoOilStain take from the
    ''' front and refill the bag when it is empty, so every image in a set is used once before any
    ''' repeats.
    ''' </summary>
    Private Shared AvailableSplats As New Generic.List(Of String)
    Private Shared AvailableStains As New Generic.List(Of String)

    Private Shared _FortificationPhotos As Dictionary(Of Integer, DX9Renderer.TexturePlus)
    Private Shared _SurviveResourcePhotos As Dictionary(Of String, DX9Renderer.TexturePlus)
    Private Shared _WeatherPhotos As Dictionary(Of GameState.Environment.WeatherStates, DX9Renderer.TexturePlus)
    Private Shared _tutorialTitle As String
    Private Shared _tutorialMessage As String
    Private Shared _tutorialMessageQueued As Boolean
    Private Shared _ShowingHelp As Boolean

    Private Shared _movingControl As Control

    Public Shared SharedFontCollection As PrivateFontCollection
    ''' <summary>
    ''' GDI font handles returned by AddFontMemResourceEx, keyed by font family name. Adding the
    ''' same family name twice throws.
    ''' </summary>
    Private Shared SharedFontHandles As New Dictionary(Of String, IntPtr)

    ''' <summary>
    ''' Raised by AnimationWatcher once a view change begun in SetGameViewState has finished
    ''' animating, with the new and old views.
    ''' </summary>
    Public Shared Event StateChangeCompleted(newState As GameViewStates, oldState As GameViewStates)

    ''' <summary>
    ''' Set by ScheduleRelationshipTextureUpdate. AnimationWatcher rebuilds the relationship texture
    ''' once when the Relationship view is idle, then clears the flag.
    ''' </summary>
    Private Shared _scheduledRelationshipTextureUpdate As Boolean

    Public Shared DefaultSketchPen As Pen

#Region "Interface Texture and State Handlers"
    ''' <summary>
    ''' Converts the texture to a GDI+ bitmap through PNG encoding, builds the hit region from its
    ''' alpha, and disposes the bitmap. The texture itself is left untouched.
    ''' </summary>
    Public Shared Function GenerateSelectionRegionForImage(texture As DX9Renderer.TexturePlus, Optional sensitivity As Integer = 32) As Region
        Using img As Bitmap = texture.ToGDIPlusBitmap(SlimDX.Direct3D9.ImageFileFormat.Png)
            Return GenerateSelectionRegionForImage(img, sensitivity)
        End Using
    End Function

    ''' <summary>
    ''' Builds a hit-test region from the pixels whose alpha is at least sensitivity. Each row is
    ''' scanned for runs of such pixels, and every run becomes a one-pixel-tall rectangle in the
    ''' path. For example, a row whose alphas are 0, 40, 50, 0 at sensitivity 32 gives one rectangle
    ''' at x 1, width 2. A Nothing image yields a region built from an empty path.
    ''' </summary>
    Public Shared Function GenerateSelectionRegionForImage(img As Bitmap, Optional sensitivity As Integer = 32) As Region
        Using gpath As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Winding)
            If Not img Is Nothing Then
                Dim rect As New Rectangle(0, 0, 0, 1)
                For y = 0 To img.Height - 1
                    For x = 0 To img.Width - 1
                        Dim pxl As Color = img.GetPixel(x, y)
                        If pxl.A >= sensitivity Then
                            ' A width of 0 means no run is open: the first opaque pixel opens a
                            ' run at its position, and each next opaque pixel widens it by one.
                            If rect.Width = 0 Then
                                rect.X = x
                                rect.Y = y
                                rect.Width = 1
                            Else
                                rect.Width += 1
                            End If
                        Else
                            If rect.Width > 0 Then
                                gpath.AddRectangle(rect)
                                rect.Width = 0
                            End If
                        End If
                    Next
                    ' A run that reaches the right edge is never closed by a transparent pixel, so
                    ' it is flushed here before the next row starts.
                    If rect.Width > 0 Then
                        gpath.AddRectangle(rect)
                        rect.Width = 0
                    End If
                Next
            End If

            ' Widens the combined outline with a one-pixel black pen (flatness 2/3), so the region
            ' extends slightly past the opaque pixels and their edges are easier to hit.
            gpath.Widen(Pens.Black, Nothing, 2.0F / 3.0F)

            Dim reg As New Region(gpath)
            Return reg
        End Using
    End Function

    ''' <summary>
    ''' Redraws curves returned by an earlier DrawSketchedLine call with the same jitter, so a
    ''' sketched line keeps its shape across repaints. It returns the same list it was given. An
    ''' empty list only writes a log message.
    ''' </summary>
    Public Shared Function DrawSketchedLine(ByVal g As Graphics, ByVal pen As Pen, ByVal lines As List(Of PointF())) As List(Of PointF())
        '* Points must be even numbers as they are arrayed as 1,2,3,2,3,4...
        If lines.Count > 0 Then
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            For Each line In lines
                g.DrawCurve(pen, line)
            Next
        Else
            DebugManager.Log.Write("Assert: DrawSketchedLine only accepts line arrays with 2 or more PointF lists.", False)
        End If
        Return lines
    End Function

    ''' <summary>
    ''' Draws a hand-sketched line as a smooth curve through six points: the start point twice, the
    ''' points one third and two thirds of the way along, and the end point twice. Each coordinate
    ''' is jittered by RND.Next(-v, v), and the curves are returned for later redraws. doubleLine
    ''' adds a second pass whose jitter range is fixed at 1; intensity, when non-zero, sets the
    ''' first pass's range instead of 1 or 2.
    ''' </summary>
    Public Shared Function DrawSketchedLine(ByVal g As Graphics, ByVal pen As Pen, ByVal p1 As Point, ByVal p2 As Point, Optional ByVal doubleLine As Boolean = False, Optional intensity As Integer = 0) As List(Of PointF())
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Dim lines As New List(Of PointF())
        Dim variance As Integer = 1
        Dim linecount As Integer = 0
        If doubleLine Then
            variance = 2
            linecount = 1
        End If
        If intensity <> 0 Then variance = intensity
        For i = 0 To linecount
            Dim lines2 As New List(Of PointF)
            Dim variance2 As Integer = variance
            If i = 1 Then variance2 = 1
            ' For p1 (0,0) and p2 (30,0), the points before jitter are (0,0), (0,0), (10,0),
            ' (20,0), (30,0) and (30,0). The fractional thirds are rounded to whole pixels when
            ' each Point is built.
            lines2.Add(New Point(p1.X + RND.Next(-variance2, variance2), p1.Y + RND.Next(-variance2, variance2)))
            lines2.Add(New Point(p1.X + RND.Next(-variance2, variance2), p1.Y + RND.Next(-variance2, variance2)))
            lines2.Add(New Point(p1.X + (p2.X - p1.X) / 3.0 + RND.Next(-variance2, variance2), p1.Y + (p2.Y - p1.Y) / 3.0 + RND.Next(-variance2, variance2)))
            lines2.Add(New Point(p1.X + 2 * (p2.X - p1.X) / 3.0 + RND.Next(-variance2, variance2), p1.Y + 2 * (p2.Y - p1.Y) / 3.0 + RND.Next(-variance2, variance2)))
            lines2.Add(New Point(p2.X + RND.Next(-variance2, variance2), p2.Y + RND.Next(-variance2, variance2)))
            lines2.Add(New Point(p2.X + RND.Next(-variance2, variance2), p2.Y + RND.Next(-variance2, variance2)))
            Dim lines3 As PointF() = lines2.ToArray
            g.DrawCurve(pen, lines3)
            lines.Add(lines3)
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Same six-point sketch, but the twelve offsets come from the caller's variances list rather
    ''' than fresh random numbers. Repeated calls for the same line therefore draw identical jitter.
    ''' The list is created and filled on the first call and handed back through ByRef.
    ''' </summary>
    Public Shared Sub DrawSketchedLine(ByVal g As Graphics, ByVal pen As Pen, ByVal p1 As Point, ByVal p2 As Point, ByRef variances As List(Of Integer), Optional ByVal doubleLine As Boolean = False, Optional intensity As Integer = 0)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        Dim lines As New List(Of PointF())
        Dim variance As Integer = 1
        Dim linecount As Integer = 0
        If doubleLine Then
            variance = 2
            linecount = 1
        End If
        If intensity <> 0 Then variance = intensity
        For i = 0 To linecount
            Dim lines2 As New List(Of PointF)
            Dim variance2 As Integer = variance
            If i = 1 Then variance2 = 1

            If variances Is Nothing Then variances = New List(Of Integer)
            ' The list is filled only when empty, using the current pass's range. On a doubled
            ' line the second pass reuses the first pass's offsets, so both curves get the same
            ' jitter.
            If variances.Count = 0 Then
                For j = 0 To 11
                    variances.Add(RND.Next(-variance2, variance2))
                Next
            End If

            ' Offsets are read in x,y pairs: 0–3 for the doubled start point, 4–7 for the two
            ' third points, and 8–11 for the doubled end point.
            lines2.Add(New Point(p1.X + variances(0), p1.Y + variances(1)))
            lines2.Add(New Point(p1.X + variances(2), p1.Y + variances(3)))
            lines2.Add(New Point(p1.X + (p2.X - p1.X) / 3.0 + variances(4), p1.Y + (p2.Y - p1.Y) / 3.0 + variances(5)))
            lines2.Add(New Point(p1.X + 2 * (p2.X - p1.X) / 3.0 + variances(6), p1.Y + 2 * (p2.Y - p1.Y) / 3.0 + variances(7)))
            lines2.Add(New Point(p2.X + variances(8), p2.Y + variances(9)))
            lines2.Add(New Point(p2.X + variances(10), p2.Y + variances(11)))
            Dim lines3 As PointF() = lines2.ToArray
            g.DrawCurve(pen, lines3)
        Next
    End Sub

    ''' <summary>
    ''' Measures text against one lazily built 1×1 bitmap Graphics. Callers can size text without a
    ''' window or device context, and measuring uses the same anti-aliased settings as drawing.
    ''' </summary>
    Public Class GraphicsHelpers
        Private Shared g As Graphics, img As Bitmap, sf As StringFormat
        Private Shared initialised As Boolean = False

        Public Shared Function MeasureString(text As String, font As Font, width As Integer) As SizeF
            InitialiseHelper()
            ' Measures text wrapped at width pixels using the shared typographic format, so
            ' trailing spaces are counted in the width.
            Return g.MeasureString(text, font, width, sf)
        End Function

        ''' <summary>
        ''' Returns the shared format instance rather than a copy, so changes a caller makes to it
        ''' also affect later MeasureString results.
        ''' </summary>
        Public Shared Function GetStringFormatter() As StringFormat
            InitialiseHelper()
            Return sf
        End Function

        Private Shared Sub InitialiseHelper()
            If Not initialised Then
                img = New Bitmap(1, 1, Imaging.PixelFormat.Format32bppPArgb)
                g = Graphics.FromImage(img)
                g.TextContrast = 12
                g.TextRenderingHint = Text.TextRenderingHint.AntiAlias
                sf = New StringFormat(StringFormat.GenericTypographic)
                ' Typographic format with FitBlackBox and NoClip so glyph overhangs are measured.
                ' MeasureTrailingSpaces makes a trailing space add width, which matters when text
                ' is assembled a word at a time.
                sf.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip Or StringFormatFlags.MeasureTrailingSpaces
                initialised = True
            End If
        End Sub

        ''' <summary>
        ''' Frees the bitmap, graphics and format and clears the initialised flag, so the next
        ''' measuring call rebuilds them rather than using disposed objects.
        ''' </summary>
        Public Shared Sub Dispose()
            If initialised Then
                If Not g Is Nothing Then g.Dispose()
                If Not img Is Nothing Then img.Dispose()
                If Not sf Is Nothing Then sf.Dispose()
                initialised = False
            End If
        End Sub
    End Class
#End Region

#Region "Dictionary<T>Key,Value> Replacement needed for Game Textures to Generate Textures at Runtime or reduce memory usage"
    ''' <summary>
    ''' Dictionary wrapper whose indexer and ContainsKey load a missing key from the data file and
    ''' cache it. Only the first use of an asset pays its load cost. Add, Remove, TryGetValue, Keys,
    ''' Values and enumeration only see entries already loaded. The backing file name is stored but
    ''' not read in this class.
    ''' </summary>
    Public Class AssetDictionary(Of X, T)
        Implements Generic.IDictionary(Of X, T)

        Private _internalDictionary As New Generic.Dictionary(Of X, T)
        Private _backingFile As String = ""
        Private _streaming As Boolean = False

        Public Sub New(BackingFile As String)
            _backingFile = BackingFile
        End Sub

        Public Sub Add(ByVal item As System.Collections.Generic.KeyValuePair(Of X, T)) Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).Add
            _internalDictionary.Add(item.Key, item.Value)
        End Sub

        Public Sub Clear() Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).Clear
            _internalDictionary.Clear()
        End Sub

        ''' <summary>
        ''' Checks only the key of the pair, ignoring its value, and does not trigger a load.
        ''' </summary>
        Public Function Contains(ByVal item As System.Collections.Generic.KeyValuePair(Of X, T)) As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).Contains
            Return _internalDictionary.ContainsKey(item.Key)
        End Function

        Public Sub CopyTo(ByVal array() As System.Collections.Generic.KeyValuePair(Of X, T), ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).CopyTo
            Throw New NotImplementedException
        End Sub

        Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).Count
            Get
                Return _internalDictionary.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function Remove1(ByVal item As System.Collections.Generic.KeyValuePair(Of X, T)) As Boolean Implements System.Collections.Generic.ICollection(Of System.Collections.Generic.KeyValuePair(Of X, T)).Remove
            Return _internalDictionary.Remove(item.Key)
        End Function

        Public Sub Add(ByVal key As X, ByVal value As T) Implements System.Collections.Generic.IDictionary(Of X, T).Add
            _internalDictionary.Add(key, value)
        End Sub

        ''' <summary>
        ''' Unlike a normal dictionary, this loads the asset when the key is missing, so a true
        ''' result also means the texture is now cached. Use ContainsKeyNoLoad to test without
        ''' loading.
        ''' </summary>
        Public Function ContainsKey(ByVal key As X) As Boolean Implements System.Collections.Generic.IDictionary(Of X, T).ContainsKey
            Dim texture = LoadTexture(key)

            Return Not (texture Is Nothing)
        End Function

        ''' <summary>
        ''' Checks the loaded entries only. DeleteTextureAsset relies on this so it never loads an
        ''' asset just to delete it.
        ''' </summary>
        Public Function ContainsKeyNoLoad(ByVal key As X) As Boolean
            Return _internalDictionary.ContainsKey(key)
        End Function

        ''' <summary>
        ''' True while LoadTexture is reading from the data file. The Animator's loop checks it and
        ''' waits rather than stepping animations during a load.
        ''' </summary>
        Public ReadOnly Property IsStreaming() As Boolean
            Get
                Return _streaming
            End Get
        End Property
        ''' <summary>
        ''' Reading returns the cached value or loads it, and yields Nothing if the load fails.
        ''' Setting writes the cache directly without loading.
        ''' </summary>
        Public Default Property Item(ByVal key As X) As T Implements System.Collections.Generic.IDictionary(Of X, T).Item
            Get
                Return LoadTexture(key)
            End Get
            Set(ByVal value As T)
                _internalDictionary.Item(key) = value
            End Set
        End Property

        ''' <summary>
        ''' A missing key raises from the inner dictionary. The catch then loads "textures/" plus
        ''' the key from DataManager, names the texture after the key in lower case, caches it under
        ''' the original key and returns it. If that load also fails, the default value of T
        ''' (Nothing for a texture) is returned and nothing is cached, so the next read tries again.
        ''' The Finally clears the streaming flag on every path.
        ''' </summary>
        Private Function LoadTexture(ByVal key As X) As T
            Dim result As T
            Try
                result = _internalDictionary.Item(key) 'Key exists, give it back.
            Catch e As Exception
                'Key doesn't exist, must be a texture to load, we possibly could do other similar asset loading at this point.
                Try
                    _streaming = True
                    '!!! Load texture from backing file at this! point!
                    Dim tim = DataManager.GetTexture("textures/" & Convert.ToString(key))
                    tim.AssetName = Convert.ToString(key).ToLower
                    ' Held as Object so the loaded texture can go into a dictionary of generic T;
                    ' the conversion to T happens late-bound at the Add and the assignment.
                    Dim textureLoadResult As Object = tim
                    _internalDictionary.Add(key, textureLoadResult)
                    _streaming = False
                    result = textureLoadResult
                Catch er As Exception
                    Dim fakeDefault As T
                    result = fakeDefault
                End Try
            Finally
                _streaming = False
            End Try
            Return result
        End Function

        Public ReadOnly Property Keys() As System.Collections.Generic.ICollection(Of X) Implements System.Collections.Generic.IDictionary(Of X, T).Keys
            Get
                Return _internalDictionary.Keys
            End Get
        End Property

        Public Function Remove(ByVal key As X) As Boolean Implements System.Collections.Generic.IDictionary(Of X, T).Remove
            Return _internalDictionary.Remove(key)
        End Function

        ''' <summary>
        ''' Does not load, so it returns False for assets that exist in the data file but have not
        ''' yet been read through the indexer.
        ''' </summary>
        Public Function TryGetValue(ByVal key As X, ByRef value As T) As Boolean Implements System.Collections.Generic.IDictionary(Of X, T).TryGetValue
            Return _internalDictionary.TryGetValue(key, value)
        End Function

        Public ReadOnly Property Values() As System.Collections.Generic.ICollection(Of T) Implements System.Collections.Generic.IDictionary(Of X, T).Values
            Get
                Return _internalDictionary.Values
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of System.Collections.Generic.KeyValuePair(Of X, T)) Implements System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of X, T)).GetEnumerator
            Return _internalDictionary.GetEnumerator()
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _internalDictionary.GetEnumerator()
        End Function

    End Class
#End Region

#Region "Animator Class for Backgroundworker animations and Foreground Animations"
    ''' <summary>
    ''' Runs named animation steps on a BackgroundWorker at roughly 200 steps a second. Each
    ''' registered Animation is a delegate or a widget that reports True when it has finished.
    ''' Finished names are collected and passed to the UI thread through ReportProgress, where
    ''' CompletedAnimations is raised and the game panel repainted. Registration (AddNewAnimation,
    ''' AnimateWidget) and playback (PlayAnimation) are separate, so a key must be registered before
    ''' it can play.
    ''' </summary>
    Public Class Animator
        ''' <summary>
        ''' Called once per animation step. Returning True means the animation has finished, and the
        ''' loop then stops it and reports its name.
        ''' </summary>
        Public Delegate Function AnimationTaskDelegate() As Boolean
        ''' <summary>
        ''' Minimum stopwatch ticks between steps: one two-hundredth of a second. For example, with
        ''' a frequency of 10,000,000 ticks a second this is 50,000 ticks, or 5 ms.
        ''' </summary>
        Private Shared animationInterval As Double = CDbl(System.Diagnostics.Stopwatch.Frequency / 200)
        Private Shared animationLastTicks As Long = 0
        Private Shared animationCurrentTicks As Long = 0
        ''' <summary>
        ''' The stopwatch is read only every second loop pass, so the step timer advances in pairs
        ''' of passes rather than on each one.
        ''' </summary>
        Private Shared animationDelayInterval As Integer = 2
        Private Shared animationDelayCount As Integer = 0
        Private Shared WithEvents AnimationWorker As New System.ComponentModel.BackgroundWorker
        Private Shared UpdateThread As System.Threading.Timer
        Private Shared RequestUpdate As Boolean = False
        Public Shared Event CompletedAnimations(animations As Generic.List(Of String))
        Private Shared CancelledAnimations As New Generic.List(Of String)
        Private Shared FinishedAnimations As New Generic.List(Of String)
        Private Shared Animations As New Generic.Dictionary(Of String, Animation)
        ''' <summary>
        ''' Auto-reset event the loop waits on for up to 10 ms when it is idle. StartAnimatorWorker
        ''' sets it so a newly started animation wakes the loop at once.
        ''' </summary>
        Private Shared AnimationWaitHandle As System.Threading.EventWaitHandle = New System.Threading.AutoResetEvent(False)
        Private Shared ResetCalled As Boolean = False
        Private Shared lastAnimationTime As DateTime = Now
        Private Shared highestAnimationTime As TimeSpan = Now - Now
        Private Shared ReleaseCounter As Integer = 0
        Private Shared PerformingUpdate As Boolean = False

        ''' <summary>
        ''' One registered animation. IsActive means it is running. Cancel asks the loop to stop it
        ''' on its next step, Stop ends it, and Purge marks it for removal by ProcessAnimations.
        ''' AnimationType decides whether it counts against IsIdle and which widget method the loop
        ''' calls.
        ''' </summary>
        Public Class Animation
            Public Enum AnimationTypes
                Foreground
                Background
                Both
            End Enum

            Private _Name As String = ""
            Public Property Name As String
                Get
                    Return _Name
                End Get
                Set(value As String)
                    _Name = value
                End Set
            End Property
            Private _isActive As Boolean = False
            Public ReadOnly Property IsActive As Boolean
                Get
                    Return _isActive
                End Get
            End Property
            Private _cancel As Boolean = False
            Public ReadOnly Property Cancelled As Boolean
                Get
                    Return _cancel
                End Get
            End Property
            Private _Method As AnimationTaskDelegate = Nothing
            Public Property Method As AnimationTaskDelegate
                Get
                    Return _Method
                End Get
                Set(value As AnimationTaskDelegate)
                    _Method = value
                End Set
            End Property
            Private _AnimationType As AnimationTypes = AnimationTypes.Foreground
            Public Property AnimationType As AnimationTypes
                Get
                    Return _AnimationType
                End Get
                Set(value As AnimationTypes)
                    _AnimationType = value
                End Set
            End Property
            Private _Widget As Widget
            Public Property Widget As Widget
                Get
                    Return _Widget
                End Get
                Set(value As Widget)
                    _Widget = value
                End Set
            End Property
            Private _Control As Control
            Public Property Control As Control
                Get
                    Return _Control
                End Get
                Set(value As Control)
                    _Control = value
                End Set
            End Property

            ''' <summary>
            ''' Called by the loop when the animation finishes or is cancelled. It clears both
            ''' flags, so the same instance can be started again with Start.
            ''' </summary>
            Public Sub [Stop]()
                _isActive = False
                _cancel = False
            End Sub
            Public Sub Start()
                _isActive = True
                _cancel = False
            End Sub
            Public Sub Cancel()
                _cancel = True
            End Sub

            Private _purge As Boolean = False
            Public ReadOnly Property Purging As Boolean
                Get
                    Return _purge
                End Get
            End Property
            Public Sub Purge()
                _isActive = False
                _cancel = False
                _purge = True
            End Sub

            Public Sub New(name As String, animationType As AnimationTypes, m As AnimationTaskDelegate, w As Widget, c As Control)
                With Me
                    .Name = name
                    .AnimationType = animationType
                    .Method = m
                    .Widget = w
                    .Control = c
                End With
            End Sub

            Public Overrides Function ToString() As String
                Dim res As String = Name
                If _isActive Then
                    res = res & " | Running"
                Else
                    res = res & " | Stopped"
                End If
                Return res
            End Function

        End Class

        ''' <summary>
        ''' Turns on progress reporting, which the loop uses to hand finished names to the UI
        ''' thread, and starts the worker.
        ''' </summary>
        Public Shared Sub Initialise()
            AnimationWorker.WorkerReportsProgress = True
            AnimationWorker.WorkerSupportsCancellation = True
            Start()
        End Sub
        Public Shared Sub Start()
            If Not AnimationWorker.IsBusy Then
                AnimationWorker.RunWorkerAsync()
            End If
        End Sub
        ''' <summary>
        ''' Sets ResetCalled, which the loop checks at the top of every pass, and pumps UI messages
        ''' until the worker exits. Pumping lets any pending progress reports run meanwhile. All
        ''' registered animations are then removed, so their keys must be registered again before
        ''' they can play.
        ''' </summary>
        Public Shared Sub Abort()
            ResetCalled = True
            While AnimationWorker.IsBusy
                Application.DoEvents()
            End While
            SyncLock Animations
                Animations.Clear()
            End SyncLock
        End Sub
        ''' <summary>
        ''' Returns the name of the first active animation when the worker is not running (active
        ''' work that nothing will advance), otherwise an empty string.
        ''' </summary>
        Public Shared Function CheckForStall() As String
            If Not AnimationWorker.IsBusy Then
                Dim AnimationsCopy As Generic.List(Of Animation)
                SyncLock Animations
                    AnimationsCopy = New Generic.List(Of Animation)(Animations.Values)
                End SyncLock
                For Each a In AnimationsCopy
                    If a.IsActive Then
                        Return a.Name
                    End If
                Next
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Removes every animation marked by Purge, iterating over a copy so the dictionary can be
        ''' changed inside the loop.
        ''' </summary>
        Private Shared Sub ProcessAnimations()
            '* Purge Animations where queued for deletion
            SyncLock Animations
                Dim AnimationsCopy As New Generic.List(Of Animation)(Animations.Values)
                For Each a In AnimationsCopy
                    If a.Purging Then
                        Animations.Remove(a.Name)
                    End If
                Next
            End SyncLock
        End Sub
        ''' <summary>
        ''' Only Foreground and Both animations count. Background ones such as the candle glow never
        ''' make the interface look busy.
        ''' </summary>
        Public Shared Function AreForegroundAnimationsRunning() As Boolean
            SyncLock Animations
                For Each a In Animations.Values
                    If a.IsActive And (a.AnimationType = Animation.AnimationTypes.Foreground Or a.AnimationType = Animation.AnimationTypes.Both) Then
                        Return True
                    End If
                Next
            End SyncLock
            Return False
        End Function
        ''' <summary>
        ''' Returns the instance already registered under that name when there is one, and drops the
        ''' new object. Callers must use the returned value, as AnimateWidget does, to change the
        ''' live animation.
        ''' </summary>
        Private Shared Function AddAnimation(anim As Animation) As Animation
            If Not Animations.ContainsKey(anim.Name) Then
                '* Add new animation if it doesn't exist.
                SyncLock Animations
                    Animations.Add(anim.Name, anim)
                End SyncLock
            Else
                '* If the animation already exists, use the existing one!
                If Animations.ContainsKey(anim.Name) Then
                    anim = Animations(anim.Name)
                End If
            End If
            Return anim
        End Function
        ''' <summary>
        ''' Restarts the worker if it has exited and wakes the loop if it is waiting, so a newly
        ''' started animation gets its first step within one interval.
        ''' </summary>
        Private Shared Sub StartAnimatorWorker()
            If AnimationWorker.IsBusy = False Then AnimationWorker.RunWorkerAsync()
            AnimationWaitHandle.Set()
        End Sub
        ''' <summary>
        ''' Registers a delegate as a Foreground animation. If the key already exists the earlier
        ''' delegate is kept, which is why callers guard this with their own initialised flags.
        ''' </summary>
        Public Shared Sub AddNewAnimation(key As String, animation As AnimationTaskDelegate)
            Dim newAnim = New Animation(key, InterfaceManager.Animator.Animation.AnimationTypes.Foreground, animation, Nothing, Nothing)
            AddAnimation(newAnim)
        End Sub
        Public Shared Function IsAnimationPlaying(key As String)
            If Animations.ContainsKey(key) Then
                Return Animations(key).IsActive
            End If
            Return False
        End Function
        ''' <summary>
        ''' Does nothing when the key has not been registered. Otherwise it records the source
        ''' control, sets the type from inBackground and restarts the animation from its current
        ''' state.
        ''' </summary>
        Public Shared Sub PlayAnimation(key As String, Optional inBackground As Boolean = False, Optional sourceControl As Control = Nothing)
            If Animations.ContainsKey(key) Then
                Dim anim = Animations(key)
                anim.Control = sourceControl
                If inBackground = False Then
                    anim.AnimationType = Animation.AnimationTypes.Foreground
                ElseIf inBackground = True Then
                    anim.AnimationType = Animation.AnimationTypes.Background
                End If
                anim.Start()
                StartAnimatorWorker()
            End If
        End Sub
        ''' <summary>
        ''' Only flags cancellation; the loop stops the animation on its next step and reports it as
        ''' finished, so the name still reaches CompletedAnimations.
        ''' </summary>
        Public Shared Sub StopAnimation(key As String)
            If Animations.ContainsKey(key) Then
                Animations(key).Cancel()
            End If
        End Sub

        Public Shared ReadOnly Property IsIdle As Boolean
            Get
                Return Not AreForegroundAnimationsRunning()
            End Get
        End Property

        ''' <summary>
        ''' Keyed by widget name. Starting a foreground animation on a widget already running in the
        ''' background promotes it to Both, so the loop calls both Animate and BackgroundAnimate.
        ''' </summary>
        Public Shared Sub AnimateWidget(w As Widget)
            Dim newAnim As New Animation(w.Name, Animation.AnimationTypes.Foreground, Nothing, w, Nothing)
            Dim a = AddAnimation(newAnim)
            If a.IsActive = False Then
                a.AnimationType = Animation.AnimationTypes.Foreground
            ElseIf a.AnimationType = Animation.AnimationTypes.Background Then
                a.AnimationType = Animation.AnimationTypes.Both
            End If
            a.Start()
            StartAnimatorWorker()
        End Sub
        ''' <summary>
        ''' Mirror of AnimateWidget: a widget already running in the foreground becomes Both rather
        ''' than losing its foreground work.
        ''' </summary>
        Public Shared Sub AnimateBackgroundWidget(w As Widget)
            Dim newAnim As New Animation(w.Name, Animation.AnimationTypes.Background, Nothing, w, Nothing)
            Dim a = AddAnimation(newAnim)
            If a.IsActive = False Then
                a.AnimationType = Animation.AnimationTypes.Background
            ElseIf a.AnimationType = Animation.AnimationTypes.Foreground Then
                a.AnimationType = Animation.AnimationTypes.Both
            End If
            a.Start()
            StartAnimatorWorker()
        End Sub

        ''' <summary>
        ''' Worker loop that only exits when Abort sets ResetCalled. When a step is due, it copies
        ''' the animation list under the lock and runs every active entry: cancelled entries stop,
        ''' delegates are invoked, and widgets run Animate, BackgroundAnimate or both by type. Names
        ''' that finished are collected, and a progress report is posted on every step.
        ''' </summary>
        Private Shared Sub AnimationDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles AnimationWorker.DoWork
            Dim wait As Boolean = True

            Do
                ' The loop waits up to 10 ms when the last step found nothing active, while a
                ' texture is being loaded, or while rendering is suspended. While animations are
                ' active it does not wait and polls the step timer instead.
                If wait = False Or TextureAssets.IsStreaming = True _
                    Or DX9Renderer.IsRenderingSuspend = True Then
                    AnimationWaitHandle.WaitOne(10)
                End If

                If ResetCalled Then
                    ResetCalled = False
                    Exit Do
                End If

                animationDelayCount += 1
                If animationDelayCount >= animationDelayInterval Then
                    animationDelayCount = 0
                    animationCurrentTicks = System.Diagnostics.Stopwatch.GetTimestamp
                End If

                Dim animationsperformed, foregroundAnimationsPerformed As Boolean
                animationsperformed = False
                foregroundAnimationsPerformed = False
                ' A step runs only once the interval has passed since the last step. Otherwise the
                ' pass does nothing and the loop goes round again.
                If animationCurrentTicks >= animationLastTicks + animationInterval Then
                    animationLastTicks = animationCurrentTicks
                    animationsperformed = True
                End If

                If animationsperformed Then
                    Dim FinishedAnimList As New Generic.List(Of String)
                    wait = False
                    Dim AnimationsCopy As Generic.List(Of Animation)
                    SyncLock Animations
                        AnimationsCopy = New Generic.List(Of Animation)(Animations.Values)
                    End SyncLock
                    '* Process animations
                    For Each a In AnimationsCopy
                        ' wait is set back to True whenever any animation is active, so the loop
                        ' keeps polling without sleeping until a step finds nothing to run.
                        If a.IsActive = True Then
                            wait = True
                            Dim animExecuted As Boolean = False
                            Select Case a.AnimationType
                                Case Animation.AnimationTypes.Foreground, Animation.AnimationTypes.Both
                                    foregroundAnimationsPerformed = True
                            End Select
                            ' A cancelled animation is stopped and counted as finished without
                            ' calling its method, so listeners see it complete.
                            If a.Cancelled Then
                                a.Stop()
                                animExecuted = True
                            ElseIf Not a.Method Is Nothing Then
                                animExecuted = a.Method.Invoke
                            ElseIf Not a.Widget Is Nothing Then
                                Dim d, b, t As Boolean
                                Select Case a.AnimationType
                                    Case Animation.AnimationTypes.Foreground
                                        animExecuted = a.Widget.Animate
                                    Case Animation.AnimationTypes.Background
                                        animExecuted = a.Widget.BackgroundAnimate
                                    ' With Both, the animation finishes only when both parts
                                    ' report done. If one part finishes first, the type narrows to
                                    ' the part still running and the animation stays active, so
                                    ' later steps call only that method.
                                    Case Animation.AnimationTypes.Both
                                        b = a.Widget.Animate
                                        t = a.Widget.BackgroundAnimate
                                        If b And t Then
                                            animExecuted = True
                                        ElseIf b = False And t = True Then
                                            a.AnimationType = Animation.AnimationTypes.Foreground
                                            animExecuted = False
                                        ElseIf b = True And t = False Then
                                            a.AnimationType = Animation.AnimationTypes.Background
                                            animExecuted = False
                                        End If
                                End Select
                            End If
                            If animExecuted Then
                                '* Reset State to False
                                a.Stop()
                                FinishedAnimList.Add(a.Name)
                            End If
                        End If
                    Next
                    ' Finished names build up in FinishedAnimations until the UI handler clears
                    ' it. A copy is sent with each report because the handler runs later on the UI
                    ' thread.
                    If FinishedAnimList.Count > 0 Then FinishedAnimations.AddRange(FinishedAnimList)
                    '#* Push a request to the UI Thread to update animation content within the GUI on screen.
                    AnimationWorker.ReportProgress(1, New Generic.List(Of String)(FinishedAnimations))
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Timer callback that hands PushInterfaceUpdates to the window's UI thread once for each
        ''' time RequestUpdate is set.
        ''' </summary>
        Private Shared Sub PerformUpdate(state As Object)
            If RequestUpdate Then
                RequestUpdate = False
                GameWindow.BeginInvoke(New MethodInvoker(AddressOf PushInterfaceUpdates))
            End If
        End Sub
        Private Shared Sub PushInterfaceUpdates()

        End Sub

        ''' <summary>
        ''' Runs on the UI thread for each step report: it refreshes the watch, repaints the game
        ''' panel, raises CompletedAnimations with the copied names, and clears the shared list so
        ''' each name is reported once.
        ''' </summary>
        Private Shared Sub AnimationReportProgess(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles AnimationWorker.ProgressChanged
            GameWindow.DoWatchUpdate(False)
            GameWindow.pn_Game.Invalidate()
            Dim completed As Generic.List(Of String) = e.UserState
            RaiseEvent CompletedAnimations(completed)
            FinishedAnimations.Clear()
        End Sub
        Private Shared Sub AnimationWorkCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AnimationWorker.RunWorkerCompleted

        End Sub
        ''' <summary>
        ''' Names of the active animations at the moment of the call, gathered under the lock.
        ''' </summary>
        Public Shared Function GetRunningAnimations() As Generic.List(Of String)
            Dim res As New Generic.List(Of String)

            SyncLock Animations
                For Each m In Animations.Keys
                    Dim anim As Animation = Animations.Item(m)
                    If anim.IsActive Then
                        res.Add(m)
                    End If
                Next
            End SyncLock

            Return res
        End Function

    End Class
#End Region

    Public Shared Property TownMapDrawOffset As Point
        Get
            Return _TownMapDrawOffset
        End Get
        Set(value As Point)
            _TownMapDrawOffset = value
        End Set
    End Property
    Public Shared Property SuppressBreachAudio As Boolean
        Get
            Return _SuppressBreachAudio
        End Get
        Set(value As Boolean)
            _SuppressBreachAudio = value
        End Set
    End Property
    Public Shared Property DisableBackgrounds As Boolean
        Get
            Return _DisableBackgrounds
        End Get
        Set(value As Boolean)
            _DisableBackgrounds = value
        End Set
    End Property
    Public Shared Property QueueInjuryTutorial As Boolean
        Get
            Return _QueueInjuryTutorial
        End Get
        Set(value As Boolean)
            _QueueInjuryTutorial = value
        End Set
    End Property
    Public Shared Property QueueBookmarkTutorial As Boolean
        Get
            Return _QueueBookmarkTutorial
        End Get
        Set(value As Boolean)
            _QueueBookmarkTutorial = value
        End Set
    End Property

    Public Shared Property DisableTownMap As Boolean
        Get
            Return _DisableTownMap
        End Get
        Set(value As Boolean)
            _DisableTownMap = value
        End Set
    End Property

    Public Shared Property UseDXT5CompressionForAssetCreation() As Boolean
        Get
            Return _UseDXT5CompressionForAssetCreation
        End Get
        Set(ByVal value As Boolean)
            _UseDXT5CompressionForAssetCreation = value
        End Set
    End Property

    Public Shared Property IsSecurityReportMessage As Boolean
        Get
            Return _IsSecurityReportMessage
        End Get
        Set(value As Boolean)
            _IsSecurityReportMessage = value
        End Set
    End Property

    Public Shared Sub RaiseOnInterfaceKeyDownEvent(keys As Dictionary(Of Keys, Boolean))
        RaiseEvent OnInterfaceKeyDown(keys)
    End Sub

    Public Shared Property DiaryReadingMode() As Boolean
        Get
            Return _DiaryReadingMode
        End Get
        Set(ByVal value As Boolean)
            _DiaryReadingMode = value
        End Set
    End Property
    Public Enum GameViewStates
        Diary
        TownMap
        Dilemma
        Relationship
        Equip
        Black
        Message
        VictoryItems
        EndGame
        SystemMenu
        DiaryMessage
        NewSurvivor
    End Enum
    Public Shared ReadOnly Property GameViewState As GameViewStates
        Get
            Return _gameViewState
        End Get
    End Property
    Public Shared ReadOnly Property PreviousGameViewState As GameViewStates
        Get
            Return _previousGameViewState
        End Get
    End Property
    Public Shared ReadOnly Property NewGameViewState As GameViewStates
        Get
            Return _newGameViewState
        End Get
    End Property
    Public Shared ReadOnly Property HasStateChanged As Boolean
        Get
            Return _stateHasChanged
        End Get
    End Property
    Public Shared ReadOnly Property IsStateChanging As Boolean
        Get
            Return _stateChanging
        End Get
    End Property
    ''' <summary>
    ''' Clears the flag SetGameViewState raises, so HasStateChanged reads False until the next view
    ''' change.
    ''' </summary>
    Public Shared Sub AcceptStateChange()
        _stateHasChanged = False
    End Sub
    Public Shared ReadOnly Property IsTakingSnapshot As Boolean
        Get
            Return _takingSnapshot
        End Get
    End Property

    ''' <summary>
    ''' Changes the visible view. It may snapshot the outgoing screen, disposes stale captures,
    ''' records the old and new views, marks the change as in progress, clears tooltips and
    ''' selection highlights, then calls UpdateGameView. The in-progress flag is cleared later by
    ''' AnimationWatcher once the transition animations are idle.
    ''' </summary>
    Public Shared Sub SetGameViewState(ByVal state As GameViewStates)

        ' Survive mode has no victory items screen, so a request for it is ignored and the current
        ' view stays.
        If state = GameViewStates.VictoryItems And GameManager.CurrentGameMode = GameManager.GameModes.Survive Then
            Exit Sub
        End If

        _newGameViewState = state
        ' GameViewState still holds the outgoing view here. Snapshots are skipped when going to
        ' the diary or leaving the victory items screen.
        If state <> GameViewStates.Diary And GameViewState <> GameViewStates.VictoryItems Then GenerateGameViewSnapshot(state)

        ' Runs over a copy so removal is allowed. A capture survives only while it is the current
        ' GameView or a stored per-view snapshot; every other generated texture is disposed here.
        For Each t In GeneratedTextures.ToArray
            If Not t Is GameWindow.GameView And Not GameViewStateSnapshots.ContainsValue(t) Then
                t.Dispose()
                GeneratedTextures.Remove(t)
            End If
        Next


        ' Updated only after the snapshot step, because GenerateGameViewSnapshot decides direction
        ' and snapshot key from the outgoing view.
        _previousGameViewState = _gameViewState
        _gameViewState = state
        _stateHasChanged = True
        _stateChanging = True
        Global.Tortevik.GameWindow.GameToolTip.Clear()
        For Each w In WidgetManager.Widgets
            If w.GetSelectedHighlight IsNot Nothing Then w.PurgeSelectedHighlight()
        Next
        UpdateGameView()
    End Sub

    '* ---- Functions for retrieve textures and creating game event regions.

    Public Shared Function ToColourMatrix(ByVal c As Color) As System.Drawing.Imaging.ColorMatrix
        ' Builds a diagonal colour matrix that scales red, green and blue by the colour's channel
        ' over 255 and leaves alpha unchanged. For example, Color (255,128,0) gives factors of
        ' about 1, 0.5 and 0, tinting an image orange when drawn with it.
        Dim r, g, b As Single
        r = Lerp(0.0, 1.0, c.R / 255.0)
        g = Lerp(0.0, 1.0, c.G / 255.0)
        b = Lerp(0.0, 1.0, c.B / 255.0)
        Dim cm As New Imaging.ColorMatrix(New Single()() {New Single() {r, 0, 0, 0, 0}, New Single() {0, g, 0, 0, 0}, _
                                                              New Single() {0, 0, b, 0, 0}, New Single() {0, 0, 0, 1, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})
        Return cm

    End Function
    Public Shared ReadOnly Property MapFadeValue As Integer
        Get
            Return GameWindow.mapFadeValue
        End Get
    End Property
    Public Shared ReadOnly Property GameView As DX9Renderer.TexturePlus
        Get
            Return GameWindow.GameView
        End Get
    End Property
    ''' <summary>
    ''' Redraws the window with drawing redirected into a texture and returns that capture. The
    ''' caller owns the result and must dispose it, as DoGrayScaleGlow and DoScreenShake do.
    ''' </summary>
    Public Shared Function GenerateGameSnapshot() As DX9Renderer.TexturePlus
        DX9Renderer.EnableEndDrawingRedirection()
        GameWindow.ForceRedraw()
        Return DX9Renderer.DisableEndDrawingRedirection(False)
    End Function
    ''' <summary>
    ''' DoGrayScaleGlow and DoScreenShake check this and return early, so these effects never
    ''' overlap each other.
    ''' </summary>
    Public Shared ReadOnly Property IsPlayingSpecialEffectAnimation As Boolean
        Get
            If Animator.IsAnimationPlaying("ScreenShakeAnimation") Or Animator.IsAnimationPlaying("GrayScaleGlowAnimation") Or Animator.IsAnimationPlaying("LightningStrike") Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Registers the strike delegate on first use, then plays thunder and starts the flash. A call
    ''' while a strike is already running plays the sound again but continues the flash from its
    ''' current state, because Start does not reset the lightning fields.
    ''' </summary>
    Public Shared Sub DoLightningStrike()
        If GameManager.GameOptions.DisableSpecialEffects = True Then Exit Sub

        If LightningInitialised = False Then
            LightningInitialised = True
            Animator.AddNewAnimation("LightningStrike", AddressOf LightningStrike)
        End If

        AudioManager.PlayThunderClose()
        Animator.PlayAnimation(key:="LightningStrike")
    End Sub
    ''' <summary>
    ''' Captures the screen, turns it into a glow texture, runs a grayscale shader pass over that,
    ''' and keeps the grayscale result in ShakeTexture for DrawShake. Rendering is suspended while
    ''' the intermediate passes run. The capture and the colour glow are disposed, leaving only the
    ''' grayscale texture.
    ''' </summary>
    Public Shared Sub DoGrayScaleGlow()
        If IsPlayingSpecialEffectAnimation Then Exit Sub
        If GameManager.GameOptions.DisableSpecialEffects = True Then Exit Sub

        If ShakeTexture IsNot Nothing Then
            ShakeTexture.Dispose()
            ShakeTexture = Nothing
        End If
        If GrayScaleInitialised = False Then
            GrayScaleInitialised = True
            Animator.AddNewAnimation("GrayScaleGlowAnimation", AddressOf GrayScaleGlowAnimation)
        End If

        Dim view As DX9Renderer.TexturePlus

        view = GenerateGameSnapshot()
        DX9Renderer.SuspendRendering(True)
        ShakeTexture = CreateGlowTexture(view)
        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(ShakeTexture, ShakeTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        Dim greyScaled = DX9Renderer.EndDrawing(ShakeTexture.GetBounds, DX9Renderer.ShaderEffect.Grayscale, 0)
        DX9Renderer.ResumeRendering()
        view.Dispose()
        ShakeTexture.Dispose()
        ShakeTexture = greyScaled

        FadingScreenShake = False
        ScreenShakeOpacity = 0
        ' Sets the ceiling far higher than any DoScreenShake level, with opacity starting at 0 and
        ' not fading.
        MaximumShakeMagnitude = 64
        Animator.PlayAnimation(key:="GrayScaleGlowAnimation")
    End Sub

    Public Enum ScreenShakeMagnitudes
        Low
        Medium
        High
    End Enum

    ''' <summary>
    ''' Captures the screen as a glow texture for DrawShake to offset, then sets the shake bounds
    ''' for the chosen level and starts the animation. Low, Medium and High use magnitudes 2.5, 3
    ''' and 3.5, with offset ranges of 1–2, 2–4 and 4–8 pixels.
    ''' </summary>
    Public Shared Sub DoScreenShake(magnitude As ScreenShakeMagnitudes)
        If IsPlayingSpecialEffectAnimation Then Exit Sub
        If GameManager.GameOptions.DisableSpecialEffects = True Then Exit Sub
        If ShakeTexture IsNot Nothing Then
            ShakeTexture.Dispose()
            ShakeTexture = Nothing
        End If
        If ShakeInitialised = False Then
            ShakeInitialised = True
            Animator.AddNewAnimation("ScreenShakeAnimation", AddressOf ScreenShakeAnimation)
        End If

        Dim view = GenerateGameSnapshot()
        DX9Renderer.SuspendRendering(True)
        ShakeTexture = CreateGlowTexture(view)
        view.Dispose()
        DX9Renderer.ResumeRendering()

        CurrentShakeMagnitude = 0
        Select Case magnitude
            Case ScreenShakeMagnitudes.Low
                MaximumShakeMagnitude = 2.5
                MinimumShakeOffset = 1
                MaximumShakeOffset = 2
            Case ScreenShakeMagnitudes.Medium
                MaximumShakeMagnitude = 3
                MinimumShakeOffset = 2
                MaximumShakeOffset = 4
            Case ScreenShakeMagnitudes.High
                MaximumShakeMagnitude = 3.5
                MinimumShakeOffset = 4
                MaximumShakeOffset = 8
        End Select
        CurrentShakeMagnitude = MaximumShakeMagnitude
        FadingScreenShake = False
        ScreenShakeOpacity = 0

        Animator.PlayAnimation(key:="ScreenShakeAnimation")
    End Sub
    ''' <summary>
    ''' Lays a white rectangle over the 1024×768 screen with alpha equal to LightningOpacity over
    ''' 255; nothing is drawn at 0.
    ''' </summary>
    Public Shared Sub DrawLightning()
        If LightningOpacity > 0 Then
            '* Flash the whole screen!
            Dim r As New Rectangle(0, 0, 1024, 768)
            DX9Renderer.PaintToGraphics(r, Color.White, LightningOpacity / 255)
        End If
    End Sub
    ''' <summary>
    ''' One step of the strike. After a reset it waits out LightningDelay steps, then raises opacity
    ''' by 24 a step up to 255 (11 steps), then lowers it by 0.4 a step back to 0 (about 638 steps).
    ''' It returns True when the flash is over. Since the fields start at 0 and False, the first
    ''' strike flashes at once; from the second strike on, the reset brings in the delay.
    ''' </summary>
    Public Shared Function LightningStrike() As Boolean
        Dim res = True
        If DoLightningReset Then
            LightningOpacity = 0
            LightningFading = False
            LightningDelay = 112 ' 0.45 Second
            DoLightningReset = False
        End If
        If LightningDelay > 0 Then
            LightningDelay = Math.Max(0, LightningDelay - 1)
            Return False ' wait for delay to cast down to 0
        End If

        Select Case LightningFading
            Case False
                LightningOpacity = Math.Min(LightningOpacity + 24.0F, 255)
                If LightningOpacity = 255 Then LightningFading = True
            Case True
                ' Math.Max holds the Single at exactly 0 even though repeated subtraction of 0.4
                ' would step past it, so the equality test below can end the strike.
                LightningOpacity = Math.Max(LightningOpacity - 0.4F, 0)
                If LightningOpacity = 0 Then
                    DoLightningReset = True
                    Return True
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Draws ShakeTexture at ShakePoint with ScreenShakeOpacity while a shake is playing and
    ''' effects are on, or while the grayscale glow plays.
    ''' </summary>
    Public Shared Sub DrawShake()
        Dim shakeEnabled As Boolean = Not GameManager.GameOptions.DisableSpecialEffects AndAlso ShakeTexture IsNot Nothing
        If (shakeEnabled And Animator.IsAnimationPlaying("ScreenShakeAnimation")) Or Animator.IsAnimationPlaying("GrayScaleGlowAnimation") Then
            DX9Renderer.DrawToGraphics(ShakeTexture, ShakeTexture.GetBounds, ShakePoint, 0, ScreenShakeOpacity, 1, Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Draws the candle glow by the hour of game time: the simulation's buffered time while a
    ''' simulation runs, otherwise the current game time. Visible glow keeps a background animation
    ''' running, which leaves IsIdle unaffected; a zero opacity stops it.
    ''' </summary>
    Public Shared Sub DrawCandleGlow()

        If GameManager.GameOptions.DisableSpecialEffects = True Then Exit Sub

        ' Loaded through the asset indexer on first draw, so the texture is fetched on demand and
        ' then reused.
        If CandleTexture Is Nothing Then CandleTexture = InterfaceManager.TextureAssets("candleglow.png")
        Dim h As Integer = 0, m As Integer

        If EventsManager.IsSimulationRunning Then
            h = EventsManager.GetBufferedSimulationTime.Hour
        Else
            h = GameState.Time.Now.Hour
        End If

        ' Hours 7 to 17 give no glow.
        If h > 6 And h < 18 Then
            CandleOpacity = 0

        ElseIf h >= 18 Then
            ' From 18:00 the ratio grows by one over four hours. For example, at 20:30 the ratio
            ' is 150/240 = 0.625 of the way from 0 to 255.
            Dim d, v As Integer
            d = 4 * 60
            v = (h - 18) * 60 + EventsManager.GetBufferedSimulationTime.Minute
            CandleOpacity = Lerp(0, 255, v / (d))
        ElseIf h >= 22 Or h <= 1 Then
            CandleOpacity = 255

        ElseIf h <= 6 Then
            ' Early hours fade out over four hours counted from 02:00. For example, at 03:00 the
            ' ratio is 60/240 = 0.25 of the way from 255 back to 0.
            Dim d, v As Integer
            d = 4 * 60
            v = (h - 2) * 60 + EventsManager.GetBufferedSimulationTime.Minute
            CandleOpacity = Lerp(255, 0, v / (d))
        End If

        If CandleOpacity > 0 Then
            If CandleInitialised = False Then
                CandleInitialised = True
                Animator.AddNewAnimation("CandleAnimation", AddressOf CandleAnimation)
            End If

            If Animator.IsAnimationPlaying("CandleAnimation") = False Then
                ' Started as a Background animation so the glow never holds IsIdle False and never
                ' blocks page turns or view changes.
                Animator.PlayAnimation(key:="CandleAnimation", inBackground:=True)
            End If

            DX9Renderer.DrawToGraphics(CandleTexture, CandleTexture.GetBounds, CandlePoint, 0, CandleOpacity, CandleCurrentSize, Nothing)

        Else
            If Animator.IsAnimationPlaying("CandleAnimation") Then Animator.StopAnimation("CandleAnimation")
        End If

    End Sub
    ''' <summary>
    ''' Picks an unused portrait matching the survivor's gender, ancestry and age group. Asset names
    ''' are split on underscores after removing .jpg or .png, and only names with exactly five parts
    ''' qualify. Only parts 2 to 4 are compared: a name such as port_03_female_euro_young.jpg
    ''' matches a young European female. The pick is recorded so it is not handed out again, and
    ''' Nothing is returned when no unused portrait matches.
    ''' </summary>
    Public Shared Function GetValidSurvivorPortrait(s As SurvivorManager.Survivor) As DX9Renderer.TexturePlus
        Dim possiblePortraits As New Generic.List(Of DX9Renderer.TexturePlus)
        Dim criteria(4) As String
        criteria(0) = "port"
        Select Case s.Gender
            Case SurvivorManager.Gender.Male
                criteria(2) = "male"
            Case SurvivorManager.Gender.Female
                criteria(2) = "female"
        End Select
        Select Case s.Ancestry
            Case SurvivorManager.Ancestries.African
                criteria(3) = "african"
            Case SurvivorManager.Ancestries.CentralAndSouthAsian
                criteria(3) = "central"
            Case SurvivorManager.Ancestries.EastAsian
                criteria(3) = "eastasian"
            Case SurvivorManager.Ancestries.European
                criteria(3) = "euro"
            Case SurvivorManager.Ancestries.MiddleEastern
                criteria(3) = "middleeast"
            Case SurvivorManager.Ancestries.NativeAmerican
                criteria(3) = "americas"
        End Select
        Select Case SurvivorManager.AgeToPrejudice(s.Age)
            Case SurvivorManager.Ages.YoungerPeople
                criteria(4) = "young"
            Case SurvivorManager.Ages.MiddleAgedPeople
                criteria(4) = "middleage"
            Case SurvivorManager.Ages.OlderPeople
                criteria(4) = "old"
        End Select
        For Each ck In TextureAssets.Keys
            Dim ss() = Text.RegularExpressions.Regex.Split(ck.ToLower.Replace(".jpg", "").Replace(".png", ""), "_")
            If ss.Length = 5 And usedPortraits.Contains(TextureAssets(ck)) = False Then
                If ss(2) = criteria(2) And ss(3) = criteria(3) And ss(4) = criteria(4) Then possiblePortraits.Add(TextureAssets(ck))
            End If
        Next
        If possiblePortraits.Count = 0 Then
            Return Nothing
        End If
        ' The chosen texture goes into usedPortraits straight away. InitialiseSurvivorTokens is
        ' the only place that clears that list.
        Dim r As DX9Renderer.TexturePlus = possiblePortraits(RND.Next(possiblePortraits.Count - 1))
        usedPortraits.Add(r)
        Return r
    End Function

    '* ---- Backgroundworker animation functions.

    Public Shared Sub FadeMainView()
        GameWindow.FadeView()
    End Sub

    Public Shared Property LastSelectedLocation As LocationManager.Location
        Get
            Return _LastSelectedLocation
        End Get
        Set(ByVal value As LocationManager.Location)
            _LastSelectedLocation = value
        End Set
    End Property
    Public Enum StateChangeDirections
        Backwards
        Forwards
    End Enum

    ''' <summary>
    ''' Decides the direction of the change from the outgoing view (and, from the town map, the
    ''' target). Moving forwards, it stores the current GameView as that view's snapshot, then
    ''' captures a fresh screen as the new GameView. Widgets the capture should not include are
    ''' hidden around the redraw and shown again afterwards.
    ''' </summary>
    Private Shared Sub GenerateGameViewSnapshot(newState As GameViewStates)
        '* Create previous game view snapshot for posterity
        If OldSnapshot IsNot Nothing Then
            OldSnapshot.Dispose()
            OldSnapshot = Nothing
        End If
        ' Only the transitions listed here set the direction. Leaving Black or SystemMenu, or
        ' leaving the town map for an unlisted view, keeps the direction of the previous change.
        Select Case GameViewState
            Case GameViewStates.Dilemma, GameViewStates.Relationship, GameViewStates.Equip, GameViewStates.Message
                StateChangeDirection = StateChangeDirections.Backwards
            Case GameViewStates.Diary
                StateChangeDirection = StateChangeDirections.Forwards
            Case GameViewStates.VictoryItems
                StateChangeDirection = StateChangeDirections.Backwards
            Case GameViewStates.TownMap
                Select Case newState

                    Case GameViewStates.Relationship, GameViewStates.Equip, GameViewStates.Message
                        StateChangeDirection = StateChangeDirections.Forwards
                    Case GameViewStates.Diary
                        StateChangeDirection = StateChangeDirections.Backwards
                End Select
            Case GameViewStates.EndGame
                StateChangeDirection = StateChangeDirections.Backwards
            Case GameViewStates.DiaryMessage
                StateChangeDirection = StateChangeDirections.Backwards
            Case GameViewStates.NewSurvivor
                StateChangeDirection = StateChangeDirections.Backwards
        End Select
        If StateChangeDirection = StateChangeDirections.Forwards Then
            '* Save Forward view snapshot for goingbackwards.

            Dim t As DX9Renderer.TexturePlus = Nothing
            If Not GameWindow.GameView Is Nothing Then
                ' The replaced snapshot is only removed from the dictionary. Once it is no longer
                ' a snapshot value, the cleanup loop that follows in SetGameViewState disposes it
                ' if it is a generated texture.
                If GameViewStateSnapshots.ContainsKey(GameViewState) Then
                    t = GameViewStateSnapshots.Item(GameViewState)
                    GameViewStateSnapshots.Remove(GameViewState)
                End If
                GameViewStateSnapshots.Add(GameViewState, GameWindow.GameView)
            End If

            '* Going forwards.
            Dim regionControl As Control = Nothing
            regionControl = GameWindow.pn_Game
            Dim gv As DX9Renderer.TexturePlus
            Select Case GameViewState
                Case GameViewStates.Diary
                    ' The Map widget is hidden during the capture when the diary opens the town
                    ' map, and shown again right after.
                    If newState = GameViewStates.TownMap Then
                        WidgetManager.GetWidget("Map").Hide()
                    End If
            End Select
            Select Case newState
                Case GameViewStates.Relationship
                    GameWindow.HideSurvivorPhotos()
                Case GameViewStates.Equip
                    GameWindow.HideSurvivorPhotos()
            End Select

            ' The flag brackets the redirected redraw so drawing code can tell a snapshot frame
            ' from an on-screen one.
            _takingSnapshot = True
            DX9Renderer.EnableEndDrawingRedirection()
            GameWindow.ForceRedraw()
            gv = DX9Renderer.DisableEndDrawingRedirection(True)
            _takingSnapshot = False
            ' The fresh capture becomes GameView and is tracked in GeneratedTextures.
            ' SetGameViewState keeps it alive because it is the current view.
            GameWindow.GameView = gv
            GeneratedTextures.Add(gv)
            Select Case GameViewState
                Case GameViewStates.Diary
                    WidgetManager.GetWidget("Map").Show()
            End Select
            Select Case newState
                Case GameViewStates.Relationship, GameViewStates.Equip
                    GameWindow.ShowSurvivorPhotos()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds a glow in four passes. The source is drawn at half scale through the glow shader, and
    ''' that result is blurred twice (blur modes 0 and 1). The source is then drawn at full strength
    ''' with the blurred glow over it at opacity 128 and scale 2, which brings the half-size glow
    ''' back to full size. The three intermediates are disposed, and the caller owns the result.
    ''' </summary>
    Public Shared Function CreateGlowTexture(BaseTexture As DX9Renderer.TexturePlus) As DX9Renderer.TexturePlus
        Dim p2 = New Point(0, 0)
        Dim stage1, stage2, stage3, result As DX9Renderer.TexturePlus

        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 0, 0.5, Nothing)
        stage1 = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.Glow, 0)

        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(stage1, stage1.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        stage2 = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.Blur, 0)

        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(stage2, stage2.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        stage3 = DX9Renderer.EndDrawing(stage2.GetBounds, DX9Renderer.ShaderEffect.Blur, 1)

        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        DX9Renderer.DrawToGraphics(stage3, stage3.GetBounds, p2, 0, 128, 2, Nothing)
        result = DX9Renderer.EndDrawing(New Rectangle(0, 0, BaseTexture.Width, BaseTexture.Height), DX9Renderer.ShaderEffect.None, 0)

        stage1.Dispose()
        stage2.Dispose()
        stage3.Dispose()
        Return result
    End Function
    Public Shared Property MainWindow As Main
        Get
            Return _MainWindow
        End Get
        Set(ByVal value As Main)
            _MainWindow = value
        End Set
    End Property
    ''' <summary>
    ''' Runs the outline shader on the texture, then lays a slightly shrunk grayscale copy at
    ''' opacity 200 over the outline drawn at opacity 128. Rendering is suspended for the whole
    ''' build, the intermediates are disposed, and the caller owns the result.
    ''' </summary>
    Public Shared Function CreateOutlineTexture(BaseTexture As DX9Renderer.TexturePlus) As DX9Renderer.TexturePlus
        DX9Renderer.SuspendRendering(True)

        Dim result As DX9Renderer.TexturePlus = Nothing, stage2, stage1 As DX9Renderer.TexturePlus


        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        stage1 = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.Outline, 0)

        Dim zoom = 0.98F 'Inc / Dec to dial down or up the amount of fuzz around the outline.
        ' Half of the shrink, used as the offset that centres the shrunk copy. With zoom 0.98 and
        ' a 200×100 texture, the offset is 0.01 of each side: 2 pixels across and 1 down.
        Dim o = (1 - zoom) * 0.5F
        DX9Renderer.StartDrawing(True)

        DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 128, zoom, Nothing)
        stage2 = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.Grayscale, 0)

        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(stage1, stage1.GetBounds, New Point(0, 0), 0, 128, 1, Nothing)
        DX9Renderer.DrawToGraphics(stage2, stage2.GetBounds, New Point(BaseTexture.Width * o, BaseTexture.Height * o), 0, 200, 1, Nothing)
        result = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.None, 0)

        stage1.Dispose()
        stage2.Dispose()

        DX9Renderer.ResumeRendering()
        Return result
    End Function

    ''' <summary>
    ''' Redraws the texture through a plain pass and saves the copy as a PNG at a fixed path,
    ''' deleting any earlier file first. The copy is disposed and the source is untouched.
    ''' </summary>
    Public Shared Sub _st(t As DX9Renderer.TexturePlus)
        If System.IO.File.Exists("c:\temp\test.png") Then System.IO.File.Delete("c:\temp\test.png")
        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(t, t.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        Dim test = DX9Renderer.EndDrawing(t.GetBounds, DX9Renderer.ShaderEffect.None, 0)
        SlimDX.Direct3D9.Texture.ToFile(test.Texture, "c:\temp\test.png", SlimDX.Direct3D9.ImageFileFormat.Png)
        test.Dispose()
    End Sub

    ''' <summary>
    ''' Falls back to HandwritingFont for any value without a case. The extra-large, underline,
    ''' strikeout and other-hand fonts have no GameFonts value.
    ''' </summary>
    Public Shared Function GameFontToFont(gf As GameFonts) As Font
        Select Case gf
            Case GameFonts.Digital
                Return DigitalFont
            Case GameFonts.DigitalBold
                Return DigitalFontBold
            Case GameFonts.DigitalSmall
                Return DigitalFontSmall
            Case GameFonts.Handwritten
                Return HandwritingFont
            Case GameFonts.HandwrittenBold
                Return HandwritingFontBold
            Case GameFonts.HandwrittenLarge
                Return HandwritingFontLarge
            Case GameFonts.HandwrittenLargeBold
                Return HandwritingFontLargeBold
            Case GameFonts.HandwrittenSmall
                Return HandwritingFontSmall
            Case GameFonts.HandwrittenSmallBold
                Return HandwritingFontSmallBold
            Case GameFonts.Typewriter
                Return TypewriterFont
            Case GameFonts.TypewriterBold
                Return TypewriterFontBold
            Case Else
                Return HandwritingFont
        End Select
    End Function

    Public Enum GameFonts
        Handwritten
        HandwrittenBold
        HandwrittenSmall
        HandwrittenSmallBold
        HandwrittenLarge
        HandwrittenLargeBold
        Digital
        DigitalBold
        DigitalSmall
        Typewriter
        TypewriterBold
    End Enum

    Public Shared ReadOnly Property BookBloodSplatTexture As DX9Renderer.TexturePlus
        Get
            Return _bookBloodSplatTexture
        End Get
    End Property

    ''' <summary>
    ''' Stores the reference without copying or disposing; the caller keeps ownership of the
    ''' texture.
    ''' </summary>
    Public Shared Sub SetBookBloodSplatTexture(texture As DX9Renderer.TexturePlus)
        _bookBloodSplatTexture = texture
    End Sub
    Public Shared Sub ClearBookBloodSplatTexture()
        _bookBloodSplatTexture = Nothing
    End Sub

    ''' <summary>
    ''' Splats at once only when the diary is showing and no view change is in progress, invoking
    ''' DoBloodSplat on the UI thread. Otherwise it sets QueuedBloodSplat with the oil flag off, to
    ''' be applied later. Impromptu battle simulations add nothing.
    ''' </summary>
    Public Shared Sub AddBookBloodSplat()
        If BattleManager.ImpromptuBattleSimulationMode = True Then Exit Sub

        Select Case GameViewState
            Case GameViewStates.Diary
                If IsStateChanging Then
                    QueuedBloodSplat = True
                    QueuedSplatIsOilStain = False
                Else

                    QueuedBloodSplat = False
                    QueuedSplatIsOilStain = False
                    GameWindow.Invoke(New MethodInvoker(AddressOf DoBloodSplat))
                End If
            Case Else
                QueuedBloodSplat = True
                QueuedSplatIsOilStain = False
        End Select
    End Sub
    ''' <summary>
    ''' Same routing as AddBookBloodSplat, but the queued case sets QueuedSplatIsOilStain so the
    ''' later application uses a stain rather than blood.
    ''' </summary>
    Public Shared Sub AddBookOilStain()
        If BattleManager.ImpromptuBattleSimulationMode = True Then Exit Sub

        Select Case GameViewState
            Case GameViewStates.Diary
                If IsStateChanging Then
                    QueuedBloodSplat = True
                    QueuedSplatIsOilStain = True
                Else

                    QueuedBloodSplat = False
                    QueuedSplatIsOilStain = False
                    GameWindow.Invoke(New MethodInvoker(AddressOf DoOilStain))
                End If
            Case Else
                QueuedBloodSplat = True
                QueuedSplatIsOilStain = True
        End Select
    End Sub
    ''' <summary>
    ''' Gives the diary page now being viewed at most one mark: a page already in BloodSplats keeps
    ''' its mark, and only the sound may play. A new stain is taken from the shuffled bag of four,
    ''' recorded for the page, set as the current splat texture and faded in.
    ''' </summary>
    Private Shared Sub DoOilStain()
        If DiaryManager.Renderer.BloodSplats.ContainsKey(DiaryManager.Renderer.ViewingPageIndex) = False Then
            UnFadingBlood = False
            BookBloodSplatOpacity = 0
            Dim splat As String
            If AvailableStains.Count = 0 Then
                For i = 1 To 4
                    AvailableStains.Add("oilstain" & i.ToString & ".png")
                Next
                GameManager.Functions.ShuffleList(AvailableStains)
            End If
            splat = AvailableStains(0)
            AvailableStains.RemoveAt(0)
            DiaryManager.Renderer.BloodSplats.Add(DiaryManager.Renderer.ViewingPageIndex, TextureAssets(splat))
            _bookBloodSplatTexture = TextureAssets(splat)
            AnimateBloodSplat()
        End If
        PlayOilStainSound()
    End Sub

    ''' <summary>
    ''' Blood version of DoOilStain, drawing from a shuffled bag of eight splat images; the same
    ''' one-mark-per-page rule applies.
    ''' </summary>
    Private Shared Sub DoBloodSplat()
        If DiaryManager.Renderer.BloodSplats.ContainsKey(DiaryManager.Renderer.ViewingPageIndex) = False Then
            UnFadingBlood = False
            BookBloodSplatOpacity = 0
            Dim splat As String
            If AvailableSplats.Count = 0 Then
                For i = 1 To 8
                    AvailableSplats.Add("booksplat" & i.ToString & ".png")
                Next
                GameManager.Functions.ShuffleList(AvailableSplats)
            End If
            splat = AvailableSplats(0)
            AvailableSplats.RemoveAt(0)
            DiaryManager.Renderer.BloodSplats.Add(DiaryManager.Renderer.ViewingPageIndex, TextureAssets(splat))
            _bookBloodSplatTexture = TextureAssets(splat)
            AnimateBloodSplat()
        End If
        PlayBloodSplatSound()
    End Sub
    ''' <summary>
    ''' PlayedBloodSplatSound gates both the oil and blood sounds, so only one of them plays until
    ''' that flag is reset.
    ''' </summary>
    Public Shared Sub PlayOilStainSound()
        If PlayedBloodSplatSound = False Then
            PlayedBloodSplatSound = True
            AudioManager.Play("oilstain", AudioManager.VolumeLevels.Full, False, True, False)
        End If
    End Sub
    Public Shared Sub PlayBloodSplatSound()
        If PlayedBloodSplatSound = False Then
            PlayedBloodSplatSound = True
            AudioManager.Play("bloodsplat", AudioManager.VolumeLevels.Full, False, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Restarts the fade from fully transparent. PlayAnimation does nothing unless
    ''' "FadeBookBloodSplat" is registered.
    ''' </summary>
    Public Shared Sub AnimateBloodSplat()
        BookBloodSplatOpacity = 0
        Animator.PlayAnimation(key:="FadeBookBloodSplat")
    End Sub

    ''' <summary>
    ''' Lays text over a note texture. The text is drawn with GDI+ into a bitmap the size of the
    ''' base, turned into a DXT5 texture, and composited over the base. Empty text gives a plain
    ''' copy of the base. The result records the base asset's name, and with
    ''' UseDXT5CompressionForAssetCreation the result is replaced by a native copy, with the first
    ''' result disposed.
    ''' </summary>
    Public Shared Function CreateNoteTexture(BaseTexture As DX9Renderer.TexturePlus, text As String, padding As Padding, font As GameFonts) As DX9Renderer.TexturePlus
        DX9Renderer.SuspendRendering(True)
        Dim finalTexture As DX9Renderer.TexturePlus = Nothing, textTexture As DX9Renderer.TexturePlus = Nothing
        If text.Length > 0 Then
            '* Create string texture
            Using bmp As New Bitmap(BaseTexture.Width, BaseTexture.Height)
                Using gr As Drawing.Graphics = Graphics.FromImage(bmp)
                    ' The padding shrinks the text box on each side. For example, a 200×100 base
                    ' with padding 10,5,10,5 gives a box at (10,5) that is 180×90.
                    Dim r As New Rectangle(0, 0, BaseTexture.Width, BaseTexture.Height)
                    '* Adjust rectangle to take into account padding.
                    r.X += padding.Left
                    r.Width -= padding.Left
                    r.Y += padding.Top
                    r.Height -= padding.Top
                    r.Width -= padding.Right
                    r.Height -= padding.Bottom
                    If NoteStringFormat Is Nothing Then
                        NoteStringFormat = New StringFormat(StringFormat.GenericTypographic)
                        NoteStringFormat.Alignment = StringAlignment.Near
                        NoteStringFormat.LineAlignment = StringAlignment.Near
                        NoteStringFormat.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoClip
                    End If
                    gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                    gr.TextContrast = 12
                    gr.DrawString(text, GameFontToFont(font), PhotoTextBrush, r, NoteStringFormat)
                End Using
                ' The bitmap becomes a texture through an in-memory image stream; the stream and
                ' the bitmap are both disposed once the texture exists.
                Using ms = DX9Renderer.GDIPlusImageToStream(bmp)
                    textTexture = New DX9Renderer.TexturePlus(ms, SlimDX.Direct3D9.Format.Dxt5, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.None)
                End Using
            End Using
        End If
        Dim p2 As Point
        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        If textTexture IsNot Nothing Then DX9Renderer.DrawToGraphics(textTexture, textTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        ' BaseCompositeAssetName ties the composite to the asset it was built from; the temporary
        ' text texture is disposed once it has been drawn.
        finalTexture = DX9Renderer.EndDrawing(BaseTexture.GetBounds, DX9Renderer.ShaderEffect.None, 0)
        finalTexture.BaseCompositeAssetName = BaseTexture.AssetName
        If Not textTexture Is Nothing Then textTexture.Dispose()
        If UseDXT5CompressionForAssetCreation Then
            Dim newTexture = DX9Renderer.SlowCopyTextureNative(finalTexture)
            newTexture.BaseCompositeAssetName = BaseTexture.AssetName
            finalTexture.Dispose()
            finalTexture = newTexture
        End If
        DX9Renderer.ResumeRendering()
        Return finalTexture
    End Function

    ''' <summary>
    ''' Draws the texture once through the given shader into a new texture, with rendering
    ''' suspended. The caller owns the result and the source is unchanged.
    ''' </summary>
    Public Shared Function ApplyShader(Texture As DX9Renderer.TexturePlus, shaderEffect As DX9Renderer.ShaderEffect) As DX9Renderer.TexturePlus
        DX9Renderer.SuspendRendering(True)
        Dim finalTexture As DX9Renderer.TexturePlus = Nothing
        Dim p2 As Point
        DX9Renderer.StartDrawing(True)
        DX9Renderer.DrawToGraphics(Texture, Texture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        finalTexture = DX9Renderer.EndDrawing(Texture.GetBounds, shaderEffect, 0)
        DX9Renderer.ResumeRendering()
        Return finalTexture
    End Function

    ''' <summary>
    ''' Builds a framed photo in layers. The picture is drawn at (26,27), followed by a shine
    ''' gradient, the optional overlays, the frame, and optional centred caption text. Rendering is
    ''' suspended throughout, and the caller owns the returned texture.
    ''' </summary>
    Public Shared Function CreatePhotoTexture(BaseTexture As DX9Renderer.TexturePlus,
                                              Optional ByVal text As String = "",
                                              Optional ByVal shaderEffect As DX9Renderer.ShaderEffect = DX9Renderer.ShaderEffect.None,
                                              Optional ByVal overlayTextures As Generic.List(Of DX9Renderer.TexturePlus) = Nothing,
                                              Optional ByVal overlayOpacity As Integer = 255,
                                              Optional ByVal alternateFrame As DX9Renderer.TexturePlus = Nothing,
                                              Optional ByVal textOffset As Integer = 0) As DX9Renderer.TexturePlus
        DX9Renderer.SuspendRendering(True)
        ' A missing picture falls back to the random portrait asset, and the default frame is used
        ' unless alternateFrame is given.
        If BaseTexture Is Nothing Then BaseTexture = TextureAssets("random_portrait.jpg")
        Dim frameBitmap As DX9Renderer.TexturePlus = TextureAssets("photoframe.png")
        If Not alternateFrame Is Nothing Then
            frameBitmap = alternateFrame
        End If
        Dim shineBitmap As DX9Renderer.TexturePlus = TextureAssets("photogradient.png")
        Dim stringLoc As Point = New Point(frameBitmap.Width * 0.5, frameBitmap.Height * 0.5)
        Dim imageSize As Size = New Size(frameBitmap.Width * 0.5, frameBitmap.Height * 0.5)
        Dim imageLoc = New Point(26, 27)
        Dim resultImage As DX9Renderer.TexturePlus = BaseTexture
        ' A shader other than None is applied to a temporary copy. That copy is disposed after
        ' compositing, but the caller's base texture is never disposed.
        If shaderEffect <> DX9Renderer.ShaderEffect.None Then
            '* Apply Shader.
            DX9Renderer.StartDrawing(True)
            DX9Renderer.DrawToGraphics(BaseTexture, BaseTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
            resultImage = DX9Renderer.EndDrawing(BaseTexture.GetBounds, shaderEffect, 0)
        End If

        Dim stringTexture As DX9Renderer.TexturePlus = Nothing
        If text.Length > 0 Then
            Dim gr As System.Drawing.Graphics = DX9Renderer.CreateDrawableDX9Graphic(frameBitmap.Size)

            ' The text box is taller than the frame, so centring pushes the caption down. With a
            ' 200-pixel frame and textOffset 0, the box is 348 tall and the caption centres at y
            ' 174, near the bottom strip; textOffset moves that centre by half its value.
            Dim r As New Rectangle(0, 0, frameBitmap.Width, frameBitmap.Height * 1.74 + textOffset)
            If CentredStringFormat Is Nothing Then
                CentredStringFormat = New StringFormat(StringFormat.GenericTypographic)
                CentredStringFormat.Alignment = StringAlignment.Center
                CentredStringFormat.LineAlignment = StringAlignment.Center
            End If
            gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            gr.TextContrast = 12
            gr.DrawString(text, HandwritingFontLarge, PhotoTextBrush, r, CentredStringFormat)
            stringTexture = DX9Renderer.FinaliseDrawableDX9Graphic(gr)
        End If
        DX9Renderer.StartDrawing(True)
        '* Draw the returned texture.
        DX9Renderer.DrawToGraphics(resultImage, resultImage.GetBounds, imageLoc, 0, 255, 1, Nothing)


        DX9Renderer.DrawToGraphics(shineBitmap, shineBitmap.GetBounds, imageLoc, 0, 255, 1, Nothing)
        If overlayTextures IsNot Nothing Then
            For Each overlayTexture In overlayTextures
                DX9Renderer.DrawToGraphics(overlayTexture, overlayTexture.GetBounds, imageLoc, 0, overlayOpacity, 1, Nothing)
            Next
        End If
        '* Apply frame to result image
        DX9Renderer.DrawToGraphics(frameBitmap, frameBitmap.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)

        '* Apply text to result
        If stringTexture IsNot Nothing Then
            DX9Renderer.DrawToGraphics(stringTexture, stringTexture.GetBounds, New Point(0, 0), 0, 255, 1, Nothing)
        End If
        Dim finalTexture = DX9Renderer.EndDrawing(frameBitmap.GetBounds, DX9Renderer.ShaderEffect.None, 0)

        ' Only the temporary shaded copy is disposed; when no shader ran, resultImage is the
        ' caller's texture and is kept.
        If resultImage IsNot BaseTexture Then resultImage.Dispose()
        If stringTexture IsNot Nothing Then stringTexture.Dispose()

        finalTexture.BaseCompositeAssetName = BaseTexture.AssetName
        ' The caption is stored in Tag so the texture carries the text it was made with; both are
        ' copied onto the native copy when compression is on.
        finalTexture.Tag = text

        If UseDXT5CompressionForAssetCreation Then
            Dim newTexture = DX9Renderer.SlowCopyTextureNative(finalTexture)
            newTexture.BaseCompositeAssetName = BaseTexture.AssetName
            newTexture.Tag = finalTexture.Tag
            finalTexture.Dispose()
            finalTexture = newTexture
        End If

        ' Photos in an alternate frame have their source name and caption cleared, so nothing
        ' keyed on those two values will treat them as a standard photo.
        If Not alternateFrame Is Nothing Then
            finalTexture.BaseCompositeAssetName = Nothing
            finalTexture.Tag = Nothing
        End If
        DX9Renderer.ResumeRendering()
        Return finalTexture
    End Function

    ''' <summary>
    ''' Maps a fraction to a colour that runs from red through yellow to green, with 192 as the
    ''' brightest channel value. The percentage is clamped between 0 and 100 by Clamp. For example,
    ''' 3 of 4 (75%) gives red 96 and green 192, while 1 of 4 (25%) gives red 192 and green 96.
    ''' </summary>
    Public Shared Function ColourFromPercentage(current As Integer, max As Integer) As Color
        Dim percentageAsFloat As Single = (current / max) * 100.0F
        Dim premultiplier = 192
        percentageAsFloat = Clamp(percentageAsFloat, 100, 0)
        Dim r As Integer = 0, g As Integer = 0, b As Integer = 0

        ' Above 50% green stays at 192 and red falls to 0 at 100%. At or below 50% red stays at
        ' 192 and green grows from 0.
        Select Case percentageAsFloat
            Case Is > 50
                Dim factor As Single = 1.0F - ((percentageAsFloat - 50) / 50)
                r = premultiplier * factor : g = premultiplier : b = 0
            Case Is <= 50
                Dim factor As Single = percentageAsFloat / 50
                r = premultiplier : g = premultiplier * factor : b = 0
        End Select

        Return Color.FromArgb(r, g, b)
    End Function
    ''' <summary>
    ''' Maps a fraction to a colour with red always 255: white at 0, yellow at half, red at full.
    ''' current is capped at max first. For example, 3 of 4 gives f = 0.5, so green is 127.5,
    ''' rounded to 128, and blue is 0.
    ''' </summary>
    Public Shared Function WhiteToRedFromPercentage(current As Integer, max As Integer) As Color
        Dim perc As Single = CSng(Math.Min(current, max) / max)
        Dim r As Integer = 255, g As Integer, b As Integer
        Select Case perc >= 0.5
            Case True
                Dim f As Single = ((1.0 - perc) / 0.5)
                g = 255 * f : b = 0
            Case False
                Dim f As Single = ((0.5 - perc) / 0.5)
                g = 255 : b = 255 * f
        End Select

        Return Color.FromArgb(r, g, b)
    End Function

    ''' <summary>
    ''' Draws the whole image scaled into destRect, with optional image attributes such as a colour
    ''' matrix.
    ''' </summary>
    Public Shared Sub Draw(ByVal g As System.Drawing.Graphics, ByVal img As System.Drawing.Image, ByVal destRect As Rectangle, Optional ByVal ia As Imaging.ImageAttributes = Nothing)
        Dim rect As New Rectangle(0, 0, img.Width, img.Height)
        g.DrawImage(img, destRect, rect.X, rect.Y, rect.Width, rect.Height, GraphicsUnit.Pixel, ia)
    End Sub
    ''' <summary>
    ''' Redraws the image onto itself through the shared grayscale colour matrix. SourceCopy makes
    ''' each drawn pixel replace the old one rather than blend with it.
    ''' </summary>
    Public Shared Sub ToGrayScale(ByRef img As Image)
        Dim g As Graphics = Graphics.FromImage(img)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        Dim ia As Imaging.ImageAttributes = New Imaging.ImageAttributes()
        ia.SetColorMatrix(GrayScaleColorMatrix)
        Dim rect As New Rectangle(0, 0, img.Width, img.Height)
        g.DrawImage(img, rect, rect.X, rect.Y, rect.Width, rect.Height, GraphicsUnit.Pixel, ia)
        g.Dispose()
    End Sub


    '* ---===== GRAPHICS ASSET LOADER AND TEXTURE MANAGER =====---
    Private Shared Sub LoadImageAsset(assetFile As String, Optional asTexture As Boolean = False)
        ' The asset key is the file name with any images/ or textures/ prefix removed, in lower
        ' case. Loading a name that is already present throws, since both stores add rather than
        ' replace.
        Dim assetName = assetFile.Replace("images/", "").Replace("textures/", "")
        If asTexture Then
            Dim tim = DataManager.GetTexture(assetFile)
            tim.AssetName = assetName.ToLower
            TextureAssets.Add(tim.AssetName, tim)
        Else
            ImageAssets.Add(assetName.ToLower, DataManager.GetImage(assetFile))
        End If
    End Sub

    ''' <summary>
    ''' Scales every child control's font by 1.325 and switches it to pixel units, recursing through
    ''' nested controls; the control passed in keeps its own font. For example, a size of 12 becomes
    ''' 15.9 pixels. A second call on the same controls scales them again.
    ''' </summary>
    Public Shared Sub ApplyFontFixToControl(ByVal control As Control)
        For Each subcontrol As Control In control.Controls
            Dim oldfont As Font = subcontrol.Font
            Dim newfont As New Font(oldfont.FontFamily, oldfont.Size * 1.325F, oldfont.Style, GraphicsUnit.Pixel)
            subcontrol.Font = newfont
            If subcontrol.Controls.Count > 0 Then ApplyFontFixToControl(subcontrol)
        Next
    End Sub
    ''' <summary>
    ''' Creates a fresh texture store, loads the image list and a chosen subset of textures from the
    ''' data file, then applies user override textures from the Textures folder. It builds the
    ''' weather, resource and fortification photos, and deals a new pool of survivor tokens.
    ''' Textures not loaded here still load on first use through the store's indexer.
    ''' </summary>
    Public Shared Sub InitialiseAssets()
        'Images (these should all be added to textureassets as static textures loaded as a single unit and not a combined texture.
        TextureAssets = New AssetDictionary(Of String, DX9Renderer.TexturePlus)(DataManager.DataFilePath)

        ' Images are loaded only when the image store is still empty, so calling this again does
        ' not add the same names twice and throw.
        If ImageAssets.Count = 0 Then
            '* Load the Game Asset Bitmaps
            Dim imageList = DataManager.GetImageList()
            For Each s In imageList
                LoadImageAsset(s)
            Next

        End If
        If TextureAssets.Count = 0 Then
            Dim files = DataManager.GetTextureList
            '* Load the Game Asset Textures
            Dim locs As Generic.List(Of String) = New Generic.List(Of String)(System.Enum.GetNames(GetType(LocationManager.LocationTypes)))
            Dim specials As New Generic.List(Of String)
            specials.Add("note1.png")

            specials.Add("tinynote.png")
            specials.Add("tinynote1.png")
            specials.Add("tinynote2.png")
            specials.Add("tinynote3.png")

            specials.Add("newnote1.png")
            specials.Add("newnote2.png")
            specials.Add("newnote3.png")

            specials.Add("roadmap.png")

            specials.Add("ri_car_ambulance.jpg")
            specials.Add("ri_car_pickuptruck.jpg")
            specials.Add("ri_car_police.jpg")
            specials.Add("ri_car_stationwagon.jpg")
            specials.Add("ri_car_truck.jpg")
            specials.Add("ri_car_truck2.jpg")
            specials.Add("ri_car_van.jpg")

            specials.Add("radio.png")
            specials.Add("blank_photo.png")
            ' Location type names are lowercased so they match the lowercase parts of the file
            ' names.
            For i As Integer = 0 To locs.Count - 1
                locs(i) = locs(i).ToLower
            Next

            ' The data file is opened once around the whole loop and closed right after it.
            DataManager.OpenDataFile(DataManager.DataFilePath)
            For Each f In files
                Dim fs = f.Replace("textures/", "")
                Dim node = fs.Split(New Char() {"_"c})
                Dim loctexture As Boolean = False
                Dim specialtexture As Boolean = False
                ' A name with an underscore counts as a location texture when its first part is a
                ' lowercased LocationTypes name and the text before the dot is numeric, as in a
                ' name of the form type_3.png. Names without an underscore are checked against the
                ' specials list.
                If node.Length > 1 Then
                    Dim imgnum = node(1).Split(New Char() {"."c})
                    If locs.Contains(node(0)) AndAlso imgnum.Length > 0 AndAlso IsNumeric(imgnum(0)) Then
                        loctexture = True
                    End If
                Else
                    If specials.Contains(fs) Then specialtexture = True
                End If
                ' Only location textures, specials and names starting with token_ or port_ load
                ' now; every other texture is left for the store to load on first use.
                If specialtexture = False AndAlso loctexture = False AndAlso fs.StartsWith("token_") = False AndAlso fs.StartsWith("port_") = False Then
                    Continue For
                End If
                LoadImageAsset(f, asTexture:=True)
            Next
            DataManager.CloseDataFile()

            ' Every .png or .jpg in the user's Textures folder replaces the loaded asset of the
            ' same name. The key is the file name exactly as found on disk, without lowercasing.
            If System.IO.Directory.Exists(DataManager.GameUserDataPath & "\Textures") Then
                For Each n In System.IO.Directory.GetFiles(DataManager.GameUserDataPath & "\Textures")
                    If n.ToLower.EndsWith(".png") Or n.ToLower.EndsWith(".jpg") Then
                        Using fileStream As New System.IO.FileStream(n, IO.FileMode.Open, IO.FileAccess.Read)
                            Dim asset As DX9Renderer.TexturePlus
                            asset = New DX9Renderer.TexturePlus(fileStream, SlimDX.Direct3D9.Format.Dxt5, SlimDX.Direct3D9.Pool.Default, SlimDX.Direct3D9.Usage.Dynamic)
                            Dim f = IO.Path.GetFileName(n)
                            TextureAssets.Remove(f)
                            TextureAssets.Add(f, asset)
                        End Using
                    End If
                Next
            End If
        End If
        '* Photographs Dictionary
        WeatherPhotos.Add(GameState.Environment.WeatherStates.Normal, CreatePhotoTexture(TextureAssets("weather_clearing.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        WeatherPhotos.Add(GameState.Environment.WeatherStates.Raining, CreatePhotoTexture(TextureAssets("weather_raining.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        WeatherPhotos.Add(GameState.Environment.WeatherStates.Storming, CreatePhotoTexture(TextureAssets("weather_storming.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        WeatherPhotos.Add(GameState.Environment.WeatherStates.NormalNight, CreatePhotoTexture(TextureAssets("weather_clearing_night.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))

        ' Each photo is built once at startup through CreatePhotoTexture with the Polaroid shader
        ' and no caption; any source not loaded yet is fetched on demand through the indexer.
        SurviveResourcePhotos.Add("FOOD", CreatePhotoTexture(TextureAssets("fact_greenhouse.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        SurviveResourcePhotos.Add("MEDICINE", CreatePhotoTexture(TextureAssets("fact_medicine.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        SurviveResourcePhotos.Add("AMMO", CreatePhotoTexture(TextureAssets("fact_ammo.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))

        FortificationPhotos.Add(0, CreatePhotoTexture(TextureAssets("fortification_watchtower.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        FortificationPhotos.Add(1, CreatePhotoTexture(TextureAssets("fortification_snipernest.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))
        FortificationPhotos.Add(2, CreatePhotoTexture(TextureAssets("fortification_fence.jpg"), "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0))

        ' Runs last so the token pool sees every token_ texture loaded above, and clears the
        ' used-portrait list for the new game.
        InitialiseSurvivorTokens()
    End Sub
    Public Shared Property FortificationPhotos As Dictionary(Of Integer, DX9Renderer.TexturePlus)
        Get
            Return _FortificationPhotos
        End Get
        Set(value As Dictionary(Of Integer, DX9Renderer.TexturePlus))
            _FortificationPhotos = value
        End Set
    End Property
    Public Shared Property SurviveResourcePhotos As Dictionary(Of String, DX9Renderer.TexturePlus)
        Get
            Return _SurviveResourcePhotos
        End Get
        Set(value As Dictionary(Of String, DX9Renderer.TexturePlus))
            _SurviveResourcePhotos = value
        End Set
    End Property
    Public Shared Property WeatherPhotos As Dictionary(Of GameState.Environment.WeatherStates, DX9Renderer.TexturePlus)
        Get
            Return _WeatherPhotos
        End Get
        Set(value As Dictionary(Of GameState.Environment.WeatherStates, DX9Renderer.TexturePlus))
            _WeatherPhotos = value
        End Set
    End Property
    ''' <summary>
    ''' Only the animation named "DiaryAnimations" counts here.
    ''' </summary>
    Public Shared ReadOnly Property AreFadesFinished As Boolean
        Get
            Return Not Animator.IsAnimationPlaying("DiaryAnimations")
        End Get
    End Property

    ''' <summary>
    ''' One slot only: a second message queued before the first is read replaces it.
    ''' </summary>
    Public Shared Sub QueueTutorialMessage(title As String, message As String)
        _tutorialTitle = title
        _tutorialMessage = message
        _tutorialMessageQueued = True
    End Sub
    ''' <summary>
    ''' Hands back the queued message through the ByRef arguments and empties the slot, so each
    ''' message is returned once. It returns False and leaves the arguments untouched when nothing
    ''' is queued.
    ''' </summary>
    Public Shared Function GetQueuedTutorialMessage(ByRef title As String, ByRef message As String) As Boolean
        If _tutorialMessageQueued Then
            _tutorialMessageQueued = False
            title = _tutorialTitle
            message = _tutorialMessage
            _tutorialMessage = ""
            _tutorialTitle = ""
            Return True
        End If
        Return False
    End Function
    Public Shared ReadOnly Property IsMapVisible As Boolean
        Get
            Return GameWindow.IsMapVisible
        End Get
    End Property
    Public Shared Function GetActivePages() As Control
        Return GameWindow.GetActivePages
    End Function

    ''' <summary>
    ''' Fonts are loaded first because the shared menu below uses HandwritingFont. Subscribing
    ''' AnimationWatcher here is what lets view changes finish, so this must run before
    ''' SetGameViewState is used.
    ''' </summary>
    Public Shared Sub Initialise()
        LoadEmbeddedFonts()

        SharedContextMenu = New ContextMenuStrip
        SharedContextMenu.RenderMode = ToolStripRenderMode.ManagerRenderMode
        SharedContextMenu.ForeColor = Color.White
        SharedContextMenu.BackColor = Color.FromArgb(64, 0, 0)
        SharedContextMenu.Font = HandwritingFont
        SharedContextMenu.Renderer = New ZafehouseContextMenuRenderer()
        SharedContextMenu.ShowImageMargin = False
        SharedContextMenu.ShowCheckMargin = False
        SharedContextMenu.Invalidate()

        AddHandler Animator.CompletedAnimations, AddressOf AnimationWatcher
    End Sub

    Public Shared Sub ClearSharedContextMenu()
        SharedContextMenu.Items.Clear()
    End Sub

    Public Shared Sub TurnToEventsPage()
        GameWindow.TurnToEventsPage()
    End Sub
    Public Shared Property ShowingHelp As Boolean
        Get
            Return _ShowingHelp
        End Get
        Set(value As Boolean)
            _ShowingHelp = value
        End Set
    End Property
    Public Enum PageTurnDirection
        Forwards
        Backwards
    End Enum

    ''' <summary>
    ''' Turns a diary page only when the diary is shown, help is closed, no simulation or view
    ''' change is running and no foreground animation is active; otherwise the request is dropped.
    ''' </summary>
    Public Shared Sub PlayTurnPageAnimation(direction As PageTurnDirection)
        If GameViewState <> GameViewStates.Diary Then Exit Sub
        If Not ShowingHelp Then
            If Not EventsManager.IsSimulationRunning AndAlso Not IsStateChanging Then
                If Animator.IsIdle Then
                    GameWindow.PlayTurnPageAnimation(direction)
                End If
            End If
        End If
    End Sub

    Public Shared Property MovingControl() As Control
        Get
            Return _movingControl
        End Get
        Set(ByVal value As Control)
            _movingControl = value
        End Set
    End Property

    ''' <summary>
    ''' Loads a font from bytes into the shared private collection and returns the family it added.
    ''' Family names present before the load are recorded so the new family can be found afterwards
    ''' by difference. The same bytes are also registered with GDI. Each font must bring a family
    ''' name not yet in the collection; otherwise no new family is found and fontFamily stays
    ''' Nothing when its name is read.
    ''' </summary>
    Public Shared Function LoadFont(ByVal fontData() As Byte) As FontFamily
        Dim existingFonts As New List(Of String)
        For Each fam In SharedFontCollection.Families
            existingFonts.Add(fam.Name)
        Next
        '* Load current fonts in the font collection

        '* Load Font Into the font collection
        Dim ptr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(Byte)) * fontData.Length)
        ' The bytes are copied to unmanaged memory because both AddMemoryFont and
        ' AddFontMemResourceEx take a pointer and a length.
        Marshal.Copy(fontData, 0, ptr, fontData.Length)
        SharedFontCollection.AddMemoryFont(ptr, fontData.Length)

        Dim _hFont As IntPtr
        Dim nFonts As Int32 = 0

        ' Registers the same data with GDI as well as GDI+. Text drawn through GDI can then use
        ' the font. The returned handle is kept by family name in SharedFontHandles. Without GDI
        ' (mono outside Windows has no Gdi32.dll) GDI+ alone holds the font.
        Try
            _hFont = AddFontMemResourceEx(ptr, fontData.Length, IntPtr.Zero, nFonts)
        Catch ex As DllNotFoundException
        End Try

        Marshal.FreeHGlobal(ptr)

        '* Get the new loaded font and return it.
        Dim fontFamily As FontFamily = Nothing
        ' The first family name not present before the load is taken as the one just added.
        For Each fam In SharedFontCollection.Families
            If Not existingFonts.Contains(fam.Name) Then
                fontFamily = fam
                Exit For
            End If
        Next
        SharedFontHandles.Add(fontFamily.Name, _hFont)
        ' Under mono, libgdiplus draws a font from a private collection as empty boxes; the same
        ' family installed on the system draws.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso New InstalledFontCollection().Families.Any(Function(f) f.Name = fontFamily.Name) Then Return New FontFamily(fontFamily.Name)
        Return fontFamily
    End Function

    ''' <summary>
    ''' Loads the five embedded font resources in turn and builds the sized and styled Font objects
    ''' used across the interface; every size is in pixels.
    ''' </summary>
    Private Shared Sub LoadEmbeddedFonts()
        '======================================================
        '* Load embedded fonts
        Dim fontdata = My.Resources.jamesfajardo_ttf
        HandwritingFontFamily = LoadFont(fontdata)


        '* Handwritten Font
        InterfaceManager.HandwritingFont = New Font(InterfaceManager.HandwritingFontFamily, 18, GraphicsUnit.Pixel)
        InterfaceManager.HandwritingFontBold = New Font(InterfaceManager.HandwritingFontFamily, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        InterfaceManager.HandwritingFontUnderline = New Font(InterfaceManager.HandwritingFontFamily, 18, FontStyle.Underline, GraphicsUnit.Pixel)
        InterfaceManager.HandwritingFontStrikeout = New Font(InterfaceManager.HandwritingFontFamily, 18, FontStyle.Strikeout, GraphicsUnit.Pixel)
        InterfaceManager.HandwritingFontBoldStrikeout = New Font(InterfaceManager.HandwritingFontFamily, 18, FontStyle.Strikeout Or FontStyle.Bold, GraphicsUnit.Pixel)

        '* Small size font for note-taking, photo text, and coordinates for survivors
        InterfaceManager.HandwritingFontSmall = New Font(InterfaceManager.HandwritingFontFamily, 16, GraphicsUnit.Pixel)
        '* Small Bold font for killed overwrite.
        InterfaceManager.HandwritingFontSmallBold = New Font(InterfaceManager.HandwritingFontFamily, 16, FontStyle.Bold, GraphicsUnit.Pixel)
        '* Large font for survivor names, and creating veyr large notes...
        InterfaceManager.HandwritingFontLarge = New Font(InterfaceManager.HandwritingFontFamily, 28, GraphicsUnit.Pixel)
        '* Bold large font style for slightly larger text in the title screen
        InterfaceManager.HandwritingFontLargeBold = New Font(InterfaceManager.HandwritingFontFamily, 28, FontStyle.Bold, GraphicsUnit.Pixel)
        '* Font for very large notes.
        InterfaceManager.HandwritingFontExtraLarge = New Font(InterfaceManager.HandwritingFontFamily, 90, GraphicsUnit.Pixel)
        '* Font for extra large notes
        InterfaceManager.HandwritingFontExtraLargeNote = New Font(InterfaceManager.HandwritingFontFamily, 70, GraphicsUnit.Pixel)

        '* Load Digital Font
        fontdata = My.Resources.digitnew_ttf
        DigitalFontFamily = LoadFont(fontdata)

        InterfaceManager.DigitalFont = New Font(DigitalFontFamily, 18, GraphicsUnit.Pixel)
        InterfaceManager.DigitalFontBold = New Font(InterfaceManager.DigitalFontFamily, 18, FontStyle.Bold, GraphicsUnit.Pixel)
        InterfaceManager.DigitalFontSmall = New Font(InterfaceManager.DigitalFontFamily, 10, GraphicsUnit.Pixel)

        '* Load typewriter font.
        fontdata = My.Resources.typewriter_ttf
        TypewriterFontFamily = LoadFont(fontdata)

        InterfaceManager.TypewriterFont = New Font(TypewriterFontFamily, 15, GraphicsUnit.Pixel)
        InterfaceManager.TypewriterFontBold = New Font(InterfaceManager.TypewriterFontFamily, 15, FontStyle.Bold, GraphicsUnit.Pixel)

        '* Load first other hand font.

        fontdata = My.Resources.helenahand_ttf
        OtherHandFontFamily = LoadFont(fontdata)

        InterfaceManager.OtherHandFont = New Font(OtherHandFontFamily, 13, GraphicsUnit.Pixel)
        InterfaceManager.OtherHandFontBold = New Font(OtherHandFontFamily, 13, FontStyle.Bold, GraphicsUnit.Pixel)

        '* Create a set of fonts for the other handwriting.
        fontdata = My.Resources.paulson_ttf
        OtherHand2FontFamily = LoadFont(fontdata)

        InterfaceManager.OtherHand2Font = New Font(OtherHand2FontFamily, 13, GraphicsUnit.Pixel)
        InterfaceManager.OtherHand2FontBold = New Font(OtherHand2FontFamily, 13, FontStyle.Bold, GraphicsUnit.Pixel)
        '======================================================
    End Sub

    ''' <summary>
    ''' Tells the window to stop repainting until ResumeDrawing, so a batch of changes to it or its
    ''' children shows up at once rather than one by one.
    ''' </summary>
    Public Shared Sub SuspendDrawing(ByVal parent As Control)
        SendMessage(parent.Handle, WM_SETREDRAW, False, 0)
    End Sub

    ''' <summary>
    ''' Turning redraw back on does not repaint by itself, so the control is invalidated to show
    ''' changes made while drawing was off.
    ''' </summary>
    Public Shared Sub ResumeDrawing(ByVal parent As Control)
        SendMessage(parent.Handle, WM_SETREDRAW, True, 0)
        parent.Invalidate()
    End Sub

    Public Shared Sub PauseGame()
    End Sub

    ''' <summary>
    ''' Greedy word wrap on single spaces: a line break goes in before any word that would push the
    ''' line past limit characters (each word counted with its trailing space). For example, "the
    ''' quick brown fox" with limit 10 gives "the quick" and "brown fox". A word longer than the
    ''' limit sits alone on its line, unbroken.
    ''' </summary>
    Public Shared Function WrapText(ByVal text As String, ByVal limit As Integer) As String

        ' split the text up into words
        Dim paragraphs As String() = New String() {" "}
        Dim words As String()
        Dim sb As Text.StringBuilder

        words = text.Split(paragraphs, StringSplitOptions.None)
        sb = New Text.StringBuilder

        Dim linelength As Integer = 0
        ' loop through the words adding
        ' each word until the limit is reached
        For Each word As String In words
            ' sb.Length > 0 keeps the first word from being pushed onto a new line; the trailing
            ' space is removed before the break so lines do not end in a space.
            If linelength + (word.Length + 1) > limit AndAlso sb.Length > 0 Then
                linelength = 0
                sb.Remove(sb.Length - 1, 1)
                sb.AppendLine()
            End If
            sb.Append(word)
            sb.Append(" ")
            linelength += word.Length + 1
        Next
        ' Removes the final trailing space. Empty text splits into one empty word, so the result
        ' is an empty string.
        sb.Remove(sb.Length - 1, 1)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Rebuilds the token pool from every loaded asset name starting with token_, so each new game
    ''' can use the full set again.
    ''' </summary>
    Public Shared Sub InitialiseSurvivorTokens()
        AvailableSurvivorTokenTextureNames.Clear()
        ' The portraits too are dealt again for each game.
        usedPortraits.Clear()
        For Each key In TextureAssets.Keys
            If key.StartsWith("token_") Then AvailableSurvivorTokenTextureNames.Add(key)
        Next
    End Sub
    Public Shared Sub RemoveTokenTextureFromPool(name As String)
        AvailableSurvivorTokenTextureNames.Remove(name)
    End Sub
    Public Shared Sub ReturnTokenTextureToPool(name As String)
        If AvailableSurvivorTokenTextureNames.Contains(name) = False Then AvailableSurvivorTokenTextureNames.Add(name)
    End Sub
    ''' <summary>
    ''' Picks a random name from the pool, removes it so no other survivor gets it, and returns the
    ''' texture with the name through ByRef. It returns Nothing and leaves name unchanged when the
    ''' pool is empty; ReturnTokenTextureToPool puts a name back.
    ''' </summary>
    Public Shared Function GetAvailableSurvivorToken(ByRef name As String) As DX9Renderer.TexturePlus
        Dim res As DX9Renderer.TexturePlus = Nothing
        If AvailableSurvivorTokenTextureNames.Count > 0 Then
            Dim assetName = AvailableSurvivorTokenTextureNames(RND.Next(0, AvailableSurvivorTokenTextureNames.Count - 1))
            res = TextureAssets(assetName)
            name = assetName
            AvailableSurvivorTokenTextureNames.Remove(assetName)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Handles every CompletedAnimations report on the UI thread. While a view change is in
    ''' progress, the first case matching the idle state and current view ends it and runs that
    ''' view's follow-up work, then StateChangeCompleted is raised. With no change in progress, it
    ''' refreshes the relationship view when idle. It then checks whether a finished game should
    ''' move to the end screen.
    ''' </summary>
    Private Shared Sub AnimationWatcher(animations As Generic.List(Of String))
        If _stateChanging = True Then
            ' Every case requires the animator to be idle, so a report that arrives while
            ' foreground animations run leaves the change open until a later report.
            Select Case True
                Case Animator.IsIdle And GameViewState = GameViewStates.TownMap
                    _stateChanging = False
                    IsSecurityReportMessage = False
                    If PreviousGameViewState = GameViewStates.Relationship Then GameWindow.UpdateSurvivorText()
                Case Animator.IsIdle And GameViewState = GameViewStates.Diary
                    _stateChanging = False
                    DX9Renderer.PurgeRedirectionTextureCache()
                    If PreviousGameViewState = GameViewStates.Dilemma Or PreviousGameViewState = GameViewStates.NewSurvivor Then
                        EventsManager.ResumeSimulation()

                    ElseIf PreviousGameViewState = GameViewStates.VictoryItems Then
                        GameWindow.FinaliseShiftFromVictoryItemScreen()
                    ElseIf PreviousGameViewState = GameViewStates.TownMap Then
                        GameWindow.DoWatchGlow()
                    End If
                Case Animator.IsIdle And GameViewState = GameViewStates.Relationship
                    _stateChanging = False
                    GameWindow.CreateSurvivorRelationshipTexture()
                    GameWindow.UpdateSurvivorText()
                Case Animator.IsIdle And GameViewState = GameViewStates.Dilemma
                    _stateChanging = False
                Case Animator.IsIdle And GameViewState = GameViewStates.Equip
                    _stateChanging = False


                    GameWindow.ResetSupplyViewMousePositions()
                Case Animator.IsIdle And GameViewState = GameViewStates.Message
                    _stateChanging = False
                ' The victory items change ends only on the report that includes
                ' ShiftViewToVictoryItems, not just on any idle report.
                Case Animator.IsIdle And GameViewState = GameViewStates.VictoryItems And animations.Contains("ShiftViewToVictoryItems")
                    _stateChanging = False
                Case Animator.IsIdle And GameViewState = GameViewStates.EndGame
                    _stateChanging = False
                Case Animator.IsIdle And GameViewState = GameViewStates.SystemMenu
                    _stateChanging = False
                Case Animator.IsIdle And GameViewState = GameViewStates.DiaryMessage
                    _stateChanging = False
                Case Animator.IsIdle And GameViewState = GameViewStates.NewSurvivor
                    _stateChanging = False

            End Select
            ' On a backwards return to the town map, the snapshot stored when the map was left
            ' forwards becomes GameView again, so that snapshot must exist by then.
            If _stateChanging = False Then
                Select Case True
                    Case StateChangeDirection = StateChangeDirections.Backwards
                        Select Case GameViewState
                            Case GameViewStates.TownMap
                                GameWindow.GameView = GameViewStateSnapshots.Item(GameViewStates.TownMap)
                        End Select
                End Select
                RaiseEvent StateChangeCompleted(GameViewState, PreviousGameViewState)
            End If
        Else
            ' Outside a view change, an idle Relationship view rebuilds its texture only when one
            ' was scheduled, but refreshes survivor text and flags on every report.
            If Animator.IsIdle = True And GameViewState = GameViewStates.Relationship Then
                If _scheduledRelationshipTextureUpdate Then
                    _scheduledRelationshipTextureUpdate = False
                    GameWindow.CreateSurvivorRelationshipTexture()
                End If
                GameWindow.UpdateSurvivorText()
                GameWindow.FixOverSurvivorFlag()
            End If
        End If

        ' When the game has been won or lost, the diary is showing outside reading mode, and
        ' nothing is animating or simulating, the view moves to EndGame. The ResultsSent flag
        ' makes statistics compile and submit only once, even if this point is reached again.
        If DiaryReadingMode = False AndAlso Animator.IsIdle And GameManager.GameVictoryState <> GameManager.GameVictoryStates.None _
            And GameViewState = GameViewStates.Diary And EventsManager.IsSimulationRunning = False Then
            If DataManager.ResultsSent = False Then
                DataManager.ResultsSent = True
                GameManager.RecordKeeper.CompileGameStatistics()
                SubmitTrackerResults()
            End If

            SetGameViewState(GameViewStates.EndGame)
        End If

        ' Runs on every report, whether or not a change was in progress.
        If GameViewState = GameViewStates.TownMap Or GameViewState = GameViewStates.Relationship Then
            GameWindow.ResetSurvivorPhotoMouseStates()
        End If

    End Sub
    Public Shared Sub ScheduleRelationshipTextureUpdate()
        _scheduledRelationshipTextureUpdate = True
    End Sub

#Region "Drawing Extensions"

    ''' <summary>
    ''' Resets only the current and previous view to Diary; the change flags, snapshots and
    ''' direction are left as they are.
    ''' </summary>
    Public Shared Sub ResetGameViewState()
        _gameViewState = GameViewStates.Diary
        _previousGameViewState = GameViewStates.Diary
    End Sub

    ''' <summary>
    ''' Boolean querying whether the mouse cursor has entered into a viable game state. Returns to whether a game window textbox has possession of the mouse cursor. (Hack Work around)
    ''' </summary>
    ''' <value></value>
    ''' <returns>False if additional measures are necessary to stop mouse events from affecting the game window when the mouse hovers over a game textbox.</returns>
    ''' <remarks></remarks>

    Public Shared ReadOnly Property HasGameTextBoxGotFocus As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Helper for filling the shared context menu: each item keeps its tag for the click handler to
    ''' read, and Clear empties the menu before it is reused.
    ''' </summary>
    Public Class SharedContextMenuConfigurer
        Public Shared Sub AddItem(title As String, tag As Object, handler As EventHandler)
            Dim item As New ToolStripMenuItem(title, Nothing, handler)
            item.Tag = tag
            InterfaceManager.SharedContextMenu.Items.Add(item)
        End Sub
        Public Shared Sub Clear()
            InterfaceManager.SharedContextMenu.Items.Clear()
        End Sub

    End Class
#End Region

#Region "Cleanup Asset Resources"

    ''' <summary>
    ''' Removes the main menu's textures from the store and disposes them, then forces a garbage
    ''' collection. Names not currently loaded are skipped rather than loaded just to be deleted.
    ''' </summary>
    Public Shared Sub CleanUpMainMenuAssets()
        '* Delete main menu resources...
        Dim assetRes = New String() _
            {"main_background1.jpg", "main_background2.jpg", "main_background3.jpg", "main_background4.jpg",
             "clouds.png", "greenlight_off.png", "greenlight_on.png", "gamemodemenu_classic.png", "gamemodemenu_repair.png",
             "gamemodemenu_survive.png", "gamemodemenu_classic_hover.png", "gamemodemenu_repair_hover.png", "gamemodemenu_survive_hover.png",
             "gamemodemenu_startgame.png", "gamemodemenu_returntomenu.png", "mainmenu_startnewgame.png", "mainmenu_continuegame.png",
             "mainmenu_readdiary.png", "mainmenu_customeditor.png", "mainmenu_options.png", "mainmenu_credits.png", "mainmenu_divider.png",
             "mainmenu_gameupdate.png", "mainmenu_exittowindows.png", "logo.png", "rating.png"}

        For Each r In assetRes
            DeleteTextureAsset(r)
        Next
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Uses ContainsKeyNoLoad so deleting never triggers a load. The entry is removed from the
    ''' store first, then disposed only when its texture exists and is not already disposed.
    ''' </summary>
    Public Shared Sub DeleteTextureAsset(key As String)
        If TextureAssets IsNot Nothing AndAlso TextureAssets.ContainsKeyNoLoad(key) Then
            Dim t = TextureAssets(key)
            TextureAssets.Remove(key)
            If t IsNot Nothing AndAlso t.Texture IsNot Nothing AndAlso Not t.Texture.Disposed Then
                ' ForceFullDisposal is set on the texture before its Dispose call.
                t.ForceFullDisposal = True
                t.Dispose()
            End If
        End If
    End Sub

#End Region

End Class
