''' <summary>
''' A tree view that drops background erasing by zeroing WM_ERASEBKGND messages before base
''' handling.
''' </summary>
Public Class DoubleBufferedTreeView
    Inherits TreeView
    <DebuggerStepThrough()>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = &H14& Then   ' WM_ERASEBKGND = 0x14
            m.Msg = 0
        End If
        MyBase.WndProc(m)
    End Sub
End Class
