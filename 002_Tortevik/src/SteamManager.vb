' Bridges the game to Steam achievements through Steam4NET. GetUserStatsInterface connects a
' client, pipe, user and user-stats interface, caches them in shared fields and wraps them in a
' UserStatsWrapper, and Initialise marks Steam ready only if that wrapper is valid. Achievement
' calls only queue names in the wrapper. Its one-shot timer and background worker later request
' current stats, wait for the stats callback, apply clears and sets and store the result. CleanUp
' disposes the cached wrapper, which stops that loop and releases the pipe.
Imports Steam4NET
Imports System.Timers
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class SteamManager
    ''' <summary>
    ''' Holds the Steam handles for one connection plus two queues of pending achievement names,
    ''' flushed by a timer-driven worker loop until disposal.
    ''' </summary>
    Public Class UserStatsWrapper
        Implements IDisposable

        ''' <summary>
        ''' A one-shot 500 ms timer that is restarted only when the worker finishes, so ticks never
        ''' overlap a running worker.
        ''' </summary>
        Private WithEvents timer As New Timers.Timer(500.0)
        Private WithEvents steamworker As New BackgroundWorker
        Private _state As ISteamUserStats002 = Nothing
        Private _client As ISteamClient012 = Nothing
        Private _id As UInteger = Nothing
        Private _user As Integer = Nothing
        Private _pipe As Integer = Nothing

        Public Sub New(ByVal state As ISteamUserStats002, ByVal client As ISteamClient012, ByVal id As UInteger, ByVal u As Integer, ByVal p As Integer)
            _state = state
            _client = client
            _id = id
            _user = u
            _pipe = p
            timer.AutoReset = False
            ' Wrappers built without a stats interface never start the timer, so anything queued
            ' on them is never sent.
            If state IsNot Nothing Then timer.Start()
        End Sub

        Enum AchievementRequests As Integer
            Complete = 0
            Clear = 1
        End Enum

        ''' <summary>
        ''' Callers write these lists and the worker thread drains them, so every access is wrapped
        ''' in SyncLock on the list itself.
        ''' </summary>
        Private AchievementsToSet As New Generic.List(Of String)
        Private AchievementsToClear As New Generic.List(Of String)

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not (_state Is Nothing)
            End Get
        End Property

        Private Sub timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer.Elapsed
            If Not disposedValue Then steamworker.RunWorkerAsync()
        End Sub

        Private Sub steamworker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles steamworker.DoWork
            ' The constructor starts the timer before Initialise sets the shared _initialised
            ' flag, so early ticks do nothing and the queues simply wait for a later tick.
            If _initialised = True Then
                Try
                    Dim numRequests As Integer = 0
                    SyncLock AchievementsToClear
                        numRequests += AchievementsToClear.Count
                    End SyncLock
                    SyncLock AchievementsToSet
                        numRequests += AchievementsToSet.Count
                    End SyncLock
                    If numRequests > 0 Then
                        _state.RequestCurrentStats(_id)
                        ' Stats must be received before achievements can be read or changed. If
                        ' the callback reports a failure, the method exits with both queues
                        ' intact, so the same requests are retried on the next tick.
                        If Not WaitForCallback() Then Exit Sub
                        Dim a As Boolean = False
                        SyncLock AchievementsToClear
                            For Each request As String In AchievementsToClear
                                _state.GetAchievement(_id, request, a)
                                ' Names are cleared only if currently achieved and set only if not
                                ' yet achieved. Clears run before sets, so a name queued both ways
                                ' is cleared first and then considered for setting.
                                If a = True Then _state.ClearAchievement(_id, request)
                            Next
                            AchievementsToClear.Clear()
                        End SyncLock
                        SyncLock AchievementsToSet
                            For Each request As String In AchievementsToSet
                                _state.GetAchievement(_id, request, a)
                                If a = False Then _state.SetAchievement(_id, request)
                            Next
                            AchievementsToSet.Clear()
                        End SyncLock
                        _state.StoreStats(_id)
                    End If
                Catch ex As Exception When DebugManager.InternalDebugOptions.UseVisualStudioDebugging = True
                    Throw ex
                End Try
            End If
        End Sub

        Private Sub steamworker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles steamworker.RunWorkerCompleted
            ' Restarting here keeps the polling loop alive after every run, including one that
            ' threw, until Dispose sets disposedValue.
            If Not disposedValue Then timer.Start()
        End Sub

        Private Sub QueueAchievementRequest(ByVal name As String, ByVal request As AchievementRequests)
            Select Case request
                Case AchievementRequests.Complete
                    SyncLock AchievementsToSet
                        AchievementsToSet.Add(name)
                    End SyncLock
                Case AchievementRequests.Clear
                    SyncLock AchievementsToClear
                        AchievementsToClear.Add(name)
                    End SyncLock
            End Select
        End Sub

        ''' <summary>
        ''' Drains callbacks from the pipe, freeing each one, until a callback with id 1101 arrives
        ''' for the connected user and this app. An OK result returns True, and any other result
        ''' returns False. Unmatched callbacks are discarded, and the method sleeps 100 ms between
        ''' drains with no time limit.
        ''' </summary>
        Private Function WaitForCallback() As Boolean
            Dim CurrentCallback As New CallbackMsg_t()
            Dim success As Boolean = False
            While success = False
                While success = False AndAlso Steamworks.GetCallback(_pipe, CurrentCallback)
                    If CurrentCallback.m_iCallback = 1101 Then
                        Dim msg As New UserStatsReceived_t()
                        msg = CType(Marshal.PtrToStructure(CurrentCallback.m_pubParam, GetType(UserStatsReceived_t)), UserStatsReceived_t)
                        If CType(msg.m_steamIDUser, CSteamID) = _connectedUser.GetSteamID() And msg.m_nGameID = _connectedUtils.GetAppID() Then
                            If (msg.m_eResult = EResult.k_EResultOK) Then
                                success = True
                            Else
                                ' The early return skips the free at the bottom of the loop, so
                                ' the callback is freed here.
                                Steamworks.FreeLastCallback(_pipe)
                                Return False
                            End If
                        End If
                    End If
                    Steamworks.FreeLastCallback(_pipe)
                End While
                Threading.Thread.Sleep(100)
            End While
            Return success
        End Function

        Public Sub CompleteAchievement(ByVal achievementName As String)
            ' The enabled flag is checked only when queuing; names already queued are still
            ' flushed after DisableAchievements.
            If _enabled = True Then QueueAchievementRequest(achievementName, AchievementRequests.Complete)
        End Sub

        Public Sub ClearAchievement(ByVal achievementName As String)
            If _enabled = True Then QueueAchievementRequest(achievementName, AchievementRequests.Clear)
        End Sub

        Public Sub IncrementAchievement(ByVal achievementName As String)

        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Stopping the timer and releasing the user and pipe ends the flush loop; wrappers
            ' built without a client have nothing to release.
            If Not Me.disposedValue Then
                timer.Stop()
                timer.Dispose()
                steamworker.Dispose()
                If Not _client Is Nothing Then
                    _client.ReleaseUser(_pipe, _user)
                    _client.BReleaseSteamPipe(_pipe)
                    _client.BShutdownIfAllPipesClosed()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' The interfaces are cached across calls, so later connection attempts reuse them instead of
    ''' requesting new ones.
    ''' </summary>
    Private Shared _connectedClient As ISteamClient012
    Private Shared _connectedUser As ISteamUser016
    Private Shared _connectedUserStats As ISteamUserStats002
    Private Shared _connectedUtils As ISteamUtils005
    Private Shared _initialised As Boolean = False
    Private Shared _appID As UInteger = Nothing
    Private Shared _storedWrapper As UserStatsWrapper = Nothing
    Private Shared _enabled As Boolean = True
    Private Shared AchievementsList() As String = {"ZD_DILEMMA_AMPUTATEWIN", "ZD_DILEMMA_BEATGIRLFAMILY", "ZD_DILEMMA_BEATMOB", "ZD_DILEMMA_BEATZOMBIE", "ZD_DILEMMA_BEATZOMBIEALONE", "ZD_DILEMMA_LAMBTOMOB", "ZD_DILEMMA_VACCINEWORKED", "ZD_WIN_NOSURVIVORS7DAYS", "ZD_WIN_REPAIR", "ZD_WIN_REPAIR_WITH5", "ZD_WIN_RESCUE", "ZD_WIN_RESCUE_WITH5"}


    Public Shared Sub DisableAchievements()
        _enabled = False
    End Sub

    Public Shared Sub EnableAchievements()
        _enabled = True
    End Sub

    Public Shared ReadOnly Property Enabled As Boolean
        Get
            Return _enabled
        End Get
    End Property

    Public Shared ReadOnly Property Initialised As Boolean
        Get
            Return _initialised
        End Get
    End Property

    Public Shared Sub FastCompleteAchievement(ByVal achievementName As String)
        ' Ignored outside the Steam distribution or while achievements are disabled.
        If Core.Distribution <> Core.DistributionIdentifier.Steam OrElse _enabled = False Then Exit Sub
        ' This may return an unconnected wrapper, in which case the name is queued but never sent.
        Dim ustats As UserStatsWrapper = GetUserStatsInterface()
        ustats.CompleteAchievement(achievementName)
    End Sub

    Public Shared Sub ClearAllAchievements()
        If Core.Distribution <> Core.DistributionIdentifier.Steam OrElse _enabled = False Then Exit Sub
        Dim ustats As UserStatsWrapper = GetUserStatsInterface()
        For Each s As String In AchievementsList
            ustats.ClearAchievement(s)
        Next
    End Sub

    Public Shared Sub CleanUp()
        If _storedWrapper IsNot Nothing Then
            Try
                _storedWrapper.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads Steamworks and builds the wrapper until one attempt succeeds. After a failure the next
    ''' call tries again, and after a success it just returns True.
    ''' </summary>
    Public Shared Function Initialise() As Boolean
        If _initialised = False Then
            If Steamworks.Load() = True Then
                _initialised = (GetUserStatsInterface.IsValid)
            End If
        End If
        Return _initialised
    End Function

    ''' <summary>
    ''' Returns the cached wrapper when one exists. Otherwise it walks client, pipe, user, user
    ''' stats and app id in order. At the first missing piece it returns a fresh handle-less wrapper
    ''' whose IsValid is False and which is not cached, so the next call retries.
    ''' </summary>
    Public Shared Function GetUserStatsInterface() As SteamManager.UserStatsWrapper
        If _storedWrapper IsNot Nothing Then Return _storedWrapper
        Dim wrapper As New SteamManager.UserStatsWrapper(Nothing, Nothing, _appID, Nothing, Nothing)
        Dim _pipe As Integer = Nothing
        Dim _user As Integer = Nothing
        Dim _stats As ISteamUserStats002 = Nothing
        Dim _client As ISteamClient012 = Nothing
        If _connectedClient Is Nothing Then
            _connectedClient = Steamworks.CreateInterface(Of ISteamClient012)()
        End If
        _client = _connectedClient
        If _client Is Nothing Then Return wrapper
        _pipe = _client.CreateSteamPipe
        ' A pipe or user handle of zero is treated as a failure to connect.
        If _pipe = 0 Then Return wrapper
        _user = _client.ConnectToGlobalUser(_pipe)
        If _user = 0 Then Return wrapper
        If _connectedUser Is Nothing Then
            _connectedUser = _client.GetISteamUser(Of ISteamUser016)(_user, _pipe)
        End If
        If _connectedUser Is Nothing Then Return wrapper
        If _connectedUserStats Is Nothing Then
            _connectedUserStats = _client.GetISteamUserStats(Of ISteamUserStats002)(_user, _pipe)
        End If
        _stats = _connectedUserStats
        If _stats Is Nothing Then Return wrapper
        Dim id As UInteger = 0
        ' The app id is read from the utils interface once and kept in _appID for later wrappers.
        If _appID = 0 Then
            If _connectedUtils Is Nothing Then
                _connectedUtils = _client.GetISteamUtils(Of ISteamUtils005)(_pipe)
            End If
            Dim utils As ISteamUtils005 = _connectedUtils
            If utils Is Nothing Then Return wrapper
            _appID = utils.GetAppID()
        End If
        id = _appID
        ' Only a fully connected wrapper is cached, and its constructor starts the flush timer.
        _storedWrapper = New SteamManager.UserStatsWrapper(_stats, _client, id, _user, _pipe)
        Return _storedWrapper
    End Function
End Class
