' Keeps two shared display sizes and a shared enabled flag.
Imports SlimDX, SlimDX.Direct3D9, SlimDX.Windows

Public Class DisplayManager

    Private Shared OriginalResolution, GameResolution As Drawing.Size
    Private Shared Enabled As Boolean

    ''' <summary>
    ''' Clears the flag only; both stored sizes stay unchanged.
    ''' </summary>
    Public Shared Sub DisableGameResolution()
        Enabled = False
    End Sub
End Class
