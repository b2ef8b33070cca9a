Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The game's embedded resources: the five fonts that InterfaceManager.LoadEmbeddedFonts reads,
    ''' embedded from My Project\Resources (placeholder DejaVu fonts, see README.txt there).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function GetFont(name As String) As Byte()
            Using s = GetType(Resources).Assembly.GetManifestResourceStream("Tortevik." & name & ".ttf"), m As New Global.System.IO.MemoryStream()
                s.CopyTo(m)
                Return m.ToArray()
            End Using
        End Function

        Friend ReadOnly Property jamesfajardo_ttf() As Byte()
            Get
                Return GetFont("jamesfajardo")
            End Get
        End Property

        Friend ReadOnly Property digitnew_ttf() As Byte()
            Get
                Return GetFont("digitnew")
            End Get
        End Property

        Friend ReadOnly Property typewriter_ttf() As Byte()
            Get
                Return GetFont("typewriter")
            End Get
        End Property

        Friend ReadOnly Property helenahand_ttf() As Byte()
            Get
                Return GetFont("helenahand")
            End Get
        End Property

        Friend ReadOnly Property paulson_ttf() As Byte()
            Get
                Return GetFont("paulson")
            End Get
        End Property
    End Module
End Namespace
