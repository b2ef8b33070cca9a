' Stand-in for Steam4NET, the Steamworks wrapper, which cannot be had here: it behaves as
' when Steam is not running. Steamworks.Load answers False, and every other member exists
' with the game's call-site signature and answers Nothing, False or 0.
Imports System.Runtime.InteropServices

Namespace Steam4NET

    ''' <summary>
    ''' CSteamID is the only type here that holds state: a 64-bit id, compared by value, where
    ''' Nothing equals only Nothing. CreateInterface and the Get methods of the client give Nothing,
    ''' so a caller never gets a user, stats or utils object to call further members on.
    ''' </summary>
    Public Enum EResult
        k_EResultOK = 1
        k_EResultFail = 2
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure CallbackMsg_t
        Public m_hSteamUser As Integer
        Public m_iCallback As Integer
        Public m_pubParam As IntPtr
        Public m_cubParam As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure UserStatsReceived_t
        Public m_nGameID As ULong
        Public m_eResult As EResult
        Public m_steamIDUser As ULong
    End Structure

    Public Class CSteamID
        Private ReadOnly _id As ULong

        Public Sub New(id As ULong)
            _id = id
        End Sub

        Public Function ConvertToUint64() As ULong
            Return _id
        End Function

        Public Shared Widening Operator CType(id As ULong) As CSteamID
            Return New CSteamID(id)
        End Operator

        Public Shared Operator =(a As CSteamID, b As CSteamID) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a._id = b._id
        End Operator

        Public Shared Operator <>(a As CSteamID, b As CSteamID) As Boolean
            Return Not (a = b)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As CSteamID = TryCast(obj, CSteamID)
            Return other IsNot Nothing AndAlso other._id = _id
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _id.GetHashCode()
        End Function
    End Class

    Public NotInheritable Class Steamworks
        Private Sub New()
        End Sub

        ''' <summary>False: Steam is not running.</summary>
        Public Shared Function Load() As Boolean
            Return False
        End Function

        Public Shared Function CreateInterface(Of T As Class)() As T
            Return Nothing
        End Function

        Public Shared Function GetCallback(pipe As Integer, ByRef callbackMsg As CallbackMsg_t) As Boolean
            Return False
        End Function

        Public Shared Function FreeLastCallback(pipe As Integer) As Boolean
            Return False
        End Function
    End Class

    Public Class ISteamClient012
        Public Function CreateSteamPipe() As Integer
            Return 0
        End Function

        Public Function ConnectToGlobalUser(pipe As Integer) As Integer
            Return 0
        End Function

        Public Function GetISteamUser(Of T As Class)(user As Integer, pipe As Integer) As T
            Return Nothing
        End Function

        Public Function GetISteamUserStats(Of T As Class)(user As Integer, pipe As Integer) As T
            Return Nothing
        End Function

        Public Function GetISteamUtils(Of T As Class)(pipe As Integer) As T
            Return Nothing
        End Function

        Public Sub ReleaseUser(pipe As Integer, user As Integer)
        End Sub

        Public Function BReleaseSteamPipe(pipe As Integer) As Boolean
            Return False
        End Function

        Public Function BShutdownIfAllPipesClosed() As Boolean
            Return False
        End Function
    End Class

    Public Class ISteamUser016
        Public Function GetSteamID() As CSteamID
            Return Nothing
        End Function
    End Class

    Public Class ISteamUserStats002
        Public Function RequestCurrentStats(gameID As ULong) As Boolean
            Return False
        End Function

        Public Function GetAchievement(gameID As ULong, name As String, ByRef achieved As Boolean) As Boolean
            achieved = False
            Return False
        End Function

        Public Function SetAchievement(gameID As ULong, name As String) As Boolean
            Return False
        End Function

        Public Function ClearAchievement(gameID As ULong, name As String) As Boolean
            Return False
        End Function

        Public Function StoreStats(gameID As ULong) As Boolean
            Return False
        End Function
    End Class

    Public Class ISteamUtils005
        Public Function GetAppID() As UInteger
            Return 0
        End Function
    End Class

End Namespace
