' Draws a string of text into a GDI device context through Direct2D and DirectWrite. Initialise
' must run first: it creates the shared factories and one hardware DC render target with custom
' text rendering settings. Each Draw call then binds that shared target to the given hDC and
' rectangle, wraps the text to the rectangle in a fixed 16-point font, and draws it in black.
' Disposing an instance releases the shared target and both factories.
Imports SlimDX
Imports SlimDX.Direct2D
Imports SlimDX.DirectWrite
Imports SlimDX.DXGI

Public Class D2DRenderer
    Implements IDisposable

    Private Declare Function AddFontResource Lib "gdi32.dll" _
    Alias "AddFontResource" (ByVal lpszFilename As String) As Integer

    ''' <summary>
    ''' These are shared, so every Draw call uses the same factories and render target, and all of
    ''' them stay Nothing until Initialise has run.
    ''' </summary>
    Private Shared m_D2DFactory As Direct2D.Factory
    Private Shared m_DWFactory As DirectWrite.Factory
    Private Shared m_D2DRenderTarget As Direct2D.DeviceContextRenderTarget

    Private Shared m_FontCollection As FontCollection
    Private Shared m_FontLoader As FontCollectionLoader

    ''' <summary>
    ''' Returns False rather than throwing if any object can't be created, and any fields assigned
    ''' before the failure keep their values.
    ''' </summary>
    Public Shared Function Initialise() As Boolean
        Try
            m_D2DFactory = New Direct2D.Factory(Direct2D.FactoryType.Multithreaded)
            m_DWFactory = New DirectWrite.Factory(DirectWrite.FactoryType.Shared)
            Dim rt As New RenderTargetProperties
            rt.Usage = RenderTargetUsage.None
            rt.PixelFormat = New Direct2D.PixelFormat(Format.B8G8R8A8_UNorm, Direct2D.AlphaMode.Premultiplied)

            rt.Type = Direct2D.RenderTargetType.Hardware

            m_D2DRenderTarget = New Direct2D.DeviceContextRenderTarget(m_D2DFactory, rt)
            Dim params As RenderingParameters = m_DWFactory.CreateRenderingParameters()
            params.Dispose()
            ' Gamma 1.6, no enhanced contrast, full ClearType level and RGB pixel order, with a
            ' natural symmetric rendering mode.
            m_D2DRenderTarget.TextRenderingParameters = m_DWFactory.CreateCustomRenderingParameters(1.6F, 0.0F, 1.0F, _
              SlimDX.DirectWrite.PixelGeometry.Rgb, SlimDX.DirectWrite.RenderingMode.ClearTypeNaturalSymmetric)
            m_D2DRenderTarget.TextAntialiasMode = SlimDX.Direct2D.TextAntialiasMode.Grayscale

            m_FontCollection = m_DWFactory.GetSystemFontCollection(True)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Shared Sub Draw(ByVal hDC As IntPtr, ByVal text As String, ByVal layoutRect As Rectangle)
        With m_D2DRenderTarget
            ' Binding must happen before BeginDraw, and drawing coordinates then start at
            ' layoutRect's top-left, which is why the layout below is drawn at (0, 0).
            .BindDeviceContext(hDC, layoutRect)

            Dim font As New TextFormat(m_DWFactory, "Quill Hand", FontWeight.Normal, DirectWrite.FontStyle.Normal, _
                                       SlimDX.DirectWrite.FontStretch.Normal, 16, "en-us")
            font.WordWrapping = SlimDX.DirectWrite.WordWrapping.Wrap
            Dim brush As New SolidColorBrush(m_D2DRenderTarget, CType(Color.Black, Color4))
            Dim formattedText As New TextLayout(m_DWFactory, text, font, layoutRect.Width, layoutRect.Height)

            Try
                m_D2DRenderTarget.BeginDraw()
                m_D2DRenderTarget.DrawTextLayout(New PointF(0, 0), formattedText, brush, DrawTextOptions.None)
                m_D2DRenderTarget.EndDraw()
            Finally
                formattedText.Dispose()
                font.Dispose()
                brush.Dispose()
            End Try
        End With
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If m_D2DRenderTarget IsNot Nothing Then m_D2DRenderTarget.Dispose()
                If m_DWFactory IsNot Nothing Then m_DWFactory.Dispose()
                If m_D2DFactory IsNot Nothing Then m_D2DFactory.Dispose()
            End If
        End If
        ' This is set after the first call, so any repeated Dispose skips the releases above.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
