' Stand-in for the "Extensions" helper library, which cannot be had here. The game only
' imports the Extensions namespace (one empty placeholder module keeps that import valid)
' and uses Extensions.Online.FacebookClient, a sign-in service that here always refuses:
' RequestAuthorisation and PostComplexMessage answer False.

Namespace Extensions

    ''' <summary>Placeholder: no member of this namespace is used.</summary>
    Public Module ExtensionsPlaceholderModule
    End Module

End Namespace

Namespace Extensions.Online

    Public Class FacebookClient
        ''' <summary>False: sign-in is refused.</summary>
        Public Function RequestAuthorisation() As Boolean
            Return False
        End Function

        ''' <summary>False: nothing is posted.</summary>
        Public Function PostComplexMessage(title As String, message As String) As Boolean
            Return False
        End Function
    End Class

End Namespace
