' Drives a Direct3D 9 device through SlimDX: it creates the device once, queues draw requests into
' parallel lists, and replays them either to the screen or into a new texture. A frame starts with
' StartDrawing, which replaces the queues with empty lists. DrawToGraphics, PaintToGraphics,
' WriteToGraphics and DrawWidgetToGraphics then each append one entry. One of the two EndDrawing
' overloads reads the queues by index and then frees textures queued for disposal. Shared flags
' coordinate the game loop with rendering: suspension, redirecting screen frames into textures,
' and KillingRenderer, which CleanUp sets so later calls return early. TexturePlus wraps the
' textures made here, records their bounds and registers them in LoadedTextures so CleanUp can
' release them, while Drawable pairs a GDI+ Graphics with the texture or bitmap behind it.
Imports System.IO
Imports SlimDX
Imports SlimDX.Direct3D9

Partial Public Class DX9Renderer

#Region "Declarations"
    ''' <summary>
    ''' The single device shared by every method; CanRender and most entry points test it, and
    ''' Initialise creates it only while it is Nothing.
    ''' </summary>
    Private Shared m_Device As Direct3D9.Device
    Private Shared m_Direct3D As Direct3D9.Direct3D
    ''' <summary>
    ''' Kept after device creation; Initialise sets this and m_Direct3D to Nothing when no depth
    ''' format passes the checks.
    ''' </summary>
    Private Shared m_PresentParameters As Direct3D9.PresentParameters
    ''' <summary>
    ''' Only set when Initialise receives no window handle; CleanUp disposes it together with the
    ''' device.
    ''' </summary>
    Private Shared m_DummyRenderWindow As Form

    ''' <summary>
    ''' True for any adapter whose vendor is not Intel; it selects hardware vertex processing at
    ''' creation and the render-target-plus-copy path in the screen EndDrawing.
    ''' </summary>
    Private Shared UseAlternateRenderingPath As Boolean

    ''' <summary>
    ''' Solid white 1024x1024 texture that the sprite crops and tints to draw each queued
    ''' PaintToGraphics rectangle.
    ''' </summary>
    Private Shared rectTexture As TexturePlus
    ''' <summary>
    ''' Render target 0 as it was at device creation, the back buffer; the screen EndDrawing draws
    ''' into it or copies into it, because off-screen rendering rebinds target 0 to other surfaces.
    ''' </summary>
    Private Shared BackBufferSurface As Direct3D9.Surface

    ''' <summary>
    ''' Window that Present draws into, set by SetPresentHandle or, when Initialise gets no window,
    ''' to the dummy form.
    ''' </summary>
    Private Shared PresentHandle As IntPtr

    ''' <summary>
    ''' Set only when D2DRenderer.Initialise returns without throwing.
    ''' </summary>
    Private Shared UseDirect2D As Boolean

    ''' <summary>
    ''' Each TexturePlus built with a texture adds itself here and removes itself on its first
    ''' Dispose; TexturePlus locks on the list itself while changing it.
    ''' </summary>
    Private Shared LoadedTextures As New List(Of TexturePlus)


    ''' <summary>
    ''' Chooses the effect for the off-screen EndDrawing: None draws plainly, Test uses the shader
    ''' from CompileTestShader, and the rest are looked up in ShaderCache, which
    ''' InitialiseDrawingEngine fills.
    ''' </summary>
    Public Enum ShaderEffect
        None
        Grayscale
        Polaroid
        Sepia
        Glow
        Blur
        Outline
        Redtint
        Test
        Recolour
        Smudge
    End Enum

#End Region

#Region "Initialisation"

    ' Presumably IntPtr is a handle to the window we will be presenting...
    Public Shared Sub SetPresentHandle(targetHWND As IntPtr)
        ' Needed whenever Initialise was given a real window handle, because Initialise only sets
        ' PresentHandle itself for the dummy window.
        PresentHandle = targetHWND
    End Sub

    ' The name is kind of misleading as it actually just gives you a definitive answer on whether or not the device exists
    ' (not whether or not you can necessarily render with it)
    Public Shared ReadOnly Property CanRender As Boolean
        Get
            If m_Device Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True while either EndDrawing overload is between setting and clearing its flag; the screen
    ''' overload sets RenderingScene only when it actually draws, not when suspended or redirecting.
    ''' </summary>
    Public Shared ReadOnly Property IsRendering As Boolean
        Get
            ' Yes indeed we're rendering. The game loop cares.
            If RenderingScene Or RenderingTexture Then Return True

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Asks swap chain 0 whether the display is in vertical blank; without a device it reports
    ''' False instead of calling into Direct3D.
    ''' </summary>
    Public Shared Function InVBlank() As Boolean
        If m_Device Is Nothing Then Return False

        Return m_Device.GetRasterStatus(0).InVBlank
    End Function

    ''' <summary>
    ''' Creates the device once; later calls find m_Device set and return True without touching it.
    ''' Any exception, including the one raised on purpose when no depth format fits, shows a
    ''' message ending with the text in vstring, runs CleanUp, asks the application to exit and
    ''' returns False.
    ''' </summary>
    Public Shared Function Initialise(Optional hWnd As IntPtr = Nothing, Optional enableD2D As Boolean = False) As Boolean
        ' Holds the detail appended to the error message; each stage sets it before it can fail,
        ' so the message names the last stage reached.
        Dim vstring As String = ""

        ' Direct2D setup is optional: a failure is swallowed, UseDirect2D stays False and Direct3D
        ' setup carries on.
        If enableD2D Then
            Try
                D2DRenderer.Initialise()
                UseDirect2D = enableD2D
            Catch ex As Exception
            End Try
        End If

        Try
            If m_Device Is Nothing Then
                m_Direct3D = New Direct3D9.Direct3D()
                m_PresentParameters = New PresentParameters()

                ' Create a dummy window if a HWND is not specified
                If hWnd = Nothing Then
                    ' A hidden form supplies the window handle and also becomes the present
                    ' target, so SetPresentHandle is not needed in this case. The test above
                    ' compares against IntPtr.Zero.
                    m_DummyRenderWindow = New Form()
                    hWnd = m_DummyRenderWindow.Handle
                    PresentHandle = hWnd
                End If

                ' The back buffer is fixed at 1024x768 and windowed; the screen EndDrawing's
                ' render surfaces use the same size.
                With m_PresentParameters
                    .BackBufferCount = 1
                    .BackBufferWidth = 1024
                    .BackBufferHeight = 768
                    .DeviceWindowHandle = hWnd
                    .Windowed = True
                    .SwapEffect = SwapEffect.Discard
                    .PresentFlags = PresentFlags.DiscardDepthStencil
                    .PresentationInterval = PresentInterval.Default
                    .AutoDepthStencilFormat = Format.D32

                    ' Depth formats are tried from widest to narrowest, D32 then D24X8 then D16,
                    ' keeping the first that the hardware adapter accepts with this back buffer
                    ' format.
                    If Not m_Direct3D.CheckDeviceFormat(0, DeviceType.Hardware, .BackBufferFormat, Usage.DepthStencil,
                                                                           ResourceType.Surface, .AutoDepthStencilFormat) Then
                        .AutoDepthStencilFormat = Format.D24X8

                        If Not m_Direct3D.CheckDeviceFormat(0, DeviceType.Hardware, .BackBufferFormat, Usage.DepthStencil,
                                                                           ResourceType.Surface, .AutoDepthStencilFormat) Then
                            .AutoDepthStencilFormat = Format.D16

                            ' If the 16-bit depth buffer isn't supported, the system doesn't really even support HW-accelerated 3D
                            If Not m_Direct3D.CheckDeviceFormat(0, DeviceType.Hardware, .BackBufferFormat, Usage.DepthStencil,
                                                                     ResourceType.Surface, .AutoDepthStencilFormat) Then
                                m_Direct3D = Nothing
                                m_PresentParameters = Nothing

                                vstring = "Could not find a compatible depth stencil format. This usually means your device is not capable of 3D hardware acceleration."
                                ' Raises a generic runtime error so control jumps to the Catch
                                ' below, which shows vstring to the user.
                                Error 0
                            End If
                        End If
                    End If
                End With

                ' Initialise SlimDX DirectX 9 here
                If m_Device Is Nothing Then

                    ' Set before creation so any throw from here on reports the device as the
                    ' failing stage.
                    vstring = "Device could not be initialised."

                    ' Note the use of the hardware multithreaded flag too, allowing our subsystems (input polling,
                    ' HTTP connections, savegame writing, content loading, etc) to take advantage of the second
                    ' (third/fourth?) core to make any improvements on the responsiveness of the game.

                    Dim vendor As Vendors = m_Direct3D.Adapters(0).Details.VendorId
                    Dim controlflags As CreateFlags = CreateFlags.SoftwareVertexProcessing
                    Select Case vendor
                        Case Vendors.Intel
                            UseAlternateRenderingPath = False
                        Case Else
                            UseAlternateRenderingPath = True
                            controlflags = CreateFlags.HardwareVertexProcessing
                    End Select

                    ' Added for every vendor so the device may be called from more than one
                    ' thread.
                    controlflags = controlflags Or CreateFlags.Multithreaded

                    Dim UsePerfHUD As Boolean = False

                    If UsePerfHUD Then
                        Dim adapter = 0

                        For adapterScan As Integer = 0 To m_Direct3D.AdapterCount - 1
                            If m_Direct3D.Adapters(adapterScan).Details.Description.Contains("PerfHUD") Then
                                adapter = adapterScan
                                Exit For
                            End If
                        Next adapterScan

                        m_Device = New Direct3D9.Device(m_Direct3D, adapter, DeviceType.Reference, hWnd, controlflags, New PresentParameters() {m_PresentParameters})
                    Else

                        ' Adapter 0 as a hardware device, with the single present-parameters block
                        ' built above.
                        m_Device = New Direct3D9.Device(m_Direct3D, 0, DeviceType.Hardware, hWnd, controlflags, New PresentParameters() {m_PresentParameters})
                    End If

                    ' Builds rectTexture: a white bitmap cleared with GDI+ is turned into a stream
                    ' in the current BitmapConversionMode and loaded as DXT5, and the sprite later
                    ' multiplies it by each rectangle's colour.
                    Using img As New Bitmap(1024, 1024, Imaging.PixelFormat.Format32bppPArgb)
                        Using g As Graphics = Graphics.FromImage(img)
                            g.Clear(Color.White)
                        End Using

                        Using ms As MemoryStream = GDIPlusImageToStream(img)
                            rectTexture = New TexturePlus(ms, Format.Dxt5, Pool.Default, Usage.None)
                        End Using
                    End Using

                    ' Captured now, while the back buffer is still render target 0, so it can be
                    ' rebound after off-screen rendering has changed the target.
                    BackBufferSurface = m_Device.GetRenderTarget(0)
                End If
            End If

            Return True
        Catch ex As Exception
            MsgBox("An error occurred while initialising Direct3D 9." & Environment.NewLine & Environment.NewLine &
                   "If you have a DirectX 9-compatible video card, make sure you have the latest drivers and DirectX 9.0c runtime installed: http://www.microsoft.com/en-us/download/details.aspx?id=35." & vbCrLf & vbCrLf & vstring,
                   MsgBoxStyle.Critical, "Zafehouse: Diaries")
            ' CleanUp runs before exit so surfaces, textures and any partly built Direct3D objects
            ' are released; it stops early if the device was never created.
            CleanUp()
            Application.Exit()
            Return False
        End Try
    End Function

#End Region

#Region "Bitmap To Texture Conversion"

    ''' <summary>
    ''' Converts through GDIPlusImageToStream, so the current BitmapConversionMode decides whether
    ''' BMP or PNG is the intermediate. The result is loaded DXT5-compressed into the default pool,
    ''' and the stream is disposed once the texture is built.
    ''' </summary>
    Public Shared Function BitmapToTexture(bmp As Bitmap) As TexturePlus
        Using root As MemoryStream = GDIPlusImageToStream(bmp)
            Return New TexturePlus(root, Format.Dxt5, Pool.Default, Usage.None)
        End Using
    End Function

    ''' <summary>
    ''' Performance is the member with value 0, so it is the mode until something assigns
    ''' BitmapConversionMode.
    ''' </summary>
    Public Enum BitmapConversionModes
        Performance
        Quality
    End Enum

    Public Shared Property BitmapConversionMode As BitmapConversionModes

    ''' <summary>
    ''' Encodes the bitmap into a new MemoryStream that the caller owns and rewinds it, because the
    ''' texture loaders read from the current position. Performance writes BMP; Quality writes PNG.
    ''' </summary>
    Public Shared Function GDIPlusImageToStream(img As Bitmap) As IO.Stream
        Dim ms As New IO.MemoryStream()

        Select Case BitmapConversionMode
            Case BitmapConversionModes.Performance
                img.Save(ms, Drawing.Imaging.ImageFormat.Bmp)
            Case BitmapConversionModes.Quality
                img.Save(ms, Drawing.Imaging.ImageFormat.Png)
        End Select

        ms.Position = 0

        Return ms
    End Function

#End Region

#Region "Shader Support"

    ''' <summary>
    ''' Created on the first unsuspended, unredirected screen EndDrawing and reused for every later
    ''' frame; CleanUp disposes them.
    ''' </summary>
    Private Shared renderSurface As Surface
    Private Shared renderSprite As Sprite
    ''' <summary>
    ''' System-memory copy of renderSurface, used only on the alternate path, because
    ''' GetRenderTargetData copies a render target into system memory.
    ''' </summary>
    Private Shared systemRenderSurface As Surface

    ''' <summary>
    ''' Held apart from ShaderCache so compiling a test shader never replaces a loaded effect;
    ''' CompileTestShader swaps it.
    ''' </summary>
    Private Shared TestShader As Effect
    Private Shared ShaderCache As New Dictionary(Of ShaderEffect, Effect)
    ''' <summary>
    ''' Handles created by name once in InitialiseDrawingEngine and reused by every SetValue in the
    ''' off-screen EndDrawing.
    ''' </summary>
    Private Shared ShaderParameters As New Dictionary(Of String, EffectHandle)
    Private Shared RecolourValue As Vector3

    ''' <summary>
    ''' Loads each listed shader file whose name matches a ShaderEffect. The name is reduced by
    ''' removing ".fx" and "shaders/" and lowering its case, so "shaders/Blur.fx" becomes "blur" and
    ''' fills ShaderEffect.Blur, and names that match no case are ignored. Dictionary.Add throws on
    ''' a repeated key, so this runs once per device, and two files reducing to one name stop it.
    ''' </summary>
    Public Shared Sub InitialiseDrawingEngine()
        If Not CanRender Then Exit Sub

        Dim SLName As String
        For Each Item As String In DataManager.GetShaderList
            SLName = Item.Replace(".fx", "").Replace("shaders/", "").ToLower

            Select Case SLName

                Case "grayscale"
                    ShaderCache.Add(ShaderEffect.Grayscale, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "polaroid"
                    ShaderCache.Add(ShaderEffect.Polaroid, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "sepia"
                    ShaderCache.Add(ShaderEffect.Sepia, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "glow"
                    ShaderCache.Add(ShaderEffect.Glow, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "blur"
                    ShaderCache.Add(ShaderEffect.Blur, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "outline"
                    ShaderCache.Add(ShaderEffect.Outline, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "redtint"
                    ShaderCache.Add(ShaderEffect.Redtint, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "recolour"
                    ShaderCache.Add(ShaderEffect.Recolour, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
                Case "smudge"
                    ShaderCache.Add(ShaderEffect.Smudge, SlimDX.Direct3D9.Effect.FromString(m_Device, DataManager.GetString(Item), Direct3D9.ShaderFlags.None))
            End Select
        Next

        ' Pre-cache some handles so these variables aren't being constantly searched for
        ShaderParameters.Add("opacity", New Direct3D9.EffectHandle("opacity"))
        ' These names must match the parameters declared in the effect files, since the off-screen
        ' EndDrawing sets every effect through these handles.
        ShaderParameters.Add("pixelSize", New Direct3D9.EffectHandle("pixelSize"))
        ShaderParameters.Add("colorValue", New Direct3D9.EffectHandle("colorValue"))
    End Sub

    ''' <summary>
    ''' Returns an empty string on success or the compiler's exception message on failure. The old
    ''' TestShader is disposed only after the new one compiles, so a failed edit keeps the last
    ''' working test shader.
    ''' </summary>
    Public Shared Function CompileTestShader(data As String) As String
        Dim errm As String = ""

        Try
            Dim compiled As Direct3D9.Effect = SlimDX.Direct3D9.Effect.FromString(m_Device, data, Direct3D9.ShaderFlags.None)

            If Not compiled Is Nothing Then
                If Not TestShader Is Nothing Then TestShader.Dispose()
                TestShader = compiled
            End If

        Catch ex As Exception
            errm = ex.Message
        End Try

        Return errm
    End Function

    ''' <summary>
    ''' Replaces an effect already in ShaderCache: the new source is compiled first, and only on
    ''' success is the old effect removed, disposed and replaced. If effectName was never loaded,
    ''' the lookup throws, so the Catch disposes the new effect, shows the message and returns
    ''' False.
    ''' </summary>
    Public Shared Function CompileShader(effectName As ShaderEffect, data As String) As Boolean
        Dim currentEffect As Direct3D9.Effect = Nothing
        Try
            currentEffect = SlimDX.Direct3D9.Effect.FromString(m_Device, data, Direct3D9.ShaderFlags.None)
            If Not currentEffect Is Nothing Then
                Dim effectIndex As Direct3D9.Effect = ShaderCache(effectName)
                ShaderCache.Remove(effectName)
                effectIndex.Dispose()
                ShaderCache.Add(effectName, currentEffect)
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            If Not currentEffect Is Nothing Then currentEffect.Dispose()
            MsgBox(e.Message)
            Return False
        End Try
    End Function
#End Region

#Region "Off-Screen Rendering"

    ''' <summary>
    ''' When True, the off-screen EndDrawing calls ResumeRendering after each texture;
    ''' SuspendRendering(True) clears it so only an explicit ResumeRendering ends that suspension.
    ''' </summary>
    Private Shared _autoRenderingResume As Boolean
    Private Shared _renderingSuspended As Boolean
    ''' <summary>
    ''' Set around the screen pass; WaitForRenderingToFinish spins on it.
    ''' </summary>
    Private Shared RenderingScene As Boolean
    Private Shared RenderingTexture As Boolean
    ''' <summary>
    ''' While set, the screen EndDrawing composes each frame into a texture in RedirectionTextures
    ''' instead of presenting it.
    ''' </summary>
    Private Shared RedirectingEndDrawing As Boolean
    Private Shared RedirectionTextures As New List(Of TexturePlus)

    ' Standard function for starting to draw a texture. Usually called while the device is busy rendering the previous frame.
    ' This function begins preparations to display the next frame.
    Public Shared Sub StartDrawing(Optional waitForRenderer As Boolean = False)
        If KillingRenderer Then Exit Sub

        ' Suspends first so no new screen pass starts, then waits out any pass already running
        ' before the queues are replaced.
        If waitForRenderer Then
            SuspendRendering()
            WaitForRenderingToFinish()
        End If

        ' New lists rather than Clear, so a list obtained earlier through DrawCoordinates keeps
        ' the previous frame's entries while these start empty. All fourteen are replaced together
        ' because the passes index them in parallel.
        cachedTextures = New List(Of TexturePlus)
        cachedsrcRect = New List(Of Rectangle)
        cacheddstPoint = New List(Of Point)
        cachedRotation = New List(Of Single)
        cachedText = New List(Of String)
        cachedTextRectangle = New List(Of Rectangle)
        cachedFont = New List(Of Drawing.Font)
        cachedFontSize = New List(Of Integer)
        cachedAlpha = New List(Of Integer)
        cachedScaling = New List(Of Single)
        cachedRectangle = New List(Of Rectangle)
        cachedColour = New List(Of Color)
        cachedWidget = New List(Of Widget)
        cachedCentre = New List(Of Point)
    End Sub

    Public Shared ReadOnly Property IsTestShaderValid As Boolean
        Get
            Return Not TestShader Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' VB's "/" divides in floating point, so Color (255, 128, 0) becomes about (1, 0.502, 0).
    ''' </summary>
    Public Shared Function GDIColourToVector3(c As Color) As Vector3
        Return New Vector3(c.R / 255, c.G / 255, c.B / 255)
    End Function

    ''' <summary>
    ''' Encodes as PNG into a SlimDX DataStream that the caller must dispose.
    ''' </summary>
    Public Shared Function SaveTextureToStream(sourceTexture As TexturePlus) As IO.Stream
        Dim ms As DataStream = Texture.ToStream(sourceTexture.Texture, ImageFileFormat.Png)
        Return ms
    End Function

    ' It is suggested that this function be tucked away in its own thread to keep it
    ' from stalling the main thread while the SlimDX buffer copies texture data.
    ' Returns the composed texture.
    Public Shared Function EndDrawing(srcRect As Rectangle, Optional shader As ShaderEffect = ShaderEffect.None, Optional pass As Integer = 0) As TexturePlus
        ' Replays the queued entries into a new texture of srcRect's size, shifted by srcRect's
        ' top-left corner, with an optional effect pass. Once CleanUp has started it returns
        ' Nothing without drawing. The queues are left as they are, so the same batch can be drawn
        ' again.
        If KillingRenderer Then Return Nothing
        RenderingTexture = True

        Dim stexture As Texture = Nothing
        Dim targetSurface As Surface = Nothing

        ' Alternate rendering path seems to be a mess under Intel and is faster under Radeon let's see if using a render target is still faster in this mode
        If GameManager.GameOptions.AlternateRenderingMode Then
            ' Alternate mode draws to a lockable render-target surface and later reads it back
            ' through a stream into a texture; otherwise the texture itself is the render target
            ' and its level 0 is drawn directly.
            targetSurface = Surface.CreateRenderTarget(m_Device, srcRect.Width, srcRect.Height, Format.A8R8G8B8, MultisampleType.None, 0, True)
        Else
            stexture = New Texture(m_Device, srcRect.Width, srcRect.Height, 1, Usage.RenderTarget, Format.A8R8G8B8, Pool.Default)

            targetSurface = stexture.GetSurfaceLevel(0)
        End If

        m_Device.SetRenderTarget(0, targetSurface)

        Dim sprite As New Sprite(m_Device)
        Dim effect As SlimDX.Direct3D9.Effect = Nothing
        Dim passCount As Integer = 1

        ' Begin returns the effect's pass count, and only the pass named by the pass argument
        ' runs. An effect that is Nothing, such as Test before any test shader compiled, falls
        ' back to plain drawing.
        If shader <> ShaderEffect.None Then
            If shader = ShaderEffect.Test Then
                effect = TestShader
            Else
                effect = ShaderCache(shader)
            End If
            If Not effect Is Nothing Then
                passCount = effect.Begin(FX.None)
            Else
                shader = ShaderEffect.None
            End If
        End If

        ' Every queued position is shifted by this, so an entry at (110, 60) with srcRect at (100,
        ' 50) lands at (10, 10) in the texture.
        Dim basePoint As New Vector2(srcRect.X, srcRect.Y)

        ' Infill
        m_Device.ColorFill(targetSurface, Color.Black)
        m_Device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.FromArgb(0, 0, 0, 0), 1, 0)
        m_Device.BeginScene()

        If Not effect Is Nothing Then
            ' DoNotSaveState stops the sprite from saving and restoring device state around the
            ' effect's pass.
            sprite.Begin(SpriteFlags.AlphaBlend Or SpriteFlags.DoNotSaveState)
            effect.BeginPass(pass)
        Else
            sprite.Begin(SpriteFlags.AlphaBlend)
        End If

        ' Let's make this more efficient
        m_Device.SetRenderState(RenderState.SeparateAlphaBlendEnable, True)
        ' Set after sprite.Begin so they override the sprite's blend state for alpha only: alpha
        ' is added, One plus One. Over the cleared alpha of 0, a texel of alpha 0.5 leaves 0.5,
        ' and two overlapping texels of 0.5 leave 1.0, so the texture's alpha accumulates the
        ' coverage of all layers.
        m_Device.SetRenderState(RenderState.SourceBlendAlpha, Blend.One)
        m_Device.SetRenderState(RenderState.DestinationBlendAlpha, Blend.One)

        Dim cleanupfonts As New List(Of Direct3D9.Font)

        ' Tracks whether the sprite is inside Begin/End; it starts True because Begin was called
        ' above.
        Dim added As Boolean = True

        For onlyPass As Integer = 1 To 1
            ' Each index is one queued entry, and the first filled slot, checked as texture, then
            ' rectangle, then text, decides its kind. Widget entries are skipped here, as are
            ' textures that are Nothing or already disposed.
            For i As Integer = 0 To cachedTextures.Count - 1
                If Not cachedTextures(i) Is Nothing AndAlso Not cachedTextures(i).Texture Is Nothing AndAlso Not cachedTextures(i).Texture.Disposed Then

                    If added = False Then sprite.Begin(SpriteFlags.AlphaBlend) : added = True

                    ' Draw the previous texture

                    Dim spriteCentre As New Vector2(cachedTextures(i).Width / 2, cachedTextures(i).Height / 2)

                    ' A custom centre of (0, 0) equals Nothing and so counts as no custom centre.
                    ' Without one, the rotation centre is half the texture size times the scale:
                    ' 64x32 at scale 2 gives (64, 32).
                    If cachedCentre(i) <> Nothing Then
                        spriteCentre.X = cachedCentre(i).X
                        spriteCentre.Y = cachedCentre(i).Y
                    Else
                        spriteCentre.X = spriteCentre.X * cachedScaling(i)
                        spriteCentre.Y = spriteCentre.Y * cachedScaling(i)
                    End If

                    ' Scales about the origin, rotates by the stored radians about spriteCentre,
                    ' then moves to the shifted destination.
                    sprite.Transform = Matrix.Transformation2D(Nothing, 0, New Vector2(cachedScaling(i), cachedScaling(i)), spriteCentre, cachedRotation(i), New Vector2(cacheddstPoint(i).X - basePoint.X, cacheddstPoint(i).Y - basePoint.Y))

                    If Not effect Is Nothing Then
                        ' Opacity is the entry's alpha over 255, so 128 gives about 0.502.
                        ' CommitChanges pushes values changed inside an active pass to the device.
                        effect.SetValue(ShaderParameters("opacity"), New Single() {cachedAlpha(i) / 255})
                        If shader = ShaderEffect.Blur Then
                            ' One texel in texture coordinates; "/" is floating point here, so a
                            ' 256x128 texture gives about (0.0039, 0.0078).
                            effect.SetValue(ShaderParameters("pixelSize"), New Vector2() {New Vector2(1 / cachedTextures(i).Width, 1 / cachedTextures(i).Height)})
                        End If

                        If shader = ShaderEffect.Recolour Then
                            effect.SetValue(ShaderParameters("colorValue"), New Vector3() {RecolourValue})
                        End If

                        effect.CommitChanges()
                    End If

                    ' The white tint carrying the entry's alpha lets the sprite fade the texture
                    ' even when no effect is active.
                    sprite.Draw(cachedTextures(i).Texture, cachedsrcRect(i), Nothing, Nothing, Color.FromArgb(cachedAlpha(i), 255, 255, 255))

                ElseIf cachedRectangle(i) <> Nothing Then
                    Dim RecPosition As New Vector3(0, 0, 0)
                    Dim RecVector As New Vector3(cachedRectangle(i).X - basePoint.X, cachedRectangle(i).Y - basePoint.Y, 0)
                    ' Rectangles ignore rotation and scale, so the transform is reset to identity.
                    sprite.Transform = Matrix.Identity

                    ' The white texture is cropped to the rectangle's size, capped at
                    ' rectTexture's 1024x1024, so a 1500x20 rectangle draws 1024x20; the tint
                    ' supplies both colour and alpha.
                    Dim RecRect As New Rectangle(0, 0, Math.Min(cachedRectangle(i).Width, rectTexture.Width), Math.Min(cachedRectangle(i).Height, rectTexture.Height))

                    If Not effect Is Nothing Then
                        effect.SetValue(ShaderParameters("opacity"), New Single() {cachedAlpha(i) / 255})
                        effect.CommitChanges()
                    End If

                    sprite.Draw(rectTexture.Texture, RecRect, RecPosition, RecVector, cachedColour(i))


                ElseIf cachedText(i) <> Nothing Then
                    If added = False Then sprite.Begin(SpriteFlags.AlphaBlend) : added = True
                    ' A new font per text entry, built from the GDI+ font's name and the queued
                    ' size; text is never rotated or scaled.
                    Dim writefont As New Direct3D9.Font(m_Device, cachedFontSize(i), 0, FontWeight.Normal, 0, False, CharacterSet.Default, Precision.Default, FontQuality.Default, PitchAndFamily.DontCare, cachedFont(i).Name)

                    sprite.Transform = Matrix.Identity

                    Try
                        ' A drawing failure is swallowed so one bad string does not end the pass;
                        ' the font is still collected for disposal.
                        writefont.DrawString(sprite, cachedText(i), cachedTextRectangle(i), DrawTextFormat.Top Or DrawTextFormat.WordBreak, cachedColour(i))
                    Catch ex As Exception
                    End Try

                    cleanupfonts.Add(writefont)

                End If
            Next
        Next

        For Each fn As SlimDX.Direct3D9.Font In cleanupfonts
            fn.Dispose()
        Next
        cleanupfonts.Clear()

        If added Then sprite.End() : added = False

        If Not effect Is Nothing Then
            effect.EndPass()
            effect.[End]()
        End If

        m_Device.EndScene()

        sprite.Dispose()

        ' In alternate mode the drawn surface is read back as a BMP stream and loaded into a new
        ' dynamic texture of srcRect's size, which becomes the returned texture.
        If GameManager.GameOptions.AlternateRenderingMode Then
            Using rootmspos As Stream = Surface.ToStream(targetSurface, ImageFileFormat.Bmp)
                stexture = SlimDX.Direct3D9.Texture.FromStream(m_Device, rootmspos, srcRect.Width, srcRect.Height, 1,
                                                               Direct3D9.Usage.Dynamic, Format.A8R8G8B8, Pool.Default, Filter.None, Filter.None, 0)
            End Using

        End If

        ' Releases only the surface reference; on the non-alternate path the texture that owns it
        ' is kept and returned.
        targetSurface.Dispose()

        ' Frees the textures handed to QueueTextureDisposal now that this pass has drawn.
        DisposeOfOldTextures()

        ' Ends a suspension begun by StartDrawing(True) or SuspendRendering() unless auto-resume
        ' was disabled.
        If _autoRenderingResume Then ResumeRendering()

        RenderingTexture = False
        ' The result takes srcRect as its bounds and so registers in LoadedTextures; the caller
        ' owns it.
        Return New TexturePlus(stexture, srcRect)
    End Function

    Public Shared ReadOnly Property IsRenderingSuspend As Boolean
        Get
            Return _renderingSuspended
        End Get
    End Property

    ' Freeze rendering so we can stream resources into the manager
    Public Shared Sub SuspendRendering(Optional disableAutoResume As Boolean = False)
        ' A second call while suspended changes nothing, so the auto-resume choice of the first
        ' call stands.
        If _renderingSuspended Then Exit Sub
        _autoRenderingResume = Not disableAutoResume
        _renderingSuspended = True
    End Sub
    ' Pause main thread until the renderer has finished up.
    Public Shared Sub WaitForRenderingToFinish()
        ' Busy-waits with no sleep until the screen EndDrawing clears RenderingScene; it returns
        ' at once when no screen pass is running.
        Do Until RenderingScene = False : Loop
    End Sub

    Public Shared Sub ResumeRendering()
        ' Also re-arms auto-resume, so afterwards every off-screen EndDrawing calls this again,
        ' rewriting the same values.
        _renderingSuspended = False
        _autoRenderingResume = True
    End Sub
#End Region

#Region "Screen Rendering"

    ''' <summary>
    ''' Textures handed to QueueTextureDisposal, freed by DisposeOfOldTextures at the end of the
    ''' next EndDrawing.
    ''' </summary>
    Private Shared OldTextures As New List(Of TexturePlus)
    Private Shared OldD3DTextures As New List(Of Texture)

    ''' <summary>
    ''' Stays on until DisableEndDrawingRedirection; each screen EndDrawing meanwhile adds one
    ''' texture to RedirectionTextures.
    ''' </summary>
    Public Shared Sub EnableEndDrawingRedirection()
        RedirectingEndDrawing = True
    End Sub

    ''' <summary>
    ''' Stops redirection and returns the most recently added texture not yet disposed, or Nothing
    ''' if there is none. With MarkForPurge left True it stays in the list and
    ''' PurgeRedirectionTextureCache will dispose it; with False it is taken out and the caller owns
    ''' it.
    ''' </summary>
    Public Shared Function DisableEndDrawingRedirection(Optional MarkForPurge As Boolean = True) As TexturePlus
        RedirectingEndDrawing = False

        Dim selectedtexture As TexturePlus = Nothing

        ' Walks a copy because items are removed inside the loop.
        For Each tp As TexturePlus In RedirectionTextures.ToArray
            If tp.Texture.Disposed Then RedirectionTextures.Remove(tp)
        Next

        If RedirectionTextures.Count > 0 Then
            selectedtexture = RedirectionTextures(RedirectionTextures.Count - 1)
        End If

        If Not MarkForPurge Then RedirectionTextures.Remove(selectedtexture)

        Return selectedtexture
    End Function

    ''' <summary>
    ''' Disposes each redirected texture still live, including any returned by
    ''' DisableEndDrawingRedirection(True), and empties the list.
    ''' </summary>
    Public Shared Sub PurgeRedirectionTextureCache()
        For Each tp As TexturePlus In RedirectionTextures.ToArray
            If Not tp.Texture.Disposed Then tp.Dispose()
        Next
        RedirectionTextures.Clear()
    End Sub

    ' Presents the composed scene from the last render away buffer to the screen.
    Public Shared Sub EndDrawing(g As Graphics, srcRect As Rectangle, dstRect As Rectangle)
        ' After CleanUp starts, this returns before touching the device or the widget draw order.
        If KillingRenderer Then Exit Sub

        If RedirectingEndDrawing Then
            ' The frame is composed off screen with no effect; nothing is presented and
            ' RenderingScene is not set.
            RedirectionTextures.Add(EndDrawing(srcRect))
        Else
            ' While suspended nothing is drawn, but textures queued for disposal are still freed
            ' below.
            If Not _renderingSuspended Then

                RenderingScene = True

                ' Both surfaces are 1024x768 like the back buffer and are created once; the True
                ' argument makes the render target lockable.
                If renderSurface Is Nothing Then
                    If UseAlternateRenderingPath Then
                        renderSurface = Surface.CreateRenderTarget(m_Device, 1024, 768, Format.A8R8G8B8, MultisampleType.None, 0, True)

                        systemRenderSurface = Surface.CreateOffscreenPlain(m_Device, 1024, 768, Format.A8R8G8B8, Pool.SystemMemory)

                        ' Luckily Direct3D is far more rational here than Microsoft's "other" API.
                        ' We can either BeginScene directly to the backbuffer OR we can create a new render target
                        ' to dump the renderer into then BIT BLIT it native into a buffer then to the back buffer so we can Present.

                        ' Direct2D does not bloody allow us to do that...
                    Else
                        renderSurface = Surface.CreateRenderTarget(m_Device, 1024, 768, Format.A8R8G8B8, MultisampleType.None, 0, True)
                    End If

                End If

                ' Set the render target as the back buffer, or on the alternate path the surface
                ' that is copied to it
                m_Device.SetRenderTarget(0, If(UseAlternateRenderingPath, renderSurface, BackBufferSurface))

                ' Create a new sprite class instance
                Dim winDraw As New Sprite(m_Device)

                ' The off-screen EndDrawing leaves its own surface bound, so the target is
                ' rebound just above before clearing.
                m_Device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.FromArgb(0, 0, 0, 0), 1, 0)
                ' Begin the scene...
                m_Device.BeginScene()

                ' Draw here
                winDraw.Begin(SpriteFlags.AlphaBlend)

                Dim cleanupfonts As New List(Of Direct3D9.Font)

                ' Starts True because winDraw.Begin was called above; a widget ends the sprite and
                ' sets it False, and the next sprite entry begins it again.
                Dim added As Boolean = True
                ' The device context of renderSurface and a GDI+ Graphics over it, held only
                ' across a run of consecutive widget entries; both are released before sprite
                ' drawing resumes and after the loop.
                Dim GraphicsLayer As IntPtr = CType(Nothing, IntPtr)
                Dim DrawContext As Graphics = Nothing
                ' The transform right after Begin, restored for rectangles and text so an earlier
                ' texture's rotation and scale do not carry over.
                Dim spriteMover As Matrix = winDraw.Transform

                For i As Integer = 0 To cachedTextures.Count - 1

                    ' Widget entries are checked first here, unlike the off-screen pass, which
                    ' skips them.
                    If Not cachedWidget(i) Is Nothing Then
                        If added = True Then winDraw.End() : added = False
                        ' The context is taken once per run of widgets, so three widgets in a row
                        ' share one GetDC.
                        If GraphicsLayer = CType(Nothing, IntPtr) Then GraphicsLayer = renderSurface.GetDC : DrawContext = Graphics.FromHdc(GraphicsLayer)

                        cachedWidget(i).Draw(DrawContext, False)
                    ElseIf Not cachedTextures(i) Is Nothing AndAlso Not cachedTextures(i).Texture Is Nothing AndAlso Not cachedTextures(i).Texture.Disposed Then
                        ' Draw the previous texture
                        If GraphicsLayer <> CType(Nothing, IntPtr) Then DrawContext.Dispose() : DrawContext = Nothing : renderSurface.ReleaseDC(GraphicsLayer) : GraphicsLayer = CType(Nothing, IntPtr)
                        If added = False Then winDraw.Begin(SpriteFlags.AlphaBlend) : added = True

                        Dim spriteCentre As New Vector2(cachedTextures(i).Width / 2, cachedTextures(i).Height / 2)

                        If cachedCentre(i) <> Nothing Then
                            spriteCentre.X = cachedCentre(i).X
                            spriteCentre.Y = cachedCentre(i).Y
                        Else
                            spriteCentre.X = spriteCentre.X * cachedScaling(i)
                            spriteCentre.Y = spriteCentre.Y * cachedScaling(i)
                        End If

                        ' Same transform as the off-screen pass, but in unshifted screen
                        ' coordinates.
                        winDraw.Transform = Matrix.Transformation2D(Nothing, 0, New Vector2(cachedScaling(i), cachedScaling(i)), spriteCentre, cachedRotation(i), New Vector2(cacheddstPoint(i).X, cacheddstPoint(i).Y))

                        winDraw.Draw(cachedTextures(i).Texture, cachedsrcRect(i), Nothing, Nothing, Color.FromArgb(cachedAlpha(i), 255, 255, 255))

                    ElseIf cachedRectangle(i) <> Nothing Then
                        If GraphicsLayer <> CType(Nothing, IntPtr) Then DrawContext.Dispose() : DrawContext = Nothing : renderSurface.ReleaseDC(GraphicsLayer) : GraphicsLayer = CType(Nothing, IntPtr)
                        If added = False Then winDraw.Begin(SpriteFlags.AlphaBlend) : added = True

                        winDraw.Transform = spriteMover

                        Dim RecPosition As New Vector3(0, 0, 0)
                        Dim RecVector As New Vector3(cachedRectangle(i).X, cachedRectangle(i).Y, 0)

                        Dim RecRect As New Rectangle(0, 0, Math.Min(cachedRectangle(i).Width, rectTexture.Width), Math.Min(cachedRectangle(i).Height, rectTexture.Height))

                        winDraw.Draw(rectTexture.Texture, RecRect, RecPosition, RecVector, cachedColour(i))
                    ElseIf cachedText(i) <> Nothing Then
                        If GraphicsLayer <> CType(Nothing, IntPtr) Then DrawContext.Dispose() : DrawContext = Nothing : renderSurface.ReleaseDC(GraphicsLayer) : GraphicsLayer = CType(Nothing, IntPtr)
                        If added = False Then winDraw.Begin(SpriteFlags.AlphaBlend) : added = True
                        Dim writefont As New Direct3D9.Font(m_Device, cachedFontSize(i), 0, FontWeight.Normal, 0, False, CharacterSet.Default, Precision.Default, FontQuality.Default, PitchAndFamily.DontCare, cachedFont(i).Name)

                        winDraw.Transform = spriteMover

                        Try
                            writefont.DrawString(winDraw, cachedText(i), cachedTextRectangle(i), DrawTextFormat.Top Or DrawTextFormat.WordBreak, cachedColour(i))
                        Catch ex As Exception
                        End Try

                        cleanupfonts.Add(writefont)

                    End If
                Next

                For Each fn As SlimDX.Direct3D9.Font In cleanupfonts
                    fn.Dispose()
                Next
                cleanupfonts.Clear()

                ' Releases a context still held when the queue ended on widgets, then flushes the
                ' sprite.
                If GraphicsLayer <> CType(Nothing, IntPtr) Then DrawContext.Dispose() : DrawContext = Nothing : renderSurface.ReleaseDC(GraphicsLayer) : GraphicsLayer = CType(Nothing, IntPtr)
                If added Then winDraw.End() : added = False

                ' End the scene. We're done here and can present.
                m_Device.EndScene()

                winDraw.Dispose()

                ' Present the current scene to the screen.

                If UseAlternateRenderingPath Then
                    If systemRenderSurface Is Nothing Then Stop
                    ' Alternate path: the finished render target is copied to system memory, then
                    ' its dstRect region is uploaded into the back buffer, since the back buffer
                    ' was not the target.
                    m_Device.GetRenderTargetData(renderSurface, systemRenderSurface)
                    m_Device.UpdateSurface(systemRenderSurface, dstRect, BackBufferSurface, dstRect)
                End If

                ' Presents srcRect of the back buffer into dstRect of the window in PresentHandle,
                ' stretching if the sizes differ.
                m_Device.Present(srcRect, dstRect, PresentHandle)
            End If

            DisposeOfOldTextures()
            RenderingScene = False
        End If

        ' Reached for redirected, suspended and normal frames alike.
        WidgetManager.ResetDrawOrder()
    End Sub
#End Region

    ''' <summary>
    ''' Deletes any file already at the path, then writes the texture as PNG whatever the file
    ''' name's extension.
    ''' </summary>
    Public Shared Sub TextureToFile(t As TexturePlus, fileName As String)
        If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
        SlimDX.Direct3D9.Texture.ToFile(t.Texture, fileName, ImageFileFormat.Png)
    End Sub

    ''' <summary>
    ''' Once True it stays True; StartDrawing, both EndDrawing overloads and the text, texture and
    ''' rectangle queueing methods check it and return early.
    ''' </summary>
    Private Shared KillingRenderer As Boolean
    Public Shared Sub CleanUp()
        ' Set first so no frame or queue call proceeds while resources are released.
        KillingRenderer = True
        If Not renderSurface Is Nothing Then renderSurface.Dispose()
        If Not systemRenderSurface Is Nothing Then systemRenderSurface.Dispose()

        ' Walks a copy because Dispose removes each texture from LoadedTextures; ForceFullDisposal
        ' frees even textures that carry an asset name.
        For Each val As TexturePlus In LoadedTextures.ToArray
            If val.Texture.Disposed = False Then
                val.ForceFullDisposal = True
                val.Dispose()
            End If
        Next
        LoadedTextures.Clear()

        ' Without a device none of the objects below were created, so nothing more needs
        ' releasing.
        If m_Device Is Nothing Then Exit Sub

        ' Release the device object and the direct3d object
        m_Device.Dispose()
        m_Direct3D.Dispose()
        If Not m_DummyRenderWindow Is Nothing Then m_DummyRenderWindow.Dispose()

        For Each dfx As SlimDX.Direct3D9.Effect In ShaderCache.Values
            dfx.Dispose()
        Next

        For Each dhu As SlimDX.Direct3D9.EffectHandle In ShaderParameters.Values
            dhu.Dispose()
        Next

        ' rectTexture is also in LoadedTextures and was disposed by the loop above; a second
        ' Dispose returns through its disposedValue check.
        If Not rectTexture Is Nothing Then rectTexture.Dispose()

    End Sub

#Region "Filling the Graphics Cache"

    ''' <summary>
    ''' Fourteen parallel lists, one slot per queued draw. Every queueing method adds exactly one
    ''' item to each, with Nothing in slots its kind does not use, so index i names the same entry
    ''' in all of them. They are Nothing until the first StartDrawing, so queueing before it throws.
    ''' </summary>
    Private Shared cachedTextures As List(Of TexturePlus)
    Private Shared cachedsrcRect As List(Of Rectangle)
    Private Shared cacheddstPoint As List(Of Point)
    Private Shared cachedRotation As List(Of Single)
    Private Shared cachedText As List(Of String)
    Private Shared cachedFont As List(Of Drawing.Font)
    Private Shared cachedTextRectangle As List(Of Rectangle)
    Private Shared cachedFontSize As List(Of Integer)

    Private Shared cachedAlpha As List(Of Integer)
    Private Shared cachedScaling As List(Of Single)
    Private Shared cachedRectangle As List(Of Rectangle)
    Private Shared cachedColour As List(Of Color)
    Private Shared cachedWidget As List(Of Widget)
    Private Shared cachedCentre As List(Of Point)

    ''' <summary>
    ''' The destination points queued since StartDrawing, one per queued draw.
    ''' </summary>
    Public Shared ReadOnly Property DrawCoordinates As List(Of Point)
        Get
            Return cacheddstPoint
        End Get
    End Property

    ' Copies text onto the graphics layer to be rendered by markFinishedDrawing().
    Public Shared Sub WriteToGraphics(text As String, textfont As Drawing.Font, textrect As Rectangle, fontsize As Integer, colour As Color)
        If KillingRenderer Then Exit Sub

        ' The text slot marks a text entry; the pass uses textrect, fontsize, colour and the
        ' font's name, while position, alpha and scale are placeholders.
        cachedText.Add(text)
        cachedFont.Add(textfont)
        cachedTextRectangle.Add(textrect)
        cachedFontSize.Add(fontsize)
        cachedRotation.Add(0)
        cachedsrcRect.Add(Nothing)
        cacheddstPoint.Add(Nothing)
        cachedTextures.Add(Nothing)
        cachedAlpha.Add(Nothing)
        cachedScaling.Add(Nothing)
        cachedRectangle.Add(Nothing)
        cachedColour.Add(colour)
        cachedWidget.Add(Nothing)
        cachedCentre.Add(Nothing)
    End Sub

    ' Copies an image (as in, one of our TexturePlus classes) onto the graphics layer to rendered by markFinishedDrawing().
    Public Shared Sub DrawToGraphics(image As TexturePlus, srcRect As Rectangle, Optional dstPoint As Point = Nothing, Optional rotation As Single = 0, Optional alpha As Integer = 255, Optional scaling As Single = 1, Optional customCentrePoint As Point = Nothing)
        If KillingRenderer Then Exit Sub

        ' A texture entry: rotation is stored in radians for Matrix.Transformation2D, and alpha
        ' goes through HelperFunctions.Clamp with 255 and 0 before it becomes the tint's alpha.
        cachedTextures.Add(image)
        cachedsrcRect.Add(srcRect)
        ' An omitted dstPoint is (0, 0); a customCentrePoint of (0, 0) is treated by both passes
        ' as no custom centre.
        cacheddstPoint.Add(dstPoint)
        cachedRotation.Add(HelperFunctions.DegreeToRadians(rotation))
        cachedAlpha.Add(HelperFunctions.Clamp(alpha, 255, 0))
        cachedScaling.Add(scaling)

        cachedText.Add(Nothing)
        cachedFont.Add(Nothing)
        cachedFontSize.Add(Nothing)
        cachedTextRectangle.Add(Nothing)
        cachedRectangle.Add(Nothing)
        cachedColour.Add(Nothing)
        cachedWidget.Add(Nothing)
        cachedCentre.Add(customCentrePoint)

    End Sub

    ''' <summary>
    ''' Queues a solid rectangle with alpha as a 0-to-1 fraction folded into the colour: 0.5 gives
    ''' 255 * 0.5 = 127.5, which VB's conversion to Integer rounds to 128. A fraction outside 0 to 1
    ''' gives a value that Color.FromArgb rejects with an exception.
    ''' </summary>
    Public Shared Sub PaintToGraphics(paintRect As Rectangle, paintColour As Color, Optional alpha As Single = 1)
        If KillingRenderer Then Exit Sub

        cachedTextures.Add(Nothing)
        cachedsrcRect.Add(Nothing)
        cacheddstPoint.Add(Nothing)
        cachedRotation.Add(0)
        cachedAlpha.Add(Nothing)
        cachedScaling.Add(Nothing)

        cachedText.Add(Nothing)
        cachedFont.Add(Nothing)
        cachedFontSize.Add(Nothing)
        cachedTextRectangle.Add(Nothing)
        ' A rectangle at (0, 0) with zero size equals Nothing, and both passes then skip the
        ' entry.
        cachedRectangle.Add(paintRect)
        paintColour = Color.FromArgb(255 * alpha, paintColour)
        cachedColour.Add(paintColour)
        cachedWidget.Add(Nothing)
        cachedCentre.Add(Nothing)
    End Sub

    ''' <summary>
    ''' Widgets are drawn only by the screen pass, through GDI+ on renderSurface; the off-screen
    ''' EndDrawing ignores these entries.
    ''' </summary>
    Public Shared Sub DrawWidgetToGraphics(w As Widget)
        cachedText.Add(Nothing)
        cachedFont.Add(Nothing)
        cachedTextRectangle.Add(Nothing)
        cachedFontSize.Add(Nothing)
        cachedRotation.Add(Nothing)
        cachedsrcRect.Add(Nothing)
        cacheddstPoint.Add(Nothing)
        cachedTextures.Add(Nothing)
        cachedAlpha.Add(Nothing)
        cachedScaling.Add(Nothing)
        cachedRectangle.Add(Nothing)
        cachedColour.Add(Nothing)
        cachedWidget.Add(w)
        cachedCentre.Add(Nothing)
    End Sub
#End Region

#Region "DX9 Graphics Drawable Translations"
    ''' <summary>
    ''' Maps each Graphics handed out by CreateDrawableDX9Graphic to its backing objects until
    ''' FinaliseDrawableDX9Graphic removes it.
    ''' </summary>
    Public Shared Drawables As New Dictionary(Of Graphics, Drawable)

    Public Shared Function CreateDrawableDX9Graphic(width As Integer, height As Integer) As Graphics
        Return CreateDrawableDX9Graphic(New Size(width, height))
    End Function

    ''' <summary>
    ''' Returns a GDI+ Graphics to paint on, backed either by a system-memory texture through its
    ''' level-0 device context or, when DrawableUsesGDIPlusImage is set, by a premultiplied-alpha
    ''' bitmap. The option must not change before FinaliseDrawableDX9Graphic, which branches on it
    ''' again.
    ''' </summary>
    Public Shared Function CreateDrawableDX9Graphic(dimensions As Size) As Graphics
        Dim gr As New Drawable()

        If Not GameManager.GameOptions.DrawableUsesGDIPlusImage Then
            gr.Texture = New Texture(m_Device, dimensions.Width, dimensions.Height, 1, Usage.None, Format.A8R8G8B8, Pool.SystemMemory)
            gr.Surface = gr.Texture.GetSurfaceLevel(0)
            gr.Size = dimensions
            gr.HDC = gr.Surface.GetDC()
            gr.Graphics = Graphics.FromHdc(gr.HDC)

            Drawables.Add(gr.Graphics, gr)
        Else
            gr.Size = dimensions
            gr.Image = New Bitmap(dimensions.Width, dimensions.Height, Imaging.PixelFormat.Format32bppPArgb)
            gr.Graphics = Graphics.FromImage(gr.Image)
            Drawables.Add(gr.Graphics, gr)
        End If

        Return gr.Graphics
    End Function

    ''' <summary>
    ''' Turns a Graphics from CreateDrawableDX9Graphic into a TexturePlus and ends its use; a
    ''' Graphics not in Drawables yields Nothing. The Graphics is disposed before its device context
    ''' is released.
    ''' </summary>
    Public Shared Function FinaliseDrawableDX9Graphic(g As Graphics) As TexturePlus
        If Drawables.ContainsKey(g) Then
            Dim gr As Drawable = Drawables(g)
            Drawables.Remove(g)
            gr.Graphics.Dispose()

            If Not GameManager.GameOptions.DrawableUsesGDIPlusImage Then
                gr.Surface.ReleaseDC(gr.HDC)
                gr.Surface.Dispose()
                ' UpdateTexture copies from the system-memory texture into this default-pool one;
                ' the source is queued and freed at the end of the next EndDrawing.
                Dim d3dt As Texture = New Texture(m_Device, gr.Size.Width, gr.Size.Height, 1, Usage.Dynamic, Format.A8R8G8B8, Pool.Default)

                m_Device.UpdateTexture(gr.Texture, d3dt)
                QueueTextureDisposal(gr.Texture)

                Return New TexturePlus(d3dt, New Rectangle(0, 0, gr.Size.Width, gr.Size.Height))
            Else
                Dim zp As TexturePlus = Nothing

                ' BMP is used here for speed, and the mode is then set to Quality whatever it was
                ' before, so later conversions write PNG.
                BitmapConversionMode = BitmapConversionModes.Performance

                Using ms As MemoryStream = GDIPlusImageToStream(gr.Image)
                    zp = New TexturePlus(ms, Format.A8R8G8B8, Pool.Default, Usage.Dynamic)
                End Using

                BitmapConversionMode = BitmapConversionModes.Quality

                gr.Image.Dispose()
                Return zp
            End If
        End If

        Return Nothing
    End Function

    Public Shared Function GetHandleForDrawableDX9Graphic(g As Graphics) As IntPtr
        If Drawables.ContainsKey(g) Then
            ' Only the texture-backed mode sets HDC, so a bitmap-backed Graphics returns
            ' IntPtr.Zero just as an unknown one does.
            Return Drawables(g).HDC
        Else
            Return CType(Nothing, IntPtr)
        End If
    End Function
#End Region

#Region "Memory recycling"
    ''' <summary>
    ''' Bookkeeping for one drawable: the texture-backed mode uses Surface, HDC and Texture, the
    ''' bitmap mode uses Image, and both set Graphics and Size.
    ''' </summary>
    Public Class Drawable
        Public Property Surface As Surface
        Public Property HDC As IntPtr
        Public Property Graphics As Graphics
        Public Property Texture As Texture
        Public Property Image As Image
        Public Property Size As Size

        Public Sub New()

        End Sub

        Public Sub New(s As Surface, h As IntPtr, g As Graphics, t As Texture, sz As Size, Optional image As Image = Nothing)
            With Me
                .Surface = s
                .HDC = h
                .Graphics = g
                .Texture = t
                .Size = sz
                .Image = image
            End With
        End Sub
    End Class

    Partial Public Class TexturePlus
        Implements IDisposable
        ''' <summary>
        ''' Width and Height read from here; each constructor with arguments fills it from the
        ''' bounds.
        ''' </summary>
        Private _info As ImageInformation
        Private _size As Size
        Private _textureData As Texture


        Private _bounds As Rectangle = New Rectangle
        Private _center As Point = New Point

        ''' <summary>
        ''' Serialises the full image through DataManager, unlike ToXML, which stores only the asset
        ''' name.
        ''' </summary>
        Public Function ToGlobal() As String
            Return DataManager.TextureToPNGXML(Me)
        End Function

        Public Shared Function FromGlobal(state As String)
            Return DataManager.TextureFromPNGXML(state)
        End Function

        ''' <summary>
        ''' Serialise to asset name if possible.
        ''' </summary>
        Public Function ToXML() As String
            ' Empty for textures not taken from the asset list, which FromXML then cannot resolve.
            Return AssetName
        End Function

        ''' <summary>
        ''' Retrieve asset name from string.
        ''' </summary>
        Public Function FromXML(state As String) As TexturePlus
            If state IsNot Nothing AndAlso InterfaceManager.TextureAssets.ContainsKey(state) Then
                Return InterfaceManager.TextureAssets(state)
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Textures that can be rebuilt from a name of any kind store nothing extra; only nameless
        ''' ones have their image added to the current saved game under ImageName.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            If AssetName.Length > 0 OrElse BaseCompositeAssetName.Length > 0 OrElse CustomAssetName.Length > 0 Then Return

            saver.Save("ImageName", DataManager.CurrentSavedGame.AddImage(Me))
        End Sub

        ''' <summary>
        ''' Replaces loader.GameObject, trying in order: a known asset name, a polaroid rebuilt from
        ''' the base composite asset, an image saved under ImageName, a polaroid rebuilt from a
        ''' known custom asset, and finally PNG XML read from the Texture field.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of DX9Renderer.TexturePlus))
            Dim ImageName As String = loader.Load(Of String)("ImageName")

            If loader.GameObject.AssetName.Length > 0 AndAlso InterfaceManager.TextureAssets.ContainsKey(loader.GameObject.AssetName) Then
                loader.GameObject = InterfaceManager.TextureAssets(loader.GameObject.AssetName)
            ElseIf loader.GameObject.BaseCompositeAssetName.Length > 0 Then
                ' Compute polaroid-ed asset.
                loader.GameObject = InterfaceManager.CreatePhotoTexture(InterfaceManager.TextureAssets(loader.GameObject.BaseCompositeAssetName), "", ShaderEffect.Polaroid, Nothing, 255, Nothing, 0)
            ElseIf ImageName IsNot Nothing Then
                loader.GameObject = DataManager.SavedGame.Assets(ImageName)
            ElseIf loader.GameObject.CustomAssetName.Length > 0 AndAlso CustomContentManager.CustomAssets.ContainsKey(loader.GameObject.CustomAssetName) Then
                loader.GameObject = InterfaceManager.CreatePhotoTexture(CustomContentManager.CustomAssets(loader.GameObject.CustomAssetName).Texture, "", ShaderEffect.Polaroid, Nothing, 255, Nothing, 0)
            Else
                loader.GameObject = DataManager.TextureFromPNGXML(loader.Load(Of String)("Texture"))
            End If
        End Sub
        ''' <summary>
        ''' Rounds the value to the nearest power of 2 away from 0.
        ''' Returns the same value if the integer is already a power of 2 (other than 1).
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Public Shared Function NextPowerOf2(ByVal value As Integer) As Integer
            ' Copies the highest set bit of value - 1 into every lower bit, then adds 1. For 5: 4
            ' is 100, filled to 111, plus 1 gives 8. For 8: 7 is already 111, giving 8 again. For
            ' 1: 0 stays 0, giving 1. Convert.ToUInt32 throws for negative values.
            Dim v As UInteger = Convert.ToUInt32(value)
            v -= 1UI ' Without this, the function will always round up, and return double the value after an exact power of 2
            v = v Or (v >> 1)
            v = v Or (v >> 2)
            v = v Or (v >> 4)
            v = v Or (v >> 8)
            v = v Or (v >> 16)
            v += 1
            Return Convert.ToInt32(v)
        End Function

        Public ReadOnly Property Texture As Texture
            Get
                Return _textureData
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return _info.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return _info.Height
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return _size
            End Get
        End Property

        Public ReadOnly Property GetCenterPoint As Point
            Get
                Return _center
            End Get
        End Property

        Public ReadOnly Property GetBounds As Rectangle
            Get
                Return _bounds
            End Get
        End Property

        ''' <summary>
        ''' Encodes the texture in the given format, decodes it with GDI+, and copies it into a new
        ''' Bitmap that outlives the streams disposed here; the caller owns it.
        ''' </summary>
        Public Function ToGDIPlusBitmap(Optional imageFormat As SlimDX.Direct3D9.ImageFileFormat = ImageFileFormat.Png) As Bitmap
            Using root As DataStream = Texture.ToStream(_textureData, imageFormat)
                Using img As Image = Image.FromStream(root)
                    Return New Bitmap(img)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Leaves the texture Nothing and does not register in LoadedTextures.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads the image in the stream, from its position on, as a texture of the image's own size.
        ''' </summary>
        Public Sub New(source As Stream, format As Format, pool As Pool, usage As Usage)
            Dim info As ImageInformation
            ' Width and height 0 let the loader take the size from the image; info receives those
            ' dimensions, which become the bounds.
            _textureData = SlimDX.Direct3D9.Texture.FromStream(m_Device, source, 0, 0, 1, usage, format, pool, Filter.None, Filter.None, 0, info)
            SetBounds(New Rectangle(0, 0, info.Width, info.Height))
        End Sub

        ''' <summary>
        ''' Wraps a texture already made, such as a render result, whose drawn area is bounds.
        ''' </summary>
        Public Sub New(texture As Texture, bounds As Rectangle)
            _textureData = texture
            SetBounds(bounds)
        End Sub

        ''' <summary>
        ''' Sets the size from the bounds and lists the texture in LoadedTextures, which CleanUp frees.
        ''' </summary>
        Private Sub SetBounds(bounds As Rectangle)
            _bounds = bounds
            _size = bounds.Size
            ' Integer division halves the size: bounds of 65x33 give a centre of (32, 16).
            _center = New Point(bounds.Width \ 2, bounds.Height \ 2)
            _info.Width = bounds.Width
            _info.Height = bounds.Height
            ' Locked on the list itself, as Dispose does when removing.
            SyncLock LoadedTextures
                LoadedTextures.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Set by CleanUp so Dispose frees the Direct3D texture even when AssetName is not empty.
        ''' </summary>
        Public ForceFullDisposal As Boolean = False

#Region " IDisposable Support "
        ' Detect redundant calls.
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    ' Dispose of completely destroyed textures.
                    ' We can only dispose of the texture if this isn't
                    ' pulled out of the central asset list, as any attempts
                    ' to free the texture from there without also removing the asset
                    ' name will result in a system in which an object cannot be freed
                    ' and restored to memory again because of that internal reference.

                    If (AssetName.Length = 0 Or ForceFullDisposal) AndAlso Not _textureData Is Nothing AndAlso Not _textureData.Disposed Then
                        ' DirectX textures do not automatically dispose when garbage-collected
                        ' so here we will forcefully remove it when we are no longer using it.
                        _textureData.Dispose()
                    End If


                    ' Runs on every first Dispose, including for asset textures whose Direct3D
                    ' texture is kept alive.
                    SyncLock LoadedTextures
                        LoadedTextures.Remove(Me)
                    End SyncLock
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Core.Save marks these four names for the save system; SaveState and LoadState decide
        ''' from them how the image itself is rebuilt.
        ''' </summary>
        <Core.Save>
        Public Property AssetName As String = ""

        <Core.Save>
        Public Property CustomAssetName As String = ""

        <Core.Save>
        Public Property BaseCompositeAssetName As String = ""

        <Core.Save>
        Public Property Tag As String = ""

    End Class

#End Region

#Region "Old Texture Removal"

    ''' <summary>
    ''' Called at the end of both EndDrawing overloads, so textures queued during a frame are freed
    ''' once that frame's pass finishes rather than when they are queued. Each list is locked while
    ''' it is emptied.
    ''' </summary>
    Private Shared Sub DisposeOfOldTextures()
        SyncLock OldTextures
            If OldTextures.Count > 0 Then
                For Each tp As TexturePlus In OldTextures
                    tp.Dispose()
                Next
                OldTextures.Clear()
            End If
        End SyncLock
        SyncLock OldD3DTextures
            If OldD3DTextures.Count > 0 Then
                For Each tex As Texture In OldD3DTextures
                    tex.Dispose()
                Next

                OldD3DTextures.Clear()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Queuing the same texture twice is ignored, so it is disposed once.
    ''' </summary>
    Public Shared Sub QueueTextureDisposal(t As TexturePlus)
        SyncLock OldTextures
            If Not OldTextures.Contains(t) Then OldTextures.Add(t)
        End SyncLock
    End Sub

    Public Shared Sub QueueTextureDisposal(t As Texture)
        SyncLock OldD3DTextures
            If Not OldD3DTextures.Contains(t) Then OldD3DTextures.Add(t)
        End SyncLock
    End Sub

#End Region

#Region "Shot Taking"
    Private Shared WithEvents ScreenshotWorker As New System.ComponentModel.BackgroundWorker
    Private Shared Sub ScreenshotWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles ScreenshotWorker.DoWork
        ' Nothing happens.
        ' This should never be edited.
    End Sub

    Private Shared Sub ScreenshotWorker_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ScreenshotWorker.RunWorkerCompleted
        DebugManager.AddDebugRenderText("Screenshot """ & e.Result & """ saved.")
    End Sub

    ''' <summary>
    ''' Captures the game through InterfaceManager.GenerateGameSnapshot and writes it as PNG under
    ''' the user data folder; returns without capturing while the worker is busy.
    ''' </summary>
    Public Shared Sub TakePNGScreenshot(sourceControl As Control)
        If ScreenshotWorker.IsBusy Then
            Exit Sub
        End If
        If Not IO.Directory.Exists(DataManager.GameUserDataPath & "\Screenshots") Then IO.Directory.CreateDirectory(DataManager.GameUserDataPath & "\Screenshots")
        Dim shotimage As TexturePlus
        shotimage = InterfaceManager.GenerateGameSnapshot()
        Dim shotindex As Integer = 0
        Dim scfn As String = ""

        ' Finds the first unused name counting up from 0000: with screenshot_0000.png and
        ' screenshot_0001.png present, the shot becomes screenshot_0002.png. The format pads to
        ' four digits, so index 10000 gives five.
        Do
            scfn = "screenshot_" & shotindex.ToString("0000") & ".png"
            If Not IO.File.Exists(DataManager.GameUserDataPath & "\Screenshots\" & scfn) Then Exit Do
            shotindex += 1
        Loop
        SlimDX.Direct3D9.Texture.ToFile(shotimage.Texture, DataManager.GameUserDataPath & "\Screenshots\" & scfn, ImageFileFormat.Png)
        shotimage.Dispose()
        DebugManager.AddDebugRenderText("Screenshot """ & scfn & """ saved.")

    End Sub

    ''' <summary>
    ''' Same capture and naming as TakePNGScreenshot with a .jpg name, but the texture is converted
    ''' through PNG into a GDI+ bitmap and saved by GDI+ at JPEG quality 90.
    ''' </summary>
    Public Shared Sub TakeScreenshot(sourceControl As Control)

        If ScreenshotWorker.IsBusy Then
            Exit Sub
        End If
        If Not IO.Directory.Exists(DataManager.GameUserDataPath & "\Screenshots") Then IO.Directory.CreateDirectory(DataManager.GameUserDataPath & "\Screenshots")
        Dim shotimage As TexturePlus

        ' Save the JPEG.
        shotimage = InterfaceManager.GenerateGameSnapshot()

        Dim shotindex As Integer = 0
        Dim scfn As String = ""
        Do
            scfn = "screenshot_" & shotindex.ToString("0000") & ".jpg"
            If Not IO.File.Exists(DataManager.GameUserDataPath & "\Screenshots\" & scfn) Then Exit Do
            shotindex += 1
        Loop
        Dim snapshotImage As System.Drawing.Image = shotimage.ToGDIPlusBitmap(ImageFileFormat.Png)
        Dim jpegCodec As System.Drawing.Imaging.ImageCodecInfo
        Dim partA As System.Drawing.Imaging.Encoder
        Dim partB As System.Drawing.Imaging.EncoderParameter
        Dim partC As System.Drawing.Imaging.EncoderParameters

        jpegCodec = GetEncoder(Drawing.Imaging.ImageFormat.Jpeg)
        partA = System.Drawing.Imaging.Encoder.Quality
        partC = New System.Drawing.Imaging.EncoderParameters(1)
        ' The quality is passed as a Long, the type this encoder parameter takes.
        partB = New System.Drawing.Imaging.EncoderParameter(partA, 90L)
        partC.Param(0) = partB
        snapshotImage.Save(DataManager.GameUserDataPath & "\Screenshots\" & scfn, jpegCodec, partC)
        snapshotImage.Dispose()

        shotimage.Dispose()
        DebugManager.AddDebugRenderText("Screenshot """ & scfn & """ saved.")

    End Sub

    ''' <summary>
    ''' Returns the codec whose format GUID matches, or Nothing when none does.
    ''' </summary>
    Private Shared Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo
        Dim codecs() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()
        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing
    End Function
#End Region

#Region "Simplistic In-Memory Texture Copy"
    ' This is a stupid implementation and it is necessary to disable the selective removal
    ' of shared textures if this is actually used.
    ' It should only be used for debugging purposes.
    Public Shared Function SlowCopyTextureNative(sourceTexture As TexturePlus) As TexturePlus
        Dim spTexture As TexturePlus = Nothing

        ' Round-trips through a BMP stream, so the copy shares no texture with the source; this
        ' copy is DXT5 in the managed pool.
        Using ms As DataStream = Texture.ToStream(sourceTexture.Texture, ImageFileFormat.Bmp)
            spTexture = New TexturePlus(ms, Format.Dxt5, Pool.Managed, Usage.None)
        End Using

        Return spTexture
    End Function

    Public Shared Function SlowCopyTexture(sourceTexture As TexturePlus) As TexturePlus
        Dim spTexture As TexturePlus = Nothing

        ' Same round trip, kept uncompressed as A8R8G8B8 in the default pool; the copy has no
        ' asset name, so its Dispose frees its texture.
        Using ms As DataStream = Texture.ToStream(sourceTexture.Texture, ImageFileFormat.Bmp)
            spTexture = New TexturePlus(ms, Format.A8R8G8B8, Pool.Default, Usage.None)
        End Using

        Return spTexture
    End Function
#End Region

    ''' <summary>
    ''' Disposes only a live texture: Nothing, a wrapper without a texture, or an already disposed
    ''' texture are left alone. Asset-named textures keep their Direct3D texture unless
    ''' ForceFullDisposal is set.
    ''' </summary>
    Public Shared Sub DisposeOfTexture(texturePlus As TexturePlus)
        If Not texturePlus Is Nothing AndAlso Not texturePlus.Texture Is Nothing AndAlso Not texturePlus.Texture.Disposed Then

            texturePlus.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Compared against adapter 0's vendor ID in Initialise, where only Intel is treated apart.
    ''' </summary>
    Private Enum Vendors
        Intel = &H8086
        ATI = &H1002
        NVIDIA = &H10DE
    End Enum
End Class
