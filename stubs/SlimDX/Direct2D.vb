' Stand-in for SlimDX's Direct2D, DirectWrite and DXGI parts, which cannot be had here:
' factories, formats and layouts only keep their settings, and a device-context render
' target draws text with GDI+ on the device context it is bound to (a Graphics made
' from that HDC). Also the Windows, DirectInput and DirectSound namespaces, which the
' game only imports: one placeholder type each. Only the members the game calls.
Imports System.Drawing
Imports System.Drawing.Text

Namespace SlimDX.DXGI

    Public Enum Format
        Unknown = 0
        R8G8B8A8_UNorm = 28
        B8G8R8A8_UNorm = 87
    End Enum

End Namespace

Namespace SlimDX.Direct2D

    Public Enum FactoryType
        SingleThreaded = 0
        Multithreaded = 1
    End Enum

    Public Enum RenderTargetUsage
        None = 0
        ForceBitmapRemoting = 1
        GdiCompatible = 2
    End Enum

    Public Enum RenderTargetType
        [Default] = 0
        Software = 1
        Hardware = 2
    End Enum

    Public Enum AlphaMode
        Unknown = 0
        Premultiplied = 1
        Straight = 2
        Ignore = 3
    End Enum

    Public Enum TextAntialiasMode
        [Default] = 0
        ClearType = 1
        Grayscale = 2
        Aliased = 3
    End Enum

    <Flags>
    Public Enum DrawTextOptions
        None = 0
        NoSnap = 1
        Clip = 2
    End Enum

    Public Structure PixelFormat
        Public Sub New(format As DXGI.Format, alphaMode As AlphaMode)
            Me.Format = format
            Me.AlphaMode = alphaMode
        End Sub

        Public Property Format As DXGI.Format
        Public Property AlphaMode As AlphaMode
    End Structure

    Public Class RenderTargetProperties
        Public Property [Type] As RenderTargetType
        Public Property PixelFormat As PixelFormat
        Public Property Usage As RenderTargetUsage
    End Class

    Public Class Factory
        Inherits ComObject

        Public Sub New()
        End Sub

        Public Sub New(factoryType As FactoryType)
        End Sub
    End Class

    Public Class SolidColorBrush
        Inherits ComObject

        Public Sub New(renderTarget As DeviceContextRenderTarget, color As Color4)
            Me.Color = color
        End Sub

        Public Property Color As Color4
    End Class

    ''' <summary>
    ''' Draws on the device context given to BindDeviceContext; drawing coordinates start
    ''' at the bound rectangle's top-left corner and are clipped to it.
    ''' </summary>
    Public Class DeviceContextRenderTarget
        Inherits ComObject

        Private _hdc As IntPtr
        Private _bounds As Rectangle

        ''' <summary>
        ''' The factory and the properties (type, pixel format, usage) are ignored here, whereas
        ''' Direct2D creates the render target with them.
        ''' </summary>
        Public Sub New(factory As Factory, properties As RenderTargetProperties)
        End Sub

        Public Property TextRenderingParameters As DirectWrite.RenderingParameters
        Public Property TextAntialiasMode As TextAntialiasMode

        Public Sub BindDeviceContext(hdc As IntPtr, rect As Rectangle)
            _hdc = hdc
            _bounds = rect
        End Sub

        ''' <summary>
        ''' BeginDraw and EndDraw do nothing here, and DrawTextLayout draws at once on the bound
        ''' device context; Direct2D accepts drawing calls only between BeginDraw and EndDraw and
        ''' reports failures at EndDraw.
        ''' </summary>
        Public Sub BeginDraw()
        End Sub

        ''' <summary>
        ''' The options argument and TextRenderingParameters are ignored here. GDI+ clips the text
        ''' to the layout's MaxWidth by MaxHeight box whether or not Clip is given, whereas Direct2D
        ''' clips only with Clip. GDI+ also lays the text out afresh, so line breaks can differ from
        ''' DirectWrite's.
        ''' </summary>
        Public Sub DrawTextLayout(origin As PointF, layout As DirectWrite.TextLayout, brush As SolidColorBrush, options As DrawTextOptions)
            If _hdc = IntPtr.Zero OrElse layout Is Nothing OrElse brush Is Nothing OrElse String.IsNullOrEmpty(layout.Text) Then Return
            Try
                Using g As Graphics = Graphics.FromHdc(_hdc)
                    If _bounds.Width > 0 AndAlso _bounds.Height > 0 Then g.SetClip(_bounds)
                    g.TranslateTransform(_bounds.X, _bounds.Y)
                    Select Case TextAntialiasMode
                        Case TextAntialiasMode.Aliased : g.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit
                        Case TextAntialiasMode.ClearType : g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
                        Case Else : g.TextRenderingHint = TextRenderingHint.AntiAlias
                    End Select
                    Using font As System.Drawing.Font = layout.Format.CreateGdiFont(), b As New SolidBrush(brush.Color.ToColor()), sf As New StringFormat()
                        If layout.Format.WordWrapping = DirectWrite.WordWrapping.NoWrap Then sf.FormatFlags = StringFormatFlags.NoWrap
                        g.DrawString(layout.Text, font, b, New RectangleF(origin.X, origin.Y, layout.MaxWidth, layout.MaxHeight), sf)
                    End Using
                End Using
            Catch ex As Exception
                ' No device context to draw on: nothing is drawn.
            End Try
        End Sub

        Public Sub EndDraw()
        End Sub
    End Class

End Namespace

Namespace SlimDX.DirectWrite

    Public Enum FactoryType
        [Shared] = 0
        Isolated = 1
    End Enum

    Public Enum FontWeight
        Normal = 400
        Bold = 700
    End Enum

    Public Enum FontStyle
        Normal = 0
        Oblique = 1
        Italic = 2
    End Enum

    Public Enum FontStretch
        Normal = 5
    End Enum

    Public Enum PixelGeometry
        Flat = 0
        Rgb = 1
        Bgr = 2
    End Enum

    Public Enum RenderingMode
        [Default] = 0
        Aliased = 1
        ClearTypeGdiClassic = 2
        ClearTypeGdiNatural = 3
        ClearTypeNatural = 4
        ClearTypeNaturalSymmetric = 5
        Outline = 6
    End Enum

    Public Enum WordWrapping
        Wrap = 0
        NoWrap = 1
    End Enum

    Public Class Factory
        Inherits ComObject

        Public Sub New()
        End Sub

        Public Sub New(factoryType As FactoryType)
        End Sub

        ''' <summary>
        ''' These are fixed values here; DirectWrite takes them from the primary monitor's settings.
        ''' </summary>
        Public Function CreateRenderingParameters() As RenderingParameters
            Return New RenderingParameters(2.2F, 0.5F, 1.0F, PixelGeometry.Rgb, RenderingMode.Default)
        End Function

        Public Function CreateCustomRenderingParameters(gamma As Single, enhancedContrast As Single, clearTypeLevel As Single,
                                                        pixelGeometry As PixelGeometry, renderingMode As RenderingMode) As RenderingParameters
            Return New RenderingParameters(gamma, enhancedContrast, clearTypeLevel, pixelGeometry, renderingMode)
        End Function

        Public Function GetSystemFontCollection(checkForUpdates As Boolean) As FontCollection
            Return New FontCollection()
        End Function
    End Class

    Public Class RenderingParameters
        Inherits ComObject

        Friend Sub New(gamma As Single, enhancedContrast As Single, clearTypeLevel As Single, pixelGeometry As PixelGeometry, renderingMode As RenderingMode)
            Me.Gamma = gamma
            Me.EnhancedContrast = enhancedContrast
            Me.ClearTypeLevel = clearTypeLevel
            Me.PixelGeometry = pixelGeometry
            Me.RenderingMode = renderingMode
        End Sub

        Public ReadOnly Property Gamma As Single
        Public ReadOnly Property EnhancedContrast As Single
        Public ReadOnly Property ClearTypeLevel As Single
        Public ReadOnly Property PixelGeometry As PixelGeometry
        Public ReadOnly Property RenderingMode As RenderingMode
    End Class

    ''' <summary>The system fonts; holds nothing here.</summary>
    Public Class FontCollection
        Inherits ComObject
    End Class

    Public Class FontCollectionLoader
        Inherits ComObject
    End Class

    Public Class TextFormat
        Inherits ComObject

        ''' <summary>
        ''' The factory, the stretch and the locale name are ignored here; DirectWrite uses them in
        ''' the format it creates.
        ''' </summary>
        Public Sub New(factory As Factory, familyName As String, weight As FontWeight, style As FontStyle, stretch As FontStretch,
                       size As Single, localeName As String)
            Me.FamilyName = familyName
            Me.FontWeight = weight
            Me.FontStyle = style
            Me.FontSize = size
        End Sub

        Public ReadOnly Property FamilyName As String
        Public ReadOnly Property FontWeight As FontWeight
        Public ReadOnly Property FontStyle As FontStyle
        Public ReadOnly Property FontSize As Single
        Public Property WordWrapping As WordWrapping

        ''' <summary>The same font for GDI+ (size in pixels); the caller disposes it.</summary>
        Friend Function CreateGdiFont() As System.Drawing.Font
            Dim style As System.Drawing.FontStyle = If(FontWeight >= 600, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular) Or
                                                    If(FontStyle <> FontStyle.Normal, System.Drawing.FontStyle.Italic, System.Drawing.FontStyle.Regular)
            Dim size As Single = If(FontSize > 0, FontSize, 12.0F)
            Try
                Return New System.Drawing.Font(FamilyName, size, style, GraphicsUnit.Pixel)
            Catch ex As Exception
                Return New System.Drawing.Font(FontFamily.GenericSansSerif, size, style, GraphicsUnit.Pixel)
            End Try
        End Function
    End Class

    Public Class TextLayout
        Inherits ComObject

        Public Sub New(factory As Factory, text As String, format As TextFormat, maxWidth As Single, maxHeight As Single)
            Me.Text = text
            Me.Format = format
            Me.MaxWidth = maxWidth
            Me.MaxHeight = maxHeight
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Format As TextFormat
        Public ReadOnly Property MaxWidth As Single
        Public ReadOnly Property MaxHeight As Single
    End Class

End Namespace

Namespace SlimDX.Windows

    ''' <summary>Placeholder: the game only imports this namespace.</summary>
    Public Class RenderForm
        Inherits System.Windows.Forms.Form
    End Class

End Namespace

Namespace SlimDX.DirectInput

    ''' <summary>Placeholder: the game only imports this namespace.</summary>
    Public Class DirectInput
        Inherits ComObject
    End Class

End Namespace

Namespace SlimDX.DirectSound

    ''' <summary>Placeholder: the game only imports this namespace.</summary>
    Public Class DirectSound
        Inherits ComObject
    End Class

End Namespace
