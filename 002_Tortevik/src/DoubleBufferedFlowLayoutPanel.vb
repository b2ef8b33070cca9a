''' <summary>
''' A flow layout panel that paints through an off-screen buffer and chooses on each paint whether
''' to draw its normal background. It draws the base background when NormalBackgroundRendering is
''' set or the version label on Main reads "Label1". Otherwise it skips the base background and
''' works out where the panel sits inside the game panel.
''' </summary>
Public Class DoubleBufferedFlowLayoutPanel
    Inherits FlowLayoutPanel
    Private _normalBackground As Boolean = False
    Public Property NormalBackgroundRendering() As Boolean
        Get
            Return _normalBackground
        End Get
        Set(ByVal value As Boolean)
            _normalBackground = value
        End Set
    End Property
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        If _normalBackground = True Or Main.lbl_Version.Text = "Label1" Then
            MyBase.OnPaintBackground(pevent)
        Else
            ' Each ancestor's Location is added to the panel's own Location. For example, a panel
            ' at (5,5) inside a container at (10,20) on pn_Game gives (15,25).
            Dim RelativeLocation As Point = Location 'Position Relative to Game window
            Dim TempParent As Control = Parent
            Do While TempParent IsNot Nothing AndAlso TempParent IsNot InterfaceManager.GameWindow.pn_Game
                RelativeLocation.X += TempParent.Location.X
                RelativeLocation.Y += TempParent.Location.Y
                ' The loop stops after adding the ancestor that sits directly on pn_Game, so
                ' pn_Game's own offset is never added.
                If TempParent.Parent Is InterfaceManager.GameWindow.pn_Game Then
                    Exit Do
                End If
                TempParent = TempParent.Parent
            Loop
            Dim CrossRectangle As New Rectangle(RelativeLocation, DisplayRectangle.Size)
            Dim IgnoreRectangle As Rectangle = DisplayRectangle
        End If
    End Sub
    Public Sub New()
        ' With AllPaintingInWmPaint, the background is painted during WM_PAINT, where
        ' OptimizedDoubleBuffer buffers it together with the foreground.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
End Class
