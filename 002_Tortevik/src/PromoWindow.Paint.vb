Partial Public Class PromoWindow

    ''' <summary>
    ''' Draws the promotion and its three choices along the bottom, buy, vote and close, the one the
    ''' mouse is over lit. The first paint places the three areas that the mouse handlers test.
    ''' </summary>
    Private Sub pn_PromoPanel_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim size As Size = pn_PromoPanel.ClientSize
        ' Computed only on the first paint, so a later resize of the panel leaves the areas where
        ' they were.
        If Not Initialised Then
            ' Example: a client width of 640 gives w = (640 - 40) \ 3 = 200, so the areas start at
            ' x 20, 220 and 420, each 190 wide with a 10-pixel gap, 50 high and ending 30 above
            ' the bottom.
            Dim w As Integer = (size.Width - 40) \ 3
            PromoBuyHoverRegion = New Rectangle(20, size.Height - 80, w - 10, 50)
            PromoVoteHoverRegion = New Rectangle(20 + w, size.Height - 80, w - 10, 50)
            PromoCancelHoverRegion = New Rectangle(20 + 2 * w, size.Height - 80, w - 10, 50)
            Initialised = True
        End If

        Dim g As Graphics = e.Graphics
        ' Each font falls back to the panel's own when the handwriting font is Nothing.
        Dim titleFont As Font = If(InterfaceManager.HandwritingFontLarge, pn_PromoPanel.Font)
        Dim textFont As Font = If(InterfaceManager.HandwritingFont, pn_PromoPanel.Font)
        g.Clear(Color.FromArgb(64, 0, 0))
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.DrawString("Thank you for playing the demo!", titleFont, Brushes.White, New RectangleF(20, 30, size.Width - 40, 50))
        g.DrawString("If you enjoyed it, you can buy the full game, or vote for it on Greenlight.", textFont, Brushes.Silver, New RectangleF(20, 100, size.Width - 40, size.Height - 200))
        DrawChoice(g, "Buy the full game", PromoBuyHoverRegion, OverBuy, textFont)
        DrawChoice(g, "Vote on Greenlight", PromoVoteHoverRegion, OverVote, textFont)
        DrawChoice(g, "Not now", PromoCancelHoverRegion, OverCancel, textFont)
    End Sub

    Private Sub DrawChoice(g As Graphics, text As String, area As Rectangle, over As Boolean, font As Font)
        ' Text is centred both ways in the area, and the Using block disposes the format
        ' afterwards.
        Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            ' The hovered choice gets a brighter fill and white text; the others stay maroon with
            ' silver text.
            g.FillRectangle(If(over, Brushes.DarkRed, Brushes.Maroon), area)
            g.DrawRectangle(Pens.Silver, area)
            g.DrawString(text, font, If(over, Brushes.White, Brushes.Silver), area, sf)
        End Using
    End Sub

End Class
