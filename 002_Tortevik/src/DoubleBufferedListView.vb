Public Class DoubleBufferedListView
    Inherits ListView

    Public Sub New()
        MyBase.New()
        Me.DoubleBuffered = True
    End Sub

    ' This works for all situations, except when the cursor is resting on the control when a new item is
    ' added while the control has the focus.  In this case, no mouse move is detected, and the item is not
    ' color-coded.  
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Determine the item at the current cursor position
        Dim itemHit As ListViewItem = Me.GetItemAt(e.X, e.Y)
        If (itemHit IsNot Nothing) AndAlso (itemHit.Tag Is Nothing) Then
            Me.Invalidate(itemHit.Bounds)
            itemHit.Tag = "tagged"
        End If
        ' Call the base class method so that the event is fired
        MyBase.OnMouseMove(e)
    End Sub

    ' Once a color pattern has been set, this routine is needed to unset it when a redraw is executed.
    Protected Overrides Sub OnInvalidated(ByVal e As System.Windows.Forms.InvalidateEventArgs)
        ' Unset pattern for each item
        For Each itemInList As ListViewItem In MyBase.Items
            If itemInList Is Nothing Then
                Return
            Else
                itemInList.Tag = Nothing
            End If
        Next
        ' Call the base class method so that the event is fired
        MyBase.OnInvalidated(e)
    End Sub

    Protected Overrides Sub OnColumnWidthChanged(ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs)
        Me.Invalidate()
        MyBase.OnColumnWidthChanged(e)
    End Sub
End Class
