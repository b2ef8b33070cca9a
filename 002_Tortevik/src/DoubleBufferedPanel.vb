''' <summary>
''' A panel whose painting can be switched off entirely, and which also stores flags for background
''' rendering modes. Setting SuppressPainting stops both OnPaint and OnPaintBackground from calling
''' the base. Neither the background nor Paint handlers then run until the flag is cleared and the
''' panel is invalidated again.
''' </summary>
Public Class DoubleBufferedPanel
    Inherits Panel
    Private _normalBackground As Boolean = True
    Private _cachedImage As Bitmap
    Private _hasCache As Boolean = False
    Private _newBackgroundRendering As Boolean = False
    Public Property NewBackgroundRendering() As Boolean
        Get
            Return _newBackgroundRendering
        End Get
        Set(ByVal value As Boolean)
            _newBackgroundRendering = value
        End Set
    End Property
    Public Property NormalBackgroundRendering() As Boolean
        Get
            Return _normalBackground
        End Get
        Set(ByVal value As Boolean)
            _normalBackground = value
        End Set
    End Property
    ''' <summary>
    ''' AltBackground reads and writes _hasCache rather than a field of its own.
    ''' </summary>
    Public Property AltBackground() As Boolean
        Get
            Return _hasCache
        End Get
        Set(ByVal value As Boolean)
            _hasCache = value
        End Set
    End Property
    Private _SuppressPainting As Boolean
    Public Property SuppressPainting() As Boolean
        Get
            Return _SuppressPainting
        End Get
        Set(ByVal value As Boolean)
            _SuppressPainting = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Skipping the base call also skips raising the Paint event, so subscribed handlers draw
        ' nothing.
        If Not SuppressPainting Then MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not SuppressPainting Then MyBase.OnPaintBackground(e)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.SuppressPainting = False
    End Sub
End Class
