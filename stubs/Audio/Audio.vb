' Stand-in for the audio libraries, which cannot be had here: the xWMA decoder that the game
' starts before any sound plays, and the sound device that plays the sounds. Nothing is heard:
' the device keeps what it was asked to play. Only the members the game calls.
Imports System.Collections.Generic

''' <summary>The decoder of the game's xWMA sound files.</summary>
Public Class xWMADecoder
    ''' <summary>Readies the decoder; the stand-in has nothing to ready.</summary>
    Public Shared Sub Initialise()
    End Sub
End Class

Namespace Audio

    ''' <summary>The sound output. Keeps every voice it was asked to play, in order.</summary>
    Public Class SoundDevice
        Implements IDisposable

        Public ReadOnly Played As New List(Of Voice)

        ''' <summary>Starts a sound (its file's bytes) at a volume from 0 to 1.</summary>
        Public Function Play(name As String, data As Byte(), volume As Single, looped As Boolean) As Voice
            Dim v As New Voice(name, looped) With {.Volume = volume}
            SyncLock Played
                Played.Add(v)
            End SyncLock
            Return v
        End Function

        ''' <summary>Stops every voice.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Played
                For Each v In Played
                    v.Stop()
                Next
            End SyncLock
        End Sub
    End Class

    ''' <summary>One sound playing. A looped voice plays until stopped; any other has ended at once.</summary>
    Public Class Voice
        Public ReadOnly Name As String
        Public ReadOnly Looped As Boolean
        Public Property Volume As Single
        Private _stopped As Boolean

        Public Sub New(name As String, looped As Boolean)
            Me.Name = name
            Me.Looped = looped
        End Sub

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return Looped AndAlso Not _stopped
            End Get
        End Property

        Public Sub [Stop]()
            _stopped = True
        End Sub
    End Class

End Namespace
