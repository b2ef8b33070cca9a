' StateInformation.LoadState copies saved-game values in here. Each index defaults to -1 and the
' mode defaults to Rescue.
Partial Public Class GameManager

    Public Class SaveGameValueStorage

        Public Shared Property LastLocationSelected As Integer = -1
        Public Shared Property StartingLocation As Integer = -1
        Public Shared Property CurrentDiaryPage As Integer = -1

        Public Shared Property GameMode As GameModes = GameModes.Rescue

    End Class

End Class
