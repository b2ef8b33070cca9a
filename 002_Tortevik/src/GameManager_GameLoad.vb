Partial Public Class GameManager

    ''' <summary>
    ''' Creates the worker that NewGame starts for both new games and loads.
    ''' </summary>
    Shared Sub New()
        GameLoadWorker = New System.ComponentModel.BackgroundWorker
    End Sub

    ''' <summary>
    ''' Runs the PostLoadState that a loaded object's own type declares, once the whole saved game
    ''' has been read, so that it can resolve the indexes it kept into the loaded lists and map.
    ''' </summary>
    Public Shared Sub InvokePostLoad(obj As Object)
        obj.GetType.GetMethod("PostLoadState", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)?.Invoke(Nothing, New Object() {obj})
    End Sub

End Class
