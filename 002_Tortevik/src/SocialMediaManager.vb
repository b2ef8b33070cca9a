' Posts diary entries to Facebook on a background worker and remembers which entries were posted
' successfully. Authorisation is requested on the calling thread, then the entry is handed to the
' worker. Its DoWork posts the entry, and its completion handler reports a failure in a message
' box. One shared worker means only one post can run at a time.
Imports Extensions.Online
Imports System.ComponentModel

Public Class SocialMediaManager
    Private Shared Facebook As New FacebookClient
    Private Shared SharedDiaryEntries As New List(Of DiaryManager.DiaryEntry)

    Public Shared ReadOnly Property PostingInProgress As Boolean
        Get
            Return FacebookPoster.IsBusy
        End Get
    End Property

    Public Shared Sub ShareDiaryEntryViaFacebook(ByVal de As DiaryManager.DiaryEntry)
        Dim auth As Boolean = Facebook.RequestAuthorisation
        If auth = False Then
            MessageBox.Show("An error occurred while trying to post this diary entry to Facebook.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' RunWorkerAsync throws if the worker is still busy, so callers should check
        ' PostingInProgress before sharing another entry.
        FacebookPoster.RunWorkerAsync(de)
    End Sub

    Public Shared Function CheckIfDiaryEntryAlreadyShared(ByVal de As DiaryManager.DiaryEntry)
        Return SharedDiaryEntries.Contains(de)
    End Function

    Private Shared WithEvents FacebookPoster As New BackgroundWorker
    Private Shared FirstPostDone As Boolean = False
    Private Shared Sub FacebookPoster_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles FacebookPoster.DoWork
        Dim d As DiaryManager.DiaryEntry = e.Argument
        Dim success As Boolean = False
        ' Only static entries are posted; any other entry type leaves success False, which the
        ' completion handler shows as an error.
        If TypeOf d Is DiaryManager.StaticDiaryEntry Then
            Dim de As DiaryManager.StaticDiaryEntry = d
            success = Facebook.PostComplexMessage(DateTime.Now.ToString("MMMM d, h:mmtt", InterfaceManager.DefaultCultureInfo), de.StaticText)
            If success = True Then SharedDiaryEntries.Add(d)
        End If
        ' The flag is reset whether the post succeeded or failed.
        d.SocialPostInProgress = False
        e.Result = success
    End Sub

    Private Shared Sub FacebookPoster_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles FacebookPoster.RunWorkerCompleted
        Dim success As Boolean = e.Result
        If success = False Then
            MessageBox.Show("An error occurred while trying to post this diary entry to Facebook.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        FirstPostDone = True
    End Sub
End Class
