' Holds the game's debug switches, a simple stopwatch and the logging path. Log.Write appends a
' timestamped line to log.txt and adds the message to a shared queue under a lock. A 25 ms timer,
' started by Initialise, drains that queue. Each queued entry goes to _commitError, which echoes
' it to the debug window and shows a dialog for alert entries. A separate rolling buffer of raw
' lines is written to error.txt on demand, and ErrorReporter turns collected checks into one
' thrown exception.
Imports System.IO
Imports System.Text
Imports Tortevik.LocationManager

Public Class DebugManager
    ''' <summary>
    ''' The Location and Safehouse groups mirror each other, but the EditingMode property below only
    ''' ever returns None.
    ''' </summary>
    Public Enum EditingModes
        None

        LocationAddDoor
        LocationAddWindow
        LocationAddRoom
        LocationRemoveObjects
        LocationEditDescriptions
        LocationLinkingMode
        LocationDelinkingMode

        SafehouseAddDoor
        SafehouseAddWindow
        SafehouseAddRoom
        SafehouseRemoveObjects
        SafehouseEditDescriptions
        SafehouseLinkingMode
        SafehouseDelinkingMode
    End Enum

    Public Class InternalDebugOptions
        Public Shared Property UseVisualStudioDebugging As Boolean = False
        Public Shared Property SpecialDebugMode As Boolean = False
        Public Shared Property DeveloperMode As Boolean = False
        Public Shared RetailDebugMode As Boolean = False
        Public Shared Property FakeNewVersion As Boolean = False
    End Class

    ''' <summary>
    ''' Within this class, only DisableDebugOutput is read, by Log.Write, to keep non-alert messages
    ''' out of the queue.
    ''' </summary>
    Public Class GeneralDebugOptions
        Public Shared Property SimOneTick As Boolean
        Public Shared Property AttackSurvivorLocationOnly As Boolean
        Public Shared Property DisableBattleMap As Boolean
        Public Shared Property DisableCombat As Boolean
        Public Shared Property DisableDilemmas As Boolean
        Public Shared Property DisableDebugUpdates As Boolean
        Public Shared Property DebugDilemma As EventsManager.Dilemma = Nothing
        Public Shared Property DisableEvents As Boolean
        Public Shared Property DisableDebugOutput As Boolean
        Public Shared Property DrawWidgetDebug As Boolean
        Public Shared Property DisableInjuries As Boolean
        Public Shared Property RestartOnNextDiaryFadeEnd As Boolean
    End Class

    Public Class TownMapDebugOptions
        Public Shared Property DrawCollision As Boolean = False
        Public Shared Property DrawTownBits As Boolean = False
        Public Shared Property DrawSurvivorGroups As Boolean
        Public Shared Property DrawZombieCounts As Boolean = False
        Public Shared Property DrawNoise As Boolean = False
        Public Shared Property MakeNoise As Boolean = False
        Public Shared Property SpotAllZombies As Boolean
        Public Shared Property PlotCircle As Boolean
        Public Shared Property SetMapSymbols As Boolean
    End Class

    ''' <summary>
    ''' One shared stopwatch serves every caller, so starting a new measurement discards any
    ''' measurement already in progress.
    ''' </summary>
    Public Class Benchmarking
        Private Shared Watch As New Stopwatch

        Public Shared Sub Start()
            ' Stopping and resetting first makes each run count from zero instead of adding to the
            ' previous total.
            Benchmarking.Watch.Stop()
            Benchmarking.Watch.Reset()
            Benchmarking.Watch.Start()
        End Sub
        Public Shared Sub [Stop]()
            Benchmarking.Watch.Stop()
        End Sub
        Public Shared Function GetElapsedTime() As String
            ' Elapsed is read live, so calling this before Stop reports the time that is still
            ' running.
            Return "[Assert] Benchmark result: " & Benchmarking.Watch.Elapsed.ToString
        End Function
    End Class

    Public Class Log
        ''' <summary>
        ''' Rolling buffer of the most recent raw messages, guarded by locking on the list itself.
        ''' </summary>
        Private Shared RawLog As New List(Of String)

        ''' <summary>
        ''' Appends the message to log.txt, which CreateErrorLog rotates at 1 MiB, and queues it
        ''' for the debug window's output, which LogTimer empties. An alert is queued with the
        ''' marker that makes _commitError show it in a dialog; Disable output stops the rest.
        ''' </summary>
        Public Shared Sub Write(message As String, Optional generateAlert As Boolean = False)
            ' Locking on the queue also serialises the file append, so two threads never open
            ' log.txt at once.
            SyncLock queuedErrors
                Try
                    Using writer As StreamWriter = CreateErrorLog()
                        writer.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message)
                    End Using
                Catch
                End Try
                If generateAlert Then
                    ' Alerts are queued even when debug output is disabled; _commitError strips
                    ' this seven-character suffix before display.
                    queuedErrors.Add(message & "#$@!@#$")
                ElseIf GeneralDebugOptions.DisableDebugOutput = False Then
                    queuedErrors.Add(message)
                End If
            End SyncLock
        End Sub
        Public Shared Sub WriteRaw(message As String)
            SyncLock RawLog
                ' Caps the buffer at 128 entries: the 129th call drops the oldest line before
                ' adding the new one.
                If RawLog.Count > 127 Then RawLog.RemoveAt(0)
                RawLog.Add(message)
            End SyncLock
        End Sub
        Public Shared Sub CommitRawLog()
            SyncLock RawLog
                If RawLog.Count > 0 Then
                    ' Overwrites error.txt with the buffered lines, oldest first; with an empty
                    ' buffer the file is left untouched.
                    File.WriteAllLines(DataManager.GameUserDataPath & "\error.txt", RawLog.ToArray)
                End If
                RawLog.Clear()
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Callers submit named values and free-text results, then call GenerateReportAndThrowError
    ''' once to get a single exception describing every problem found.
    ''' </summary>
    Public Class ErrorReporter
        Private errorName As String = ""
        Private checkForNulls As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Private manualResults As List(Of String) = New List(Of String)

        Public Sub New(name As String)
            errorName = name
        End Sub

        Public Sub SubmitForNullCheck(variableName As String, value As Object)
            ' The first value submitted under a name wins; later submissions with the same name
            ' are ignored.
            If checkForNulls.ContainsKey(variableName) = False Then
                checkForNulls.Add(variableName, value)
            End If
        End Sub
        Public Sub SubmitManualCheck(result As String)
            manualResults.Add(result)
        End Sub

        Public Sub GenerateReportAndThrowError()
            Dim b As New System.Text.StringBuilder
            b.AppendLine("Error report: " & errorName)
            b.AppendLine("Game version: " & Core.GameVersion)
            b.AppendLine("Is saved game: " & DataManager.IsPlayingSavedGame.ToString)

            Dim nullErrorDetected As Boolean = False

            'Check for nulls
            For Each varName In checkForNulls.Keys
                Dim varObj As Object = checkForNulls(varName)
                If varObj Is Nothing Then
                    b.AppendLine("Variable " & varName & " is null.")
                    nullErrorDetected = True
                End If
            Next
            If nullErrorDetected = False Then
                b.AppendLine("No null values were found from " & checkForNulls.Count.ToString & " record(s).")
            End If
            b.AppendLine()

            For Each result In manualResults
                b.AppendLine(result)
            Next
            ' Throws only if a null was found or any manual result was submitted; for example, two
            ' non-null values and no manual results returns normally and the report is discarded.
            If nullErrorDetected Or manualResults.Count > 0 Then
                'Throw the error
                Throw New Exception(b.ToString)
            End If
        End Sub
    End Class

    Private Shared errorLogPath As String = ""

    Private Shared firstError As Boolean = False
    Private Shared queuedErrors As New List(Of String)
    Private Shared WithEvents LogTimer As New Timer
    Private Shared Sub LogTimerTick(sender As Object, e As EventArgs) Handles LogTimer.Tick
        If queuedErrors.Count > 0 Then
            ' Stopping the timer while draining prevents a re-entrant tick, such as one delivered
            ' while a modal MsgBox in _commitError is open.
            LogTimer.Stop()
            Try
                Dim L1 As New List(Of String)
                ' The queue is copied and cleared under the lock, so writers are not blocked while
                ' entries are displayed.
                SyncLock queuedErrors
                    L1.AddRange(queuedErrors)
                    queuedErrors.Clear()
                End SyncLock
                For Each i In L1
                    ' Each entry is committed separately, so one failure does not lose the rest of
                    ' the batch.
                    Try
                        DebugManager._commitError(i)
                    Catch

                    End Try
                Next
            Catch

            End Try
            LogTimer.Start()
        End If
    End Sub
    Public Shared Sub Initialise()
        ' The queue is drained only after Initialise has run; until then, messages accumulate in
        ' queuedErrors.
        LogTimer.Interval = 25
        LogTimer.Start()
        ' A developer gets the debug window from the start.
        If InternalDebugOptions.DeveloperMode Then
            InterfaceManager.Debugger = New DebugWindow
            InterfaceManager.Debugger.Show()
        End If
    End Sub

    Private Shared Sub _commitError(errorString As String)
        Dim ErrorTitle As Boolean = False
        If errorString.EndsWith("#$@!@#$") Then
            ErrorTitle = True
            ' Removes exactly the marker appended by Log.Write, because the marker is seven
            ' characters long.
            errorString = errorString.Substring(0, errorString.Length - 7)
        End If
        ' Every displayed message ends with a period; "Load failed" becomes "Load failed.".
        If errorString.EndsWith(".") = False Then errorString &= "."

        If DebugManager.firstError = False Then
            DebugManager.firstError = True
        End If

        If InterfaceManager.Debugger IsNot Nothing Then
            InterfaceManager.Debugger.WriteLine(errorString)
        End If
        ' Only alert entries interrupt the user: they get a critical dialog, and the text is then
        ' copied to the clipboard.
        If ErrorTitle Then
            MsgBox(errorString, MsgBoxStyle.Critical, "Exception occurred during simulation")
            Clipboard.SetText(errorString)
            MsgBox("Error has been copied to clipboard.")
        End If
    End Sub
    ''' <summary>
    ''' Returns an open writer that the caller must dispose; Log.Write does this with Using.
    ''' </summary>
    Private Shared Function CreateErrorLog() As StreamWriter
        DebugManager.errorLogPath = DataManager.GameUserDataPath & "\log.txt"

        If File.Exists(DebugManager.errorLogPath) = False Then
            Return File.CreateText(DebugManager.errorLogPath)
        Else
            Dim finfo As New FileInfo(DebugManager.errorLogPath)
            ' Rotation threshold is 1 MiB; for example, a 1,048,576-byte log.txt is renamed to
            ' log.old.txt, replacing any older copy, and a fresh empty log.txt is created.
            If finfo.Length >= 1048576 Then
                If File.Exists(DataManager.GameUserDataPath & "\log.old.txt") Then
                    File.Delete(DataManager.GameUserDataPath & "\log.old.txt")
                End If
                File.Move(DebugManager.errorLogPath, DataManager.GameUserDataPath & "\log.old.txt")
                Return File.CreateText(DebugManager.errorLogPath)
            Else
                ' Below the threshold, the existing file is opened in append mode.
                Return New StreamWriter(DebugManager.errorLogPath, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Pass-through to LocationManager.CurrentLocation, so setting it changes the current location
    ''' for the whole game.
    ''' </summary>
    Public Shared Property EditingLocation As LocationManager.Location
        Set(value As LocationManager.Location)
            LocationManager.CurrentLocation = value
        End Set
        Get
            Return LocationManager.CurrentLocation
        End Get
    End Property

    Private Shared _editingMode As EditingModes

    Private Shared _editinglocation As Location
    Public Shared Sub HaltExecution()
    End Sub

    Public Shared ReadOnly Property ShowDebugLines As Boolean
        Get
            ' The trailing AndAlso False makes this always return False, whether or not a debug
            ' window exists.
            Return InterfaceManager.Debugger IsNot Nothing AndAlso False
        End Get
    End Property

    Public Shared ReadOnly Property EditingMode As EditingModes
        Get
            Return EditingModes.None
        End Get
    End Property


    Public Shared DebugRenderText As String = ""

    Public Class InternalInformation
        ''' <summary>
        ''' Writes a numbered list of audio asset keys to the log, starting at 1. Every ".xma"
        ''' occurrence is removed from each name, and the lines are non-alert, so DisableDebugOutput
        ''' keeps them out of the window but not out of log.txt.
        ''' </summary>
        Public Shared Sub OutputAvailableSoundEffectNames()
            DebugManager.Log.Write("Available effect names:", False)
            Dim indx As Integer = 1
            Dim myName As String
            For Each sndName In AudioManager.AudioAssets.Keys
                myName = indx.ToString & ". " & sndName.Replace(".xma", "")
                DebugManager.Log.Write(myName, False)
                indx += 1
            Next
        End Sub
    End Class

    Public Shared Sub AddDebugRenderText(text As String)

    End Sub
End Class
