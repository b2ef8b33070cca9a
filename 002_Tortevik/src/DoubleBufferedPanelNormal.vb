Public Class DoubleBufferedPanelNormal
    Inherits Panel

    ''' <summary>
    ''' Buffered painting stops flicker when hover changes invalidate the panel.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
        ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
    End Sub

End Class
