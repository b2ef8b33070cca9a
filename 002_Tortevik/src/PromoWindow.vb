' Promo window whose panel holds three hot areas (buy, vote and cancel), each with its own hover
' rectangle. Every mouse move hit-tests the cursor, keeps at most one hover flag set, and repaints
' so the paint handler can show the highlight. A left or middle button release opens a web page or
' closes the window, depending on which flag is set. Leaving the panel clears all the flags. The
' rectangles start empty, so no area reacts until they are given a size.
Partial Public Class PromoWindow



#Region "Region Declarations"
    Private PromoBuyHoverRegion As Rectangle = New Rectangle
    Private PromoVoteHoverRegion As Rectangle = New Rectangle
    Private PromoCancelHoverRegion As Rectangle = New Rectangle

    Private Initialised As Boolean = False
    Private OverBuy As Boolean = False
    Private OverVote As Boolean = False
    Private OverCancel As Boolean = False

#End Region

    Public Sub New()
        InitializeComponent()
        AddHandler pn_PromoPanel.Paint, AddressOf pn_PromoPanel_Paint
    End Sub

#Region "Form Events"


    Private Sub pn_PromoPanel_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pn_PromoPanel.MouseHover

    End Sub
    Private Sub pn_PromoPanel_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pn_PromoPanel.MouseLeave
        OverBuy = False
        OverVote = False
        OverCancel = False
        pn_PromoPanel.Cursor = Cursors.Default
        pn_PromoPanel.Invalidate()
    End Sub
    Private Sub pn_PromoPanel_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pn_PromoPanel.MouseMove
        DoMouseEvents()
        ' The cursor shape uses the event location, while the flags use the live cursor position;
        ' both are panel client coordinates.
        If PromoBuyHoverRegion.Contains(e.Location) OrElse PromoVoteHoverRegion.Contains(e.Location) OrElse PromoCancelHoverRegion.Contains(e.Location) Then
            pn_PromoPanel.Cursor = Cursors.Hand
        Else
            pn_PromoPanel.Cursor = Cursors.Default
        End If

    End Sub

    Private Sub pn_PromoPanel_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pn_PromoPanel.MouseUp

        ' Other buttons do nothing, and the action depends only on the flags left by the last
        ' mouse move.
        Select Case e.Button
            Case MouseButtons.Left, MouseButtons.Middle
                If OverBuy Then
                    Process.Start("http://www.promo-site.example/redirect?from=demo&to=buy")
                ElseIf OverVote Then
                    Process.Start("http://www.promo-site.example/redirect?from=demo&to=greenlight")
                ElseIf OverCancel Then
                    Me.Close()
                End If
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Works out which area, if any, is under the cursor. Moving within the buy area keeps OverBuy
    ''' true with no repaint, while moving from buy into vote sets OverVote, clears OverBuy and
    ''' repaints.
    ''' </summary>
    Private Sub DoMouseEvents()
        Dim ForceInvalidate As Boolean

        ' Converts the screen position into the same client space as the hover rectangles.
        Dim ControlPosition As Point = pn_PromoPanel.PointToClient(Cursor.Position)
        Dim OverControl As Boolean = False
        ForceInvalidate = False

        If PromoBuyHoverRegion.Contains(ControlPosition) Then
            If OverBuy = False Then ForceInvalidate = True
            OverVote = False
            OverBuy = True
            OverControl = True
            OverCancel = False
        ElseIf PromoVoteHoverRegion.Contains(ControlPosition) Then
            If OverVote = False Then ForceInvalidate = True
            OverVote = True
            OverBuy = False
            OverCancel = False
            OverControl = True
            pn_PromoPanel.Invalidate()
        ElseIf PromoCancelHoverRegion.Contains(ControlPosition) Then
            If OverCancel = False Then ForceInvalidate = True
            OverVote = False
            OverBuy = False
            OverCancel = True
            OverControl = True
            pn_PromoPanel.Invalidate()
        Else
            ' Outside every area, a repaint is requested only if something was highlighted before.
            If OverVote Or OverBuy Or OverCancel Then
                OverVote = False
                OverBuy = False
                OverCancel = False
                ForceInvalidate = True
            End If
        End If

        If ForceInvalidate Then
            pn_PromoPanel.Invalidate()
        End If
    End Sub

    Private Sub PromoWindow_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Centres the window on the primary screen when it loads.
        HelperFunctions.CentreFormOnPrimaryScreen(Me)
    End Sub
End Class
