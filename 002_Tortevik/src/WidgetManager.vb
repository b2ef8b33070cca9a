''' <summary>
''' Keeps every widget, and the order in which the last frame drew them: the mouse finds the
''' topmost widget, the last drawn, in that order.
''' </summary>
Public Class WidgetManager
    ''' <summary>Every widget made, in the order made. Lock it to change it.</summary>
    Public Shared Widgets As New List(Of Widget)
    Private Shared _drawing As New List(Of Widget)
    Private Shared _drawn As New List(Of Widget)

    ''' <summary>The first widget of that name, or Nothing.</summary>
    Public Shared Function GetWidget(name As String) As Widget
        SyncLock Widgets
            Return Widgets.Find(Function(w) w.Name = name)
        End SyncLock
    End Function

    ''' <summary>
    ''' Queues the visible widgets of the control for the frame being drawn, in the order they were
    ''' made, so later widgets lie on top.
    ''' </summary>
    Public Shared Sub QueueWidgets(parent As Control)
        Dim all() As Widget
        SyncLock Widgets
            all = Widgets.ToArray
        End SyncLock
        For Each w In all
            If w.Visible AndAlso w.Parent Is parent Then DX9Renderer.DrawWidgetToGraphics(w)
        Next
    End Sub

    ''' <summary>Called by Widget.Draw: the widget lies on top of those drawn before it.</summary>
    Friend Shared Sub AddToDrawOrder(w As Widget)
        _drawing.Add(w)
    End Sub

    ''' <summary>
    ''' Ends a frame (DX9Renderer.EndDrawing): its order becomes the one the mouse is tested against,
    ''' and the next frame starts a new one.
    ''' </summary>
    Public Shared Sub ResetDrawOrder()
        _drawn = _drawing
        _drawing = New List(Of Widget)
    End Sub

    ''' <summary>The topmost widget of the last frame at the point, or Nothing.</summary>
    Public Shared Function GetWidgetAt(p As Point) As Widget
        For i = _drawn.Count - 1 To 0 Step -1
            If _drawn(i).Bounds.Contains(p) Then Return _drawn(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tells the widgets of the last frame where the mouse is; only the topmost under it is over.
    ''' </summary>
    Public Shared Sub MouseMove(p As Point)
        Dim top As Widget = GetWidgetAt(p)
        For Each w In _drawn
            w.MouseMoved(p, w Is top)
        Next
    End Sub
End Class
