''' <summary>
''' The sounds the scripts play, from the game's data through AudioManager to the sound device.
''' </summary>
Public Class AudioTests

    <Fact>
    Public Sub AScriptsSoundReachesTheSoundDevice()
        GameState.Time.Now = New Date(2014, 6, 1, 5, 0, 0)
        ' The periodic event's trigger, found by its name as the scripts' loader finds it.
        Dim scripts = Reflection.Assembly.LoadFrom(IO.Path.Combine(Windows.Forms.Application.StartupPath, "Scripts.dll"))
        Dim onTrigger = scripts.GetTypes.Select(Function(t) t.GetMethod("PeriodicEvent_AmbientSoundsGlobal_OnTrigger")).Single(Function(m) m IsNot Nothing)
        onTrigger.Invoke(Nothing, {GameState.Time.Now})
        Dim played As List(Of Audio.Voice) = EditorTests.Member(EditorTests.Member(GetType(AudioManager), "Device"), "Played")
        Assert.Equal({"amb_2_birds"}, played.Select(Function(v) v.Name))
    End Sub

End Class
