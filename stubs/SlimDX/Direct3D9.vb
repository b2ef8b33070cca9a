' Stand-in for SlimDX, the DirectX 9 wrapper, which cannot be had here: textures and
' surfaces are GDI+ bitmaps (32bpp ARGB), a sprite draws a texture's bitmap onto the
' current render target with its transform and colour tint, fonts draw with GDI+, and
' Present paints the back buffer into the window. Effects compile and change nothing.
' Only the members the game calls, plus the loaders its texture wrapper needs.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports System.Windows.Forms

Namespace SlimDX.Direct3D9

#Region "Enumerations"

    Public Enum Format
        Unknown = 0
        A8R8G8B8 = 21
        X8R8G8B8 = 22
        D32 = 71
        D24X8 = 77
        D16 = 80
        Dxt5 = &H35545844
    End Enum

    Public Enum Pool
        [Default] = 0
        Managed = 1
        SystemMemory = 2
        Scratch = 3
    End Enum

    <Flags>
    Public Enum Usage
        None = 0
        RenderTarget = 1
        DepthStencil = 2
        Dynamic = &H200
    End Enum

    Public Enum DeviceType
        Hardware = 1
        Reference = 2
        Software = 3
    End Enum

    Public Enum ResourceType
        Surface = 1
        Volume = 2
        Texture = 3
    End Enum

    <Flags>
    Public Enum CreateFlags
        None = 0
        FpuPreserve = &H2
        Multithreaded = &H4
        PureDevice = &H10
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum

    Public Enum MultisampleType
        None = 0
    End Enum

    Public Enum SwapEffect
        Discard = 1
        Flip = 2
        Copy = 3
    End Enum

    <Flags>
    Public Enum PresentFlags
        None = 0
        DiscardDepthStencil = 2
    End Enum

    Public Enum PresentInterval
        [Default] = 0
        One = 1
        Immediate = &H80000000
    End Enum

    <Flags>
    Public Enum ClearFlags
        None = 0
        Target = 1
        ZBuffer = 2
        Stencil = 4
    End Enum

    <Flags>
    Public Enum SpriteFlags
        None = 0
        DoNotSaveState = 1
        AlphaBlend = &H10
    End Enum

    Public Enum RenderState
        SeparateAlphaBlendEnable = 206
        SourceBlendAlpha = 207
        DestinationBlendAlpha = 208
    End Enum

    Public Enum Blend
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    <Flags>
    Public Enum FX
        None = 0
    End Enum

    <Flags>
    Public Enum ShaderFlags
        None = 0
    End Enum

    Public Enum Filter
        None = 1
        Point = 2
        Linear = 3
    End Enum

    Public Enum ImageFileFormat
        Bmp = 0
        Jpg = 1
        Tga = 2
        Png = 3
        Dds = 4
        Dib = 6
    End Enum

    Public Enum FontWeight
        Normal = 400
        Bold = 700
    End Enum

    Public Enum CharacterSet
        [Default] = 1
    End Enum

    Public Enum Precision
        [Default] = 0
    End Enum

    Public Enum FontQuality
        [Default] = 0
    End Enum

    Public Enum PitchAndFamily
        DontCare = 0
    End Enum

    <Flags>
    Public Enum DrawTextFormat
        Top = 0
        Left = 0
        Center = 1
        Right = 2
        VerticalCenter = 4
        Bottom = 8
        WordBreak = &H10
        SingleLine = &H20
        NoClip = &H100
    End Enum

#End Region

#Region "Adapters and device"

    ''' <summary>One stand-in adapter that accepts every format.</summary>
    Public Class Direct3D
        Inherits ComObject

        ''' <summary>
        ''' There is a single adapter, numbered 0, whatever the machine has.
        ''' </summary>
        Private ReadOnly _adapters As New List(Of AdapterInformation) From {New AdapterInformation(0)}

        Public ReadOnly Property AdapterCount As Integer
            Get
                Return _adapters.Count
            End Get
        End Property

        Public ReadOnly Property Adapters As List(Of AdapterInformation)
            Get
                Return _adapters
            End Get
        End Property

        ''' <summary>
        ''' This always answers True here, whereas Direct3D checks the adapter and answers False for
        ''' combinations it does not support.
        ''' </summary>
        Public Function CheckDeviceFormat(adapter As Integer, deviceType As DeviceType, adapterFormat As Format, usage As Usage,
                                          resourceType As ResourceType, checkFormat As Format) As Boolean
            Return True
        End Function
    End Class

    Public Class AdapterInformation
        Private ReadOnly _details As AdapterDetails
        Private ReadOnly _adapter As Integer

        Friend Sub New(adapter As Integer)
            _adapter = adapter
            _details = New AdapterDetails()
        End Sub

        Public ReadOnly Property Adapter As Integer
            Get
                Return _adapter
            End Get
        End Property

        Public ReadOnly Property Details As AdapterDetails
            Get
                Return _details
            End Get
        End Property
    End Class

    Public Class AdapterDetails
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' VendorId is fixed at 0 and Description at one text here, whereas Direct3D reports the
        ''' adapter's own values.
        ''' </summary>
        Public ReadOnly Property VendorId As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return "Stand-in adapter"
            End Get
        End Property
    End Class

    Public Structure RasterStatus
        Public InVBlank As Boolean
        Public ScanLine As Integer
    End Structure

    Public Class PresentParameters
        Public Property BackBufferCount As Integer
        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property BackBufferFormat As Format
        Public Property DeviceWindowHandle As IntPtr
        Public Property Windowed As Boolean
        Public Property SwapEffect As SwapEffect
        Public Property PresentFlags As PresentFlags
        Public Property PresentationInterval As PresentInterval
        Public Property AutoDepthStencilFormat As Format
    End Class

    ''' <summary>
    ''' Keeps a back buffer bitmap and a current render target; Present paints the back
    ''' buffer into the window.
    ''' </summary>
    Public Class Device
        Inherits ComObject

        Private ReadOnly _window As IntPtr
        Private ReadOnly _backBuffer As Surface
        Private _target As Surface

        ''' <summary>
        ''' The adapter, the device type and the creation flags are ignored here. Only the first
        ''' PresentParameters is read, and only for its window handle and back buffer size, whereas
        ''' Direct3D uses all of these to create the device.
        ''' </summary>
        Public Sub New(direct3D As Direct3D, adapter As Integer, deviceType As DeviceType, controlHandle As IntPtr,
                       createFlags As CreateFlags, ParamArray presentParameters As PresentParameters())
            Dim pp As PresentParameters = If(presentParameters IsNot Nothing AndAlso presentParameters.Length > 0, presentParameters(0), New PresentParameters())
            _window = If(controlHandle <> IntPtr.Zero, controlHandle, pp.DeviceWindowHandle)
            Dim size As New Size(pp.BackBufferWidth, pp.BackBufferHeight)
            If size.Width <= 0 OrElse size.Height <= 0 Then
                ' A zero size means the window's client area, as in windowed mode.
                Dim c As Control = Control.FromHandle(_window)
                size = If(c IsNot Nothing AndAlso c.ClientSize.Width > 0 AndAlso c.ClientSize.Height > 0, c.ClientSize, New Size(1024, 768))
            End If
            _backBuffer = New Surface(Gdi.NewBitmap(size.Width, size.Height), Nothing)
            _target = _backBuffer
        End Sub

        ''' <summary>The surface drawing goes to.</summary>
        Friend ReadOnly Property CurrentTarget As Surface
            Get
                Return _target
            End Get
        End Property

        Public Function GetRenderTarget(index As Integer) As Surface
            Return _target
        End Function

        Public Sub SetRenderTarget(index As Integer, target As Surface)
            ' Nothing here selects the back buffer again, whereas Direct3D refuses a null render
            ' target at index 0. The index is ignored here, so every index sets the one current
            ' target.
            _target = If(target, _backBuffer)
        End Sub

        Public Sub ColorFill(destinationSurface As Surface, color As Color)
            If destinationSurface IsNot Nothing AndAlso destinationSurface.IsLive Then Gdi.Fill(destinationSurface.Bitmap, color)
        End Sub

        Public Sub Clear(flags As ClearFlags, color As Color, zdepth As Single, stencil As Integer)
            ' Only the Target flag acts here: depth and stencil are ignored, and the whole target
            ' bitmap is filled, whereas Direct3D clears the current viewport.
            If (flags And ClearFlags.Target) <> 0 AndAlso _target IsNot Nothing AndAlso _target.IsLive Then Gdi.Fill(_target.Bitmap, color)
        End Sub

        ''' <summary>
        ''' BeginScene and EndScene do nothing here, and sprites and fonts draw at once, whereas
        ''' Direct3D accepts drawing calls only between these two.
        ''' </summary>
        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        ''' <summary>
        ''' This is ignored here; blending comes only from the sprite's AlphaBlend flag.
        ''' </summary>
        Public Sub SetRenderState(state As RenderState, value As Object)
        End Sub

        Public Function GetRasterStatus(swapChain As Integer) As RasterStatus
            Return New RasterStatus With {.InVBlank = True}
        End Function

        ''' <summary>Copies the render target onto the system-memory surface of the same size.</summary>
        Public Sub GetRenderTargetData(renderTarget As Surface, destinationSurface As Surface)
            If renderTarget Is Nothing OrElse destinationSurface Is Nothing OrElse Not renderTarget.IsLive OrElse Not destinationSurface.IsLive Then Return
            ' Neither size nor pool is checked here, and the render target's whole bounds are
            ' copied. Direct3D requires a destination of the same size and format in system
            ' memory.
            Gdi.Copy(renderTarget.Bitmap, renderTarget.Bounds, destinationSurface.Bitmap, renderTarget.Bounds)
        End Sub

        ''' <summary>
        ''' Copies sourceRectangle of source to destination, its top-left corner at
        ''' destinationRectangle's. An empty source rectangle means the whole source.
        ''' </summary>
        Public Sub UpdateSurface(source As Surface, sourceRectangle As Rectangle, destination As Surface, destinationRectangle As Rectangle)
            If source Is Nothing OrElse destination Is Nothing OrElse Not source.IsLive OrElse Not destination.IsLive Then Return
            Dim src As Rectangle = If(sourceRectangle.Width > 0 AndAlso sourceRectangle.Height > 0, sourceRectangle, source.Bounds)
            ' Pools are not checked here, whereas Direct3D needs a system-memory source and a
            ' default-pool destination.
            Gdi.Copy(source.Bitmap, src, destination.Bitmap, New Rectangle(destinationRectangle.Location, src.Size))
        End Sub

        Public Sub UpdateTexture(sourceTexture As BaseTexture, destinationTexture As BaseTexture)
            If sourceTexture Is Nothing OrElse destinationTexture Is Nothing OrElse Not sourceTexture.IsLive OrElse Not destinationTexture.IsLive Then Return
            Dim src As Rectangle = New Rectangle(Point.Empty, sourceTexture.Bitmap.Size)
            ' Only the one bitmap is copied here, with no pool checks; Direct3D copies every level
            ' and needs a system-memory source and a default-pool destination.
            Gdi.Copy(sourceTexture.Bitmap, src, destinationTexture.Bitmap, src)
        End Sub

        ''' <summary>
        ''' Paints sourceRectangle of the back buffer into destinationRectangle of the window
        ''' (the device's own window when windowOverride is IntPtr.Zero). Empty rectangles
        ''' mean the whole back buffer and the whole client area.
        ''' </summary>
        Public Sub Present(sourceRectangle As Rectangle, destinationRectangle As Rectangle, windowOverride As IntPtr)
            If Disposed Then Return
            Dim hwnd As IntPtr = If(windowOverride <> IntPtr.Zero, windowOverride, _window)
            Try
                Dim c As Control = Control.FromHandle(hwnd)
                If c Is Nothing OrElse c.IsDisposed OrElse Not c.IsHandleCreated Then Return
                Dim src As Rectangle = If(sourceRectangle.Width > 0 AndAlso sourceRectangle.Height > 0, sourceRectangle, _backBuffer.Bounds)
                Dim dst As Rectangle = If(destinationRectangle.Width > 0 AndAlso destinationRectangle.Height > 0, destinationRectangle, c.ClientRectangle)
                Using g As Graphics = c.CreateGraphics()
                    g.CompositingMode = CompositingMode.SourceCopy
                    g.InterpolationMode = If(src.Size = dst.Size, InterpolationMode.NearestNeighbor, InterpolationMode.Bilinear)
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    SyncLock Gdi.Gate
                        g.DrawImage(_backBuffer.Bitmap, dst, src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel)
                    End SyncLock
                End Using
            Catch ex As Exception
                ' The window has gone, or cannot be drawn on just now: the frame is dropped.
            End Try
        End Sub

        Protected Overrides Sub OnDispose()
            _backBuffer.Dispose()
        End Sub
    End Class

#End Region

#Region "Resources: surfaces and textures"

    Public MustInherit Class Resource
        Inherits ComObject
    End Class

    ''' <summary>A bitmap of its own, or one shared with the texture it came from.</summary>
    Public Class Surface
        Inherits Resource

        Private _bitmap As Bitmap
        Private ReadOnly _owner As BaseTexture
        Private _dcGraphics As Graphics

        ''' <summary>owner Nothing: the surface owns the bitmap and frees it.</summary>
        Friend Sub New(bitmap As Bitmap, owner As BaseTexture)
            _bitmap = bitmap
            _owner = owner
        End Sub

        Friend ReadOnly Property Bitmap As Bitmap
            Get
                Return _bitmap
            End Get
        End Property

        Friend ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(Point.Empty, _bitmap.Size)
            End Get
        End Property

        ''' <summary>Not disposed, and neither is the texture whose bitmap it shares.</summary>
        Friend ReadOnly Property IsLive As Boolean
            Get
                Return Not Disposed AndAlso _bitmap IsNot Nothing AndAlso (_owner Is Nothing OrElse _owner.IsLive)
            End Get
        End Property

        Public Shared Function CreateRenderTarget(device As Device, width As Integer, height As Integer, format As Format,
                                                  multisampleType As MultisampleType, multisampleQuality As Integer, lockable As Boolean) As Surface
            Return New Surface(Gdi.NewBitmap(width, height), Nothing)
        End Function

        Public Shared Function CreateOffscreenPlain(device As Device, width As Integer, height As Integer, format As Format, pool As Pool) As Surface
            Return New Surface(Gdi.NewBitmap(width, height), Nothing)
        End Function

        ''' <summary>The surface as an image file in memory, at position 0.</summary>
        Public Shared Function ToStream(surface As Surface, format As ImageFileFormat) As DataStream
            Return Gdi.Encode(surface.Bitmap, format)
        End Function

        ''' <summary>
        ''' A device context drawing onto the bitmap (the HDC of a Graphics on it). Hold it
        ''' until ReleaseDC.
        ''' </summary>
        Public Function GetDC() As IntPtr
            SyncLock Gdi.Gate
                If _dcGraphics IsNot Nothing Then ReleaseDC(IntPtr.Zero)
                _dcGraphics = Graphics.FromImage(_bitmap)
                Return _dcGraphics.GetHdc()
            End SyncLock
        End Function

        ''' <summary>
        ''' The hdc argument is ignored here, and the surface's one open device context, if any, is
        ''' released; Direct3D releases the device context it is given.
        ''' </summary>
        Public Sub ReleaseDC(hdc As IntPtr)
            SyncLock Gdi.Gate
                If _dcGraphics Is Nothing Then Return
                Try
                    _dcGraphics.ReleaseHdc()
                Catch ex As Exception
                End Try
                _dcGraphics.Dispose()
                _dcGraphics = Nothing
            End SyncLock
        End Sub

        Protected Overrides Sub OnDispose()
            If _dcGraphics IsNot Nothing Then ReleaseDC(IntPtr.Zero)
            If _owner Is Nothing AndAlso _bitmap IsNot Nothing Then
                SyncLock Gdi.Gate
                    _bitmap.Dispose()
                End SyncLock
            End If
            _bitmap = Nothing
        End Sub
    End Class

    Public MustInherit Class BaseTexture
        Inherits Resource

        Private _bitmap As Bitmap

        Friend Sub New(bitmap As Bitmap)
            _bitmap = bitmap
        End Sub

        Friend ReadOnly Property Bitmap As Bitmap
            Get
                Return _bitmap
            End Get
        End Property

        Friend ReadOnly Property IsLive As Boolean
            Get
                Return Not Disposed AndAlso _bitmap IsNot Nothing
            End Get
        End Property

        ''' <summary>The texture as an image file in memory, at position 0.</summary>
        Public Shared Function ToStream(texture As BaseTexture, format As ImageFileFormat) As DataStream
            Return Gdi.Encode(texture.Bitmap, format)
        End Function

        Public Shared Sub ToFile(texture As BaseTexture, fileName As String, format As ImageFileFormat)
            ' Through System.IO, which maps the game's Windows paths under mono; GDI+ would not.
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                SyncLock Gdi.Gate
                    texture.Bitmap.Save(fs, Gdi.ToGdiFormat(format))
                End SyncLock
            End Using
        End Sub

        Protected Overrides Sub OnDispose()
            If _bitmap IsNot Nothing Then
                SyncLock Gdi.Gate
                    _bitmap.Dispose()
                End SyncLock
            End If
            _bitmap = Nothing
        End Sub
    End Class

    ''' <summary>One level only: mip levels, formats and pools are accepted and ignored.</summary>
    Public Class Texture
        Inherits BaseTexture

        Private Sub New(bitmap As Bitmap)
            MyBase.New(bitmap)
        End Sub

        ''' <summary>A transparent texture of the given size.</summary>
        Public Sub New(device As Device, width As Integer, height As Integer, levelCount As Integer, usage As Usage, format As Format, pool As Pool)
            MyBase.New(Gdi.NewBitmap(width, height))
        End Sub

        Public Shared Function FromStream(device As Device, stream As Stream) As Texture
            Return FromStream(device, stream, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.None, Filter.None, 0)
        End Function

        Public Shared Function FromStream(device As Device, stream As Stream, usage As Usage, pool As Pool) As Texture
            Return FromStream(device, stream, 0, 0, 1, usage, Format.A8R8G8B8, pool, Filter.None, Filter.None, 0)
        End Function

        ''' <summary>
        ''' Decodes the image from the stream's position on. Width and height of 0 or less
        ''' keep the image's size; colorKey (ARGB, 0 for none) turns that colour transparent.
        ''' </summary>
        Public Shared Function FromStream(device As Device, stream As Stream, width As Integer, height As Integer, levelCount As Integer,
                                          usage As Usage, format As Format, pool As Pool, filter As Filter, mipFilter As Filter,
                                          colorKey As Integer) As Texture
            Dim bmp As Bitmap = Gdi.Decode(stream, width, height)
            If colorKey <> 0 Then bmp.MakeTransparent(Color.FromArgb(colorKey))
            Return New Texture(bmp)
        End Function

        Public Shared Function FromStream(device As Device, stream As Stream, width As Integer, height As Integer, levelCount As Integer,
                                          usage As Usage, format As Format, pool As Pool, filter As Filter, mipFilter As Filter,
                                          colorKey As Integer, ByRef imageInformation As ImageInformation) As Texture
            Dim start As Long = If(stream.CanSeek, stream.Position, -1)
            imageInformation = ImageInformation.FromStream(stream)
            If start >= 0 Then stream.Position = start
            Return FromStream(device, stream, width, height, levelCount, usage, format, pool, filter, mipFilter, colorKey)
        End Function

        Public Shared Function FromFile(device As Device, fileName As String) As Texture
            Return FromFile(device, fileName, 0, 0, 1, Usage.None, Format.A8R8G8B8, Pool.Managed, Filter.None, Filter.None, 0)
        End Function

        Public Shared Function FromFile(device As Device, fileName As String, usage As Usage, pool As Pool) As Texture
            Return FromFile(device, fileName, 0, 0, 1, usage, Format.A8R8G8B8, pool, Filter.None, Filter.None, 0)
        End Function

        Public Shared Function FromFile(device As Device, fileName As String, width As Integer, height As Integer, levelCount As Integer,
                                        usage As Usage, format As Format, pool As Pool, filter As Filter, mipFilter As Filter,
                                        colorKey As Integer) As Texture
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Return FromStream(device, fs, width, height, levelCount, usage, format, pool, filter, mipFilter, colorKey)
            End Using
        End Function

        ''' <summary>A surface sharing this texture's bitmap; disposing it leaves the texture intact.</summary>
        Public Function GetSurfaceLevel(level As Integer) As Surface
            Return New Surface(Bitmap, Me)
        End Function
    End Class

    ''' <summary>Size and kind of an image file.</summary>
    Public Structure ImageInformation
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Format As Format
        Public Property ImageFileFormat As ImageFileFormat

        ''' <summary>Reads the image from the stream's position; the position is put back where the stream can seek.</summary>
        Public Shared Function FromStream(stream As Stream) As ImageInformation
            Dim start As Long = If(stream.CanSeek, stream.Position, -1)
            Dim header(1) As Byte
            Dim headerRead As Integer = stream.Read(header, 0, 2)
            If start >= 0 Then stream.Position = start
            Dim info As New ImageInformation
            Using bmp As Bitmap = Gdi.Decode(stream, 0, 0)
                info.Width = bmp.Width
                info.Height = bmp.Height
            End Using
            If start >= 0 Then stream.Position = start
            ' The format is fixed at A8R8G8B8 here, and the file kind is judged only by the two
            ' header checks. Any other file, DDS and TGA included, is reported as Png, whereas
            ' D3DX reports the file's own format and kind.
            info.Format = Format.A8R8G8B8
            If headerRead = 2 AndAlso header(0) = 66 AndAlso header(1) = 77 Then
                info.ImageFileFormat = ImageFileFormat.Bmp
            ElseIf headerRead = 2 AndAlso header(0) = &HFF AndAlso header(1) = &HD8 Then
                info.ImageFileFormat = ImageFileFormat.Jpg
            Else
                info.ImageFileFormat = ImageFileFormat.Png
            End If
            Return info
        End Function

        Public Shared Function FromFile(fileName As String) As ImageInformation
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Return FromStream(fs)
            End Using
        End Function
    End Structure

#End Region

#Region "Sprite and font"

    ''' <summary>
    ''' Draws textures onto the device's current render target with GDI+. Each vertex p
    ''' of the source rectangle lands at (p - center + position) * Transform.
    ''' </summary>
    Public Class Sprite
        Inherits ComObject

        Private ReadOnly _device As Device
        Private _flags As SpriteFlags
        Private _graphics As Graphics
        Private _graphicsBitmap As Bitmap

        Public Sub New(device As Device)
            _device = device
            Transform = Matrix.Identity
        End Sub

        Public Property Transform As Matrix

        Friend ReadOnly Property Device As Device
            Get
                Return _device
            End Get
        End Property

        ''' <summary>
        ''' Draws are not batched here: Draw paints at once, whereas a Direct3D sprite queues them
        ''' until End or Flush. Only the AlphaBlend flag is read, and only when a Graphics is made
        ''' on the target. Begin forces that by closing the previous Graphics.
        ''' </summary>
        Public Sub Begin(flags As SpriteFlags)
            CloseGraphics()
            _flags = flags
        End Sub

        ''' <summary>
        ''' The Z parts of center and position are ignored here, whereas a Direct3D sprite uses them
        ''' for depth.
        ''' </summary>
        Public Sub Draw(texture As Texture, sourceRectangle As Rectangle, center As Vector3, position As Vector3, color As Color)
            If texture Is Nothing OrElse Not texture.IsLive Then Return
            SyncLock Gdi.Gate
                Dim g As Graphics = TargetGraphics()
                If g Is Nothing Then Return
                Dim bmp As Bitmap = texture.Bitmap
                Dim src As Rectangle = If(sourceRectangle.Width > 0 AndAlso sourceRectangle.Height > 0, sourceRectangle, New Rectangle(Point.Empty, bmp.Size))
                Dim m As Matrix = Matrix.Multiply2D(Matrix.Affine(1, 0, 0, 1, position.X - center.X, position.Y - center.Y), Transform)
                ' A transform that scales to nothing draws nothing, as on a real device.
                If m.M11 * m.M22 - m.M12 * m.M21 = 0 Then Return
                Using gm As New Drawing2D.Matrix(m.M11, m.M12, m.M21, m.M22, m.M41, m.M42)
                    g.Transform = gm
                End Using
                Dim plain As Boolean = m.M11 = 1 AndAlso m.M22 = 1 AndAlso m.M12 = 0 AndAlso m.M21 = 0
                g.InterpolationMode = If(plain, InterpolationMode.NearestNeighbor, InterpolationMode.Bilinear)
                Using attributes As New ImageAttributes()
                    If color.ToArgb() <> -1 Then
                        ' The texture's colour is multiplied by the tint, alpha included.
                        Dim cm As New ColorMatrix()
                        cm.Matrix00 = color.R / 255.0F
                        cm.Matrix11 = color.G / 255.0F
                        cm.Matrix22 = color.B / 255.0F
                        cm.Matrix33 = color.A / 255.0F
                        attributes.SetColorMatrix(cm)
                    End If
                    g.DrawImage(bmp, New Rectangle(0, 0, src.Width, src.Height), src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, attributes)
                End Using
                g.ResetTransform()
            End SyncLock
        End Sub

        Public Sub [End]()
            CloseGraphics()
        End Sub

        ''' <summary>A Graphics on the device's current target, kept until End or a change of target.</summary>
        Friend Function TargetGraphics() As Graphics
            Dim target As Surface = _device.CurrentTarget
            If target Is Nothing OrElse Not target.IsLive Then Return Nothing
            If _graphics Is Nothing OrElse _graphicsBitmap IsNot target.Bitmap Then
                CloseGraphics()
                _graphics = Graphics.FromImage(target.Bitmap)
                _graphics.CompositingMode = If((_flags And SpriteFlags.AlphaBlend) <> 0, CompositingMode.SourceOver, CompositingMode.SourceCopy)
                _graphics.PixelOffsetMode = PixelOffsetMode.Half
                _graphicsBitmap = target.Bitmap
            End If
            Return _graphics
        End Function

        Private Sub CloseGraphics()
            SyncLock Gdi.Gate
                If _graphics IsNot Nothing Then _graphics.Dispose()
                _graphics = Nothing
                _graphicsBitmap = Nothing
            End SyncLock
        End Sub

        Protected Overrides Sub OnDispose()
            CloseGraphics()
        End Sub
    End Class

    ''' <summary>A GDI+ font; text is drawn onto the sprite's render target, without its transform.</summary>
    Public Class Font
        Inherits ComObject

        Private ReadOnly _device As Device
        Private ReadOnly _font As System.Drawing.Font

        ''' <summary>
        ''' height above 0 is the character cell height in pixels, below 0 the em height;
        ''' width, mip levels, character set, precision, quality and pitch are ignored.
        ''' </summary>
        Public Sub New(device As Device, height As Integer, width As Integer, weight As FontWeight, mipLevels As Integer, isItalic As Boolean,
                       characterSet As CharacterSet, precision As Precision, quality As FontQuality, pitchAndFamily As PitchAndFamily,
                       faceName As String)
            _device = device
            Dim style As FontStyle = If(weight >= 600, FontStyle.Bold, FontStyle.Regular) Or If(isItalic, FontStyle.Italic, FontStyle.Regular)
            Dim em As Single = If(height = 0, 12.0F, Math.Abs(height))
            Try
                Using family As New FontFamily(faceName)
                    Dim cell As Integer = family.GetCellAscent(style) + family.GetCellDescent(style)
                    If height > 0 AndAlso cell > 0 Then em = height * family.GetEmHeight(style) / CSng(cell)
                    _font = New System.Drawing.Font(family, em, style, GraphicsUnit.Pixel)
                End Using
            Catch ex As Exception
                _font = New System.Drawing.Font(FontFamily.GenericSansSerif, em, style, GraphicsUnit.Pixel)
            End Try
        End Sub

        ''' <summary>Draws the text in rect and answers the height of the text drawn.</summary>
        Public Function DrawString(sprite As Sprite, text As String, rect As Rectangle, format As DrawTextFormat, color As Color) As Integer
            If String.IsNullOrEmpty(text) Then Return 0
            SyncLock Gdi.Gate
                Dim temporary As Graphics = Nothing
                Dim g As Graphics = If(sprite IsNot Nothing, sprite.TargetGraphics(), Nothing)
                If g Is Nothing Then
                    Dim target As Surface = _device.CurrentTarget
                    If target Is Nothing OrElse Not target.IsLive Then Return 0
                    temporary = Graphics.FromImage(target.Bitmap)
                    g = temporary
                End If
                Try
                    g.ResetTransform()
                    g.TextRenderingHint = TextRenderingHint.AntiAlias
                    Using sf As New StringFormat(), brush As New SolidBrush(color)
                        sf.Alignment = If((format And DrawTextFormat.Center) <> 0, StringAlignment.Center,
                                          If((format And DrawTextFormat.Right) <> 0, StringAlignment.Far, StringAlignment.Near))
                        ' VerticalCenter and Bottom also apply to wrapped, multi-line text here,
                        ' whereas Direct3D honours them only together with SingleLine.
                        sf.LineAlignment = If((format And DrawTextFormat.VerticalCenter) <> 0, StringAlignment.Center,
                                              If((format And DrawTextFormat.Bottom) <> 0, StringAlignment.Far, StringAlignment.Near))
                        If (format And DrawTextFormat.WordBreak) = 0 OrElse (format And DrawTextFormat.SingleLine) <> 0 Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                        If (format And DrawTextFormat.NoClip) <> 0 Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoClip
                        If rect.Width > 0 AndAlso rect.Height > 0 Then
                            g.DrawString(text, _font, brush, rect, sf)
                            Return CInt(Math.Ceiling(g.MeasureString(text, _font, rect.Width, sf).Height))
                        Else
                            g.DrawString(text, _font, brush, rect.X, rect.Y, sf)
                            Return CInt(Math.Ceiling(g.MeasureString(text, _font).Height))
                        End If
                    End Using
                Finally
                    If temporary IsNot Nothing Then temporary.Dispose()
                End Try
            End SyncLock
        End Function

        Protected Overrides Sub OnDispose()
            _font.Dispose()
        End Sub
    End Class

#End Region

#Region "Effects"

    ''' <summary>A shader effect that compiles from any text and changes nothing.</summary>
    Public Class Effect
        Inherits ComObject

        Private Sub New()
        End Sub

        Public Shared Function FromString(device As Device, sourceData As String, flags As ShaderFlags) As Effect
            Return New Effect()
        End Function

        ''' <summary>Answers the number of passes: one.</summary>
        Public Function Begin(flags As FX) As Integer
            Return 1
        End Function

        Public Sub BeginPass(pass As Integer)
        End Sub

        Public Sub SetValue(parameter As EffectHandle, value As Object)
        End Sub

        Public Sub SetTexture(parameter As EffectHandle, texture As BaseTexture)
        End Sub

        Public Sub SetTechnique(technique As EffectHandle)
        End Sub

        Public Sub CommitChanges()
        End Sub

        Public Sub EndPass()
        End Sub

        Public Sub [End]()
        End Sub
    End Class

    Public Class EffectHandle
        Inherits ComObject

        Private ReadOnly _name As String

        Public Sub New(name As String)
            _name = name
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
    End Class

#End Region

End Namespace
