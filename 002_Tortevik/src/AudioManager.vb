''' <summary>
''' Plays the game's sound effects and the rain through the sound device. A sound is named by its
''' file in the sounds folder of the game's data, without the ".xma" extension; a sound whose file
''' is missing is silence. While a simulation run advances its minutes, sounds are recorded for
''' the replay that follows (EventsManager.AddBufferedAudioEvent) instead of playing at once.
''' </summary>
Public Class AudioManager

    ''' <summary>How loud a sound plays, in percent of full volume.</summary>
    Public Enum VolumeLevels
        Low = 25
        Medium = 50
        High = 75
        Full = 100
    End Enum

    ''' <summary>Sound plays only while this is True; it is cleared when the audio could not start.</summary>
    Public Shared Enabled As Boolean = True

    ''' <summary>The sound files by lowercased file name, such as "pistol.xma".</summary>
    Public Shared AudioAssets As New Dictionary(Of String, Object)

    Private Shared Device As New Audio.SoundDevice
    Private Shared RainVoice As Audio.Voice

    Shared Sub New()
        Dim folder As String = IO.Path.Combine(If(DataManager.DataFilePath, ""), "sounds")
        If IO.Directory.Exists(folder) Then
            For Each f In IO.Directory.GetFiles(folder)
                AudioAssets(IO.Path.GetFileName(f).ToLower) = IO.File.ReadAllBytes(f)
            Next
        End If
    End Sub

    ''' <summary>True during the live part of a simulation run, whose sounds belong to the replay.</summary>
    Private Shared ReadOnly Property IsRecording As Boolean
        Get
            Return EventsManager.IsSimulationRunning AndAlso Not EventsManager.IsBufferedSimulationMode
        End Get
    End Property

    ''' <summary>
    ''' Plays a sound.
    ''' </summary>
    ''' <param name="wait">Returns only once the sound has finished</param>
    ''' <param name="immediate">Plays at once even while a simulation run records its sounds</param>
    ''' <param name="looped">Repeats the sound until CleanUp</param>
    Public Shared Sub Play(name As String, Optional volume As VolumeLevels = VolumeLevels.Full, Optional wait As Boolean = False, Optional immediate As Boolean = False, Optional looped As Boolean = False)
        If IsRecording And Not immediate Then
            EventsManager.AddBufferedAudioEvent(name, wait, -1, volume, False, looped)
            Exit Sub
        End If
        Dim v As Audio.Voice = Start(name, volume, looped)
        Do While wait AndAlso Not looped AndAlso v IsNot Nothing AndAlso v.IsPlaying
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Plays a sound after delayMs milliseconds, without waiting for it.
    ''' </summary>
    Public Shared Sub QueuePlay(name As String, Optional delayMs As Integer = 0, Optional volume As VolumeLevels = VolumeLevels.Full, Optional looped As Boolean = False)
        If IsRecording Then
            EventsManager.AddBufferedAudioEvent(name, False, delayMs, volume, False, looped)
            Exit Sub
        End If
        Task.Delay(delayMs).ContinueWith(Sub(t) Play(name, volume, False, True, looped))
    End Sub

    ''' <summary>
    ''' Stops every sound.
    ''' </summary>
    Public Shared Sub CleanUp()
        Device.Dispose()
    End Sub

    ''' <summary>
    ''' Starts the rain loop and fades it in: light rain, or heavy rain for a storm. Rain already
    ''' falling fades out.
    ''' </summary>
    Public Shared Sub FadeInRain(light As Boolean)
        FadeOutRain()
        RainVoice = Start(If(light, "rain_light", "rain_heavy"), VolumeLevels.Medium, True)
        If RainVoice Is Nothing Then Exit Sub
        Dim target As Single = RainVoice.Volume
        RainVoice.Volume = 0
        Fade(RainVoice, target)
    End Sub

    Public Shared Sub FadeOutRain()
        Fade(RainVoice, 0)
        RainVoice = Nothing
    End Sub

    Public Shared Sub PlayStormStart()
        Play("storm_start", VolumeLevels.Full, False, True, False)
    End Sub

    Public Shared Sub PlayThunderClose()
        Play("thunder_close", VolumeLevels.Full, False, True, False)
    End Sub

    ''' <summary>
    ''' The voice of a sound started on the device, or Nothing when sound is off or the sound is
    ''' missing.
    ''' </summary>
    Private Shared Function Start(name As String, volume As VolumeLevels, looped As Boolean) As Audio.Voice
        Dim data As Object = Nothing
        If Not Enabled OrElse GameManager.GameOptions.DisableSound OrElse Not AudioAssets.TryGetValue(name.ToLower & ".xma", data) Then Return Nothing
        Return Device.Play(name, data, volume / 100, looped)
    End Function

    ''' <summary>
    ''' Takes the voice's volume to target in 20 steps over two seconds; a voice faded to 0 stops.
    ''' </summary>
    Private Shared Sub Fade(v As Audio.Voice, target As Single)
        If v Is Nothing Then Exit Sub
        Task.Run(Sub()
                     Dim from As Single = v.Volume
                     For i = 1 To 20
                         Threading.Thread.Sleep(100)
                         v.Volume = from + (target - from) * i / 20
                     Next
                     If target = 0 Then v.Stop()
                 End Sub)
    End Sub

End Class
