' Custom Windows Forms drawing for context menus and tabs. The renderer styles each menu item's
' text by its Tag: string tags "Assigned" and "Unavailable" get fixed colours, task widget data is
' drawn through an offscreen bitmap with a coloured circle icon, and anything else uses default
' rendering. The tab control and tab page share a BeginUpdate/EndUpdate pair that suppresses
' painting until EndUpdate invalidates them. The control forwards both calls to its pages, so
' every page it holds must be a ZafehouseTabPage or the loop's cast fails.
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

#Region "Context Menus"
Public Class ZafehouseContextMenuRenderer
    Inherits ToolStripRenderer

    ''' <summary>
    ''' Render text directly instead of passing to MyBase to avoid AntiAliasGridFit
    ''' </summary>
    Protected Overrides Sub OnRenderItemText(ByVal e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)

        e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        ' The vertical margin is forced to 1 px on every text render, so the change only takes
        ' effect at the next layout pass.
        e.Item.Margin = New Padding(e.Item.Margin.Left, 1, e.Item.Margin.Right, 1)

        ' Saved so the item can be forced enabled while the base draws it, making the base use the
        ' given TextColor instead of its disabled styling, then restored.
        Dim enabledOriginal As Boolean = e.Item.Enabled

        If TypeOf e.Item.Tag Is String Then

            If e.Item.Tag = "Assigned" Then
                e.Item.Enabled = True
                e.TextColor = Color.Silver
                MyBase.OnRenderItemText(e)
                e.Item.Enabled = enabledOriginal
            ElseIf e.Item.Tag = "Unavailable" Then
                e.Item.Enabled = True
                e.TextColor = Color.FromArgb(72, 72, 72)
                MyBase.OnRenderItemText(e)
                e.Item.Enabled = enabledOriginal
            Else
                MyBase.OnRenderItemText(e)
            End If

        ElseIf TypeOf e.Item.Tag Is GameWindow.TaskView.TaskWidgetData Then

            ' The buffer is 24 px wider than the text area to leave room for the 16 px icon and
            ' the gap before the text.
            Using iconBuffer As New Bitmap(e.TextRectangle.Width + 24, e.TextRectangle.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb), bufferGraphics As Graphics = Graphics.FromImage(iconBuffer)
                ' antialiasing
                bufferGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                bufferGraphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                bufferGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                bufferGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                ' task widget data
                Dim tag As GameWindow.TaskView.TaskWidgetData = CType(e.Item.Tag, Global.Tortevik.GameWindow.TaskView.TaskWidgetData)
                Dim iconBounds As Rectangle = New Rectangle(e.TextRectangle.X + 2, e.TextRectangle.Y, 16, 16)
                Dim textBounds As RectangleF = New RectangleF(e.TextRectangle.X + 24, e.TextRectangle.Y, e.TextRectangle.Width, e.TextRectangle.Height)
                ' text format
                Dim textFormat As StringFormat = New StringFormat(StringFormat.GenericTypographic)
                ' render
                If e.Item.ForeColor = Color.White Then
                    textBounds.X = e.TextRectangle.X + 4
                    bufferGraphics.DrawString(e.Text, e.TextFont, Brushes.White, textBounds, textFormat)
                    e.Graphics.DrawImageUnscaled(iconBuffer, New Point(e.TextRectangle.X - 10, e.TextRectangle.Y))
                Else
                    ' The circle is filled with the task's colour and outlined in white; the brush
                    ' is disposed by hand because it is not in the Using block.
                    Dim iconBrush As New SolidBrush(tag.colorData)
                    bufferGraphics.FillEllipse(iconBrush, iconBounds)
                    bufferGraphics.DrawEllipse(Pens.White, iconBounds)
                    bufferGraphics.DrawString(e.Text, e.TextFont, Brushes.White, textBounds, textFormat)
                    iconBrush.Dispose()
                    e.Graphics.DrawImageUnscaled(iconBuffer, New Point(e.TextRectangle.X - 8, e.TextRectangle.Y))
                End If
                ' dispose
                textFormat.Dispose()
            End Using

        Else
            Call MyBase.OnRenderItemText(e)
        End If

    End Sub

    ''' <summary>
    ''' Tighten the separator margins before the default rendering
    ''' </summary>
    Protected Overrides Sub OnRenderSeparator(ByVal e As System.Windows.Forms.ToolStripSeparatorRenderEventArgs)
        e.Item.Margin = New Padding(e.Item.Margin.Left, 2, e.Item.Margin.Right, 2)
        Call MyBase.OnRenderSeparator(e)
    End Sub

    ''' <summary>
    ''' Fill the selected item's background in maroon
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' The default background is drawn first, so the maroon fill for a selected item covers its
        ' content rectangle.
        MyBase.OnRenderMenuItemBackground(e)
        If e.Item.Selected = True Then
            Dim itemBrush As New SolidBrush(Color.Maroon)
            e.Graphics.FillRectangle(itemBrush, e.Item.ContentRectangle)
            itemBrush.Dispose()
        End If
    End Sub


End Class
#End Region

#Region "Tabs"
Public Class ZafehouseTabControl : Inherits TabControl

    ''' <summary>
    ''' While True, OnPaint returns without drawing, so batched changes to tabs do not repaint one
    ''' by one.
    ''' </summary>
    Private _noUpdate As Boolean = False

    Sub BeginUpdate()
        _noUpdate = True
        For Each tab As ZafehouseTabPage In Me.TabPages
            tab.BeginUpdate()
        Next
    End Sub
    Sub EndUpdate()
        _noUpdate = False
        For Each tab As ZafehouseTabPage In Me.TabPages
            tab.EndUpdate()
        Next
        ' A single invalidate after all pages are re-enabled repaints the control once.
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        If _noUpdate Then Exit Sub
        MyBase.OnPaint(e)
    End Sub

End Class

Public Class ZafehouseTabPage : Inherits TabPage

    Private _noUpdate As Boolean = False

    Sub BeginUpdate()
        _noUpdate = True
    End Sub
    Sub EndUpdate()
        _noUpdate = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        If _noUpdate Then Exit Sub
        MyBase.OnPaint(e)
    End Sub
    ''' <summary>
    ''' The background is skipped too, so the page is not cleared to a blank fill while updates are
    ''' suppressed.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As System.Windows.Forms.PaintEventArgs)
        If _noUpdate Then Exit Sub
        MyBase.OnPaintBackground(e)
    End Sub

End Class

#End Region
