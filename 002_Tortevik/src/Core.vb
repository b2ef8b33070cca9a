' Keeps application-wide state (the shared RND generator, version strings and the distribution
' channel) together with startup checks and usage and crash reporting. CheckRequirements checks
' the script library and its hash, warns about small screens and starts audio. IsRestarting reads
' and clears a persisted flag that QueueRestart sets. CheckForUpdates pings a tracking endpoint
' and, for stand-alone builds, reads the newest version. SubmitCrashReport and
' SubmitTrackerResults hand work to two background workers that build XML, deflate, Base64-encode
' and percent-escape it, then POST it as a form field; each worker reports success only when the
' server replies exactly "SUCCESS".
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows.Forms.Screen
Imports System.Linq
Imports System.Xml
Imports System.ComponentModel

''' <summary>
''' Module members are shared and reachable without qualification, so every field below is
''' process-wide state touched from both the UI thread and the submission workers.
''' </summary>
Module Core

    'MASSIVE APPLICATION-WIDE INSTANCE OF THE RANDOM CLASS!!!
    Public RND As New CMWC

    'Game version for non-release builds is stored here
    Public InternalGameVersion As String = "1.2.31"
    ''' <summary>
    ''' Both reports send this value, so changing it changes the version the server records.
    ''' </summary>
    Public GameVersion As String = InternalGameVersion
    ''' <summary>
    ''' Starts at the running version and is replaced only by CheckForUpdates when the update
    ''' document has a version node; every failure or skipped check leaves it unchanged.
    ''' </summary>
    Public LatestVersion As String = InternalGameVersion

    Friend Scar As String = "Watermark"

    '======================================================================================================================================
    'ATTRIBUTES AND ENUMERATIONS

    'Flags a type (either a class or struct) as containing gameplay-defining info and thus must be serialised in a mod
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct)> _
    Public Class GameObject
        Inherits Attribute
    End Class

    'Items flagged with this will not be automatically indexed by the SaveManager
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> _
    Public Class DoNotSave
        Inherits Attribute
    End Class

    'Items flagged with this will be saved in the format specified, and will be compatible with the mod script interpreter
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> _
    Public Class ItemPropertyRealName
        Inherits Attribute

        ''' <summary>
        ''' Set once by the constructor and only read back through GetRealName.
        ''' </summary>
        Private realName As String

        Public Sub New(ByVal name As String)
            realName = name
        End Sub

        ''' <summary>
        ''' Returns the name exactly as it was passed, including Nothing.
        ''' </summary>
        Public Function GetRealName() As String
            Return realName
        End Function

    End Class

    ''' <summary>
    ''' Pure marker with no data, limited to fields and properties, so it matters only to code that
    ''' looks for it by reflection.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> _
    Public Class Save
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> _
    Public Class MultidimensionalArray
        Inherits Attribute
    End Class

    '======================================================================================================================================
    'EVENTS, DELEGATES, METHODS AND FUNCTIONS

    Public Delegate Function Func(Of In T, Out TResult)(ByVal arg As T) As TResult

    'Retrieves the date that the game executable was compiled, which coincides with the build's date
    Public Function GetDebugBuildDate() As String
        ' The empty start value is always overwritten before it is returned.
        Dim datetime AS String = ""
        ' Relies on the file system timestamp of the running executable, so copying or touching
        ' the file changes the result.
        Dim Info As New FileInfo(Application.ExecutablePath)
        ' Keeps only the date part and formats it without leading zeros, so day 5 of month 3 gives
        ' "5/3/" followed by the four-digit year.
        datetime = Info.LastWriteTime.Date.ToString("d/M/yyyy", InterfaceManager.DefaultCultureInfo)
        Return datetime
    End Function

    'Queues the restart of the game, used when switching language/resolution
    Public Sub QueueRestart()
        ' The flag lives in persisted user settings, so it survives the process ending and is seen
        ' by the next launch.
        My.Settings.Restarting = True
        ' Without Save the flag would exist only in memory and be lost when the process exits for
        ' the restart.
        My.Settings.Save()
    End Sub

    'Checks if the game has been restarted
    Public Function IsRestarting() As Boolean
        ' This works as a one-shot read: the first call after QueueRestart returns True and clears
        ' the flag, and later calls return False until it is queued again.
        If My.Settings.Restarting = True Then
            My.Settings.Restarting = False
            ' Saving the cleared flag at once stops a later launch from treating itself as a
            ' restart too.
            My.Settings.Save()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs synchronously on the caller's thread and swallows every network or parse error, so a
    ''' slow or unreachable server delays the caller but never throws.
    ''' </summary>
    Public Sub CheckForUpdates()

        Try
            ' Clearing the default proxy makes this request and later ones in the process connect
            ' directly, with no proxy detection; a failure to set it is ignored.
            WebRequest.DefaultWebProxy = Nothing
        Catch EX As Exception

        End Try

        Try
            ' The stream is opened and disposed at once without being read; only the request
            ' reaching the server matters here.
            Using client = New WebClient()
                Using stream = client.OpenRead("http://tracking.example/track/user.php?startup=2")

                End Using
            End Using
        Catch EX As Exception

        End Try

        ' Only the stand-alone distribution fetches the version document; every other value leaves
        ' LatestVersion as it was.
        Select Case Distribution
            Case DistributionIdentifier.StandAlone
                ' Retail debug mode suppresses the version fetch.
                If DebugManager.InternalDebugOptions.RetailDebugMode = False Then
                    Try
                        Dim doc As XmlDocument = New XmlDocument()
                        ' Load with a URL downloads and parses the document in one blocking call;
                        ' a bad response or bad XML throws into the empty Catch.
                        doc.Load("http://updates.example/zafehousediaries/updates.xml")
                        ' The path expects a root "application" element with a direct "version"
                        ' child; if none exists the node is Nothing and nothing changes.
                        Dim node As XmlElement = doc.SelectSingleNode("/application/version")
                        If node IsNot Nothing Then
                            ' The text is stored as is, with no check that it looks like a version
                            ' number.
                            LatestVersion = node.InnerText
                        End If
                    Catch ex As Exception

                    End Try
                End If
        End Select

    End Sub

    'Submits the results of a game, via the internet
    Private WithEvents ResultSubmissionWorker As New BackgroundWorker

    ''' <summary>
    ''' A single worker instance, so RunWorkerAsync must not be called while it is busy;
    ''' SubmitCrashReport checks IsBusy for this reason.
    ''' </summary>
    Private WithEvents CrashSubmissionWorker As New BackgroundWorker

    ''' <summary>
    ''' Runs on a thread-pool thread. e.Argument is the crash text passed by SubmitCrashReport.
    ''' </summary>
    Private Sub CrashSubmissionWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles CrashSubmissionWorker.DoWork
        ' Defaulting to False means any exception, non-success reply or skipped step reports
        ' failure.
        e.Result = False

        Try

            'Create a new xml document to store the results
            Dim doc As New XmlDocument
            Dim RootNode As XmlElement = doc.CreateElement("ZafehouseDiariesCrashResults")
            doc.AppendChild(RootNode)

            Dim InformationElement As XmlElement = doc.CreateElement("Information")
            RootNode.AppendChild(InformationElement)

            'Some general game and system information
            Dim GamemodeAttribute As XmlAttribute = doc.CreateAttribute("GameMode")
            GamemodeAttribute.Value = GameManager.CurrentGameMode.ToString
            InformationElement.Attributes.Append(GamemodeAttribute)

            Dim VersionAttribute As XmlAttribute = doc.CreateAttribute("Version")
            VersionAttribute.Value = GameVersion
            InformationElement.Attributes.Append(VersionAttribute)

            Dim ErrorElement As XmlElement = doc.CreateElement("Crash")
            RootNode.AppendChild(ErrorElement)
            ' InnerText escapes characters such as < and &, so arbitrary crash text keeps the
            ' document well formed.
            ErrorElement.InnerText = CStr(e.Argument)

            'Get the resulting xml document stream and convert it to a byte array
            Dim xmlBuffer As Byte()
            ' Serialising to memory gives the exact bytes, including the encoding declaration,
            ' that will be compressed.
            Using stream = New MemoryStream()
                doc.Save(stream)
                stream.Flush()
                stream.Position = 0
                ' ToArray copies the whole buffer whatever the stream position.
                xmlBuffer = stream.ToArray()
            End Using

            'Escape the compressed string
            Dim escapedXmlData As String = ""
            Dim compressedbase64 As String = ""
            Dim compressed As Byte()
            Dim bytes() As Byte

            Using compressionStream = New MemoryStream()
                ' leaveOpen is True so that disposing the deflate stream writes its final block
                ' into compressionStream without closing it; reading the array before this inner
                ' Using ends would give truncated data.
                Using deflateStream = New IO.Compression.DeflateStream(compressionStream, IO.Compression.CompressionMode.Compress, True)
                    deflateStream.Write(xmlBuffer, 0, xmlBuffer.Length)
                End Using
                compressionStream.Position = 0
                compressionStream.Flush()
                compressed = compressionStream.ToArray()
                ' Base64 output can hold "+", "/" and "=", which would be altered by form
                ' decoding, so it must be percent-escaped next: "a+b/" becomes "a%2Bb%2F".
                compressedbase64 = Convert.ToBase64String(compressed)

                escapedXmlData = EscapeUriDataStringRfc3986(compressedbase64)
                Dim postString As String = "data=" & escapedXmlData
                ' After escaping, the body is pure ASCII, so the UTF-8 byte count equals the
                ' character count used for ContentLength.
                bytes = System.Text.Encoding.UTF8.GetBytes(postString)
            End Using

            'Place this data into a web POST request
            WebRequest.DefaultWebProxy = Nothing
            Dim request As WebRequest = WebRequest.Create("http://tracking.example/track/crashdata.php")
            ' ContentLength must be set before GetRequestStream and must match the bytes written,
            ' or the request fails.
            request.ContentLength = bytes.Length
            request.ContentType = "application/x-www-form-urlencoded"
            request.Method = "POST"

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
                requestStream.Close()

                ' Blocks until the server answers; an error status throws a WebException that the
                ' outer Catch absorbs, leaving the result False.
                Dim response = request.GetResponse()
                Using stream = response.GetResponseStream()
                    Using reader = New StreamReader(stream)
                        Dim serverResponse As String = reader.ReadToEnd()
                        ' The comparison is exact and case-sensitive, so a reply with extra
                        ' whitespace or a trailing newline counts as failure.
                        If serverResponse = "SUCCESS" Then
                            e.Result = True
                        End If
                        ' Exit Sub still disposes the reader and the enclosing streams as it
                        ' leaves each Using.
                        Exit Sub
                    End Using
                End Using
            End Using

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads GameManager, GameState and RecordKeeper directly from the worker thread, so each value
    ''' reported is whatever it holds when that line runs.
    ''' </summary>
    Private Sub ResultSubmissionWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles ResultSubmissionWorker.DoWork
        e.Result = False

        Try

            'Create a new xml document to store the results
            Dim doc As New XmlDocument
            Dim RootNode As XmlElement = doc.CreateElement("ZafehouseDiariesDilemmaResults")
            doc.AppendChild(RootNode)

            Dim InformationElement As XmlElement = doc.CreateElement("Information")
            RootNode.AppendChild(InformationElement)

            'Upload some general game and system information
            Dim WonAttribute As XmlAttribute = doc.CreateAttribute("WonGame")
            ' Only the Won state maps to "true"; every other victory state reports "false".
            If GameManager.GameVictoryState = GameManager.GameVictoryStates.Won Then
                WonAttribute.Value = "true"
            Else
                WonAttribute.Value = "false"
            End If
            InformationElement.Attributes.Append(WonAttribute)

            Dim GamemodeAttribute As XmlAttribute = doc.CreateAttribute("GameMode")
            GamemodeAttribute.Value = GameManager.CurrentGameMode.ToString
            InformationElement.Attributes.Append(GamemodeAttribute)

            ' Elapsed game time in hours as a double: two days and six hours gives "54". ToString
            ' uses the current culture, so fractions may use a comma.
            HelperFunctions.AddNode(InformationElement, "Hours_Lasted", (GameState.Time.Now - GameManager.StartDate).TotalHours.ToString)
            HelperFunctions.AddNode(InformationElement, "Zombies_Killed", GameManager.RecordKeeper.GetValue("ZombiesKilled").ToString)

            HelperFunctions.AddNode(InformationElement, "Positive_Experiences", GameManager.RecordKeeper.GetValue("PositiveExperiences").ToString)
            HelperFunctions.AddNode(InformationElement, "Negative_Experiences", GameManager.RecordKeeper.GetValue("NegativeExperiences").ToString)

            HelperFunctions.AddNode(InformationElement, "Survivors_Infected", GameManager.RecordKeeper.GetValue("SurvivorsInfected").ToString)
            HelperFunctions.AddNode(InformationElement, "Survivors_Cured", GameManager.RecordKeeper.GetValue("SurvivorsCured").ToString)

            ' These statistics use spaced display-style keys, unlike the GetValue keys, and the
            ' lookup result is passed to AddNode as it is.
            HelperFunctions.AddNode(InformationElement, "Snide_Remarks", GameManager.RecordKeeper.TryGetFinalStatisticsValue("Snide remarks"))
            HelperFunctions.AddNode(InformationElement, "Conspiracies", GameManager.RecordKeeper.TryGetFinalStatisticsValue("Conspiracies"))
            HelperFunctions.AddNode(InformationElement, "Friendly_Moments", GameManager.RecordKeeper.TryGetFinalStatisticsValue("Friendly moments"))
            HelperFunctions.AddNode(InformationElement, "Arguments_And_Fights", GameManager.RecordKeeper.TryGetFinalStatisticsValue("Arguments and fights"))
            HelperFunctions.AddNode(InformationElement, "Rumours_Spread", GameManager.RecordKeeper.GetValue("RumoursSpread").ToString)
            HelperFunctions.AddNode(InformationElement, "Amputation_Successes", GameManager.RecordKeeper.GetValue("AmputationSuccesses").ToString)
            HelperFunctions.AddNode(InformationElement, "Amputation_Failures", GameManager.RecordKeeper.GetValue("AmputationFailures").ToString)

            ' Counts survivors still living at the moment of submission, not at the end of play.
            HelperFunctions.AddNode(InformationElement, "Survivors_Left", GameState.Survivors.LivingSurvivors.Count.ToString)

            HelperFunctions.AddNode(InformationElement, "Timestamp", Date.Now.ToString("G", InterfaceManager.DefaultCultureInfo))

            Dim DeathCauses As XmlElement = HelperFunctions.AddNode(InformationElement, "Death_Causes", "")
            ' Each entry is split on "~~" with empty parts removed: "Bitten~~3~~12" gives a Cause
            ' of "Bitten" with avgr "3" and hod "12". An entry with fewer than three non-empty
            ' parts throws, and the outer Catch then abandons the whole submission.
            For Each i In GameManager.SurvivorCausesOfDeath
                Dim spl() = i.Split(New String() {"~~"}, StringSplitOptions.RemoveEmptyEntries)
                Dim we As XmlElement = HelperFunctions.AddNode(DeathCauses, "Cause", spl(0))
                HelperFunctions.AddAttribute(we, "avgr", spl(1))
                HelperFunctions.AddAttribute(we, "hod", spl(2))
            Next

            'Get any values the dilemma tracker has and upload them
            For Each i In EventsManager.ExternalDilemmaTrackers.Keys
                ' Each tracker is cast to IDilemmaTracker. A tracker whose output is empty adds no
                ' Dilemma element at all.
                Dim vals = CType(EventsManager.ExternalDilemmaTrackers(i), DataManager.IDilemmaTracker).OutputData()
                If vals.Count > 0 Then
                    Dim outEventParentNode As XmlElement = doc.CreateElement("Dilemma")
                    ' The Dilemma element is attached before any Result is known to qualify, so a
                    ' tracker whose values all lack "=" still leaves an empty named Dilemma
                    ' element.
                    RootNode.AppendChild(outEventParentNode)

                    Dim outEventName As XmlAttribute = doc.CreateAttribute("Name")
                    outEventName.Value = i
                    outEventParentNode.Attributes.Append(outEventName)

                    'Only add choice results if at least one variable has been added as a result
                    For Each p In vals.Values
                        Dim outEventNode As XmlElement = doc.CreateElement("Result")
                        Dim addNode As Boolean = False

                        ' Every Result opens with GameVersion and Timestamp values, but these
                        ' alone do not set addNode, so they are never sent without tracker data.
                        Dim outValueGameVersion As XmlElement = doc.CreateElement("Value")
                        outEventNode.AppendChild(outValueGameVersion)

                        Dim outValueGameVersionName As XmlAttribute = doc.CreateAttribute("Name")
                        outValueGameVersion.Attributes.Append(outValueGameVersionName)
                        outValueGameVersionName.Value = "GameVersion"
                        outValueGameVersion.InnerText = GameVersion

                        Dim outValueTimestamp As XmlElement = doc.CreateElement("Value")
                        outEventNode.AppendChild(outValueTimestamp)

                        Dim outValueTimestampName As XmlAttribute = doc.CreateAttribute("Name")
                        outValueTimestamp.Attributes.Append(outValueTimestampName)
                        outValueTimestampName.Value = "Timestamp"
                        outValueTimestamp.InnerText = Date.Now.ToString("G", InterfaceManager.DefaultCultureInfo)

                        For Each k In p
                            ' Entries without "=" are skipped. The split uses parts 0 and 1 only,
                            ' so "Choice=Fight" gives name "Choice" and text "Fight", while
                            ' "a=b=c" keeps only "b" as the text.
                            If k.Contains("=") = False Then Continue For
                            Dim outValue As XmlElement = doc.CreateElement("Value")
                            outValue.InnerText = k.Split("="c)(1)
                            outEventNode.AppendChild(outValue)

                            Dim outValueName As XmlAttribute = doc.CreateAttribute("Name")
                            outValueName.Value = k.Split("="c)(0)
                            outValue.Attributes.Append(outValueName)
                            addNode = True
                        Next
                        ' Attaches the Result only if at least one tracker value made it in;
                        ' otherwise the built node is discarded.
                        If addNode = True Then outEventParentNode.AppendChild(outEventNode)
                    Next
                End If
            Next

            'Get the resulting xml document stream and convert it to a byte array
            Dim xmlBuffer As Byte()
            Using stream = New MemoryStream()
                doc.Save(stream)
                stream.Flush()
                stream.Position = 0
                xmlBuffer = stream.ToArray()
            End Using

            'Escape the compressed string
            Dim escapedXmlData As String = ""
            Dim compressedbase64 As String = ""
            Dim compressed As Byte()

            Using compressionStream = New MemoryStream()
                ' Same compression and escaping as the crash path; the same leaveOpen reasoning
                ' applies.
                Using deflateStream = New IO.Compression.DeflateStream(compressionStream, IO.Compression.CompressionMode.Compress, True)
                    deflateStream.Write(xmlBuffer, 0, xmlBuffer.Length)
                End Using
                compressionStream.Position = 0
                compressionStream.Flush()
                compressed = compressionStream.ToArray()
                compressedbase64 = Convert.ToBase64String(compressed)

                escapedXmlData = EscapeUriDataStringRfc3986(compressedbase64)
                Dim postString As String = "data=" & escapedXmlData
                Dim bytes() = System.Text.Encoding.UTF8.GetBytes(postString)

                'Place this data into a web POST request
                WebRequest.DefaultWebProxy = Nothing
                ' Unlike the crash path, the request is built and sent while the compression
                ' stream is still open, which changes nothing in what is sent.
                Dim request As WebRequest = WebRequest.Create("http://tracking.example/track/gamedata.php")
                request.ContentLength = bytes.Length
                request.ContentType = "application/x-www-form-urlencoded"
                request.Method = "POST"

                Using requestStream As Stream = request.GetRequestStream()
                    requestStream.Write(bytes, 0, bytes.Length)
                    requestStream.Close()

                    Dim response = request.GetResponse()
                    Using stream = response.GetResponseStream()
                        Using reader = New StreamReader(stream)
                            Dim serverResponse As String = reader.ReadToEnd()
                            If serverResponse = "SUCCESS" Then
                                e.Result = True
                            End If
                            ' As in the crash path, leaving early still disposes every enclosing
                            ' stream.
                            Exit Sub
                        End Using
                    End Using
                End Using
            End Using

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handlers take no arguments, so they cannot tell whether the submission succeeded.
    ''' </summary>
    Public Event OnResultSubmitted()

    Private Sub ResultSubmissionWorker_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ResultSubmissionWorker.RunWorkerCompleted
        ' Raised after every run, whether it succeeded, failed or threw. When the worker was
        ' started from the UI thread, this runs back on that thread.
        RaiseEvent OnResultSubmitted()
    End Sub

    Public Enum DistributionIdentifier
        StandAlone = 0
        Desura = 1
        Steam = 2
        GOG = 3
    End Enum

    ''' <summary>
    ''' Defaults to the member with value 3, so the stand-alone update fetch in CheckForUpdates is
    ''' skipped unless this is changed.
    ''' </summary>
    Public Property Distribution As DistributionIdentifier = DistributionIdentifier.GOG

    'Reports a crash to the internet
    Public Function SubmitCrashReport(ByVal crash As String) As Boolean
        ' Always returns True, even when metrics are off, so the return value never shows whether
        ' a report was sent.
        If GameManager.GameOptions.EnableMetrics = False Then Return True

        ' A report arriving while the previous one is still running is dropped, not queued.
        If CrashSubmissionWorker.IsBusy = True Then
        Else
            ' The crash text becomes e.Argument in CrashSubmissionWorker_DoWork.
            CrashSubmissionWorker.RunWorkerAsync(crash)
        End If
        Return True
    End Function

    Public Function SubmitSilentCrashReport(ByVal message As String) As Boolean
        ' With a saved game loaded, the message "x" is sent as "Silent crash reported", "[Game was
        ' loaded]" and "Message: x" on separate lines; otherwise the middle line is left out.
        Dim CrashResult As String = "[Game was loaded]" & Environment.NewLine
        If DataManager.IsPlayingSavedGame = False Then CrashResult = ""
        SubmitCrashReport("Silent crash reported" & Environment.NewLine & CrashResult & "Message: " & message & Environment.NewLine)
        Return True
    End Function

    'Submits the results of a game, via the internet
    Public Function SubmitTrackerResults() As Boolean
        ' Returns True whether metrics are disabled, the worker is busy or a submission starts.
        If GameManager.GameOptions.EnableMetrics = False Then Return True
        If ResultSubmissionWorker.IsBusy = True Then
        Else
            ' No argument is passed; the worker gathers everything from current game state.
            ResultSubmissionWorker.RunWorkerAsync()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Characters that RFC 2396 escaping may leave untouched but RFC 3986 reserves.
    ''' </summary>
    Private ReadOnly UriRfc3986CharsToEscape As String() = {"!", "*", "'", "(", ")"}

    Private Function EscapeUriDataStringRfc3986(ByVal value As String) As String
        ' Start with RFC 2396 escaping by calling the .NET method to do the work.
        ' This MAY sometimes exhibit RFC 3986 behavior (according to the documentation).
        ' If it does, the escaping we do that follows it will be a no-op since the
        ' characters we search for to replace can't possibly exist in the string.
        Dim escaped As New StringBuilder(Uri.EscapeDataString(value))

        ' Upgrade the escaping to RFC 3986, if necessary.
        For i As Integer = 0 To UriRfc3986CharsToEscape.Length - 1
            ' HexEscape gives "%" plus two uppercase hex digits, so "(" becomes "%28", and Replace
            ' changes every occurrence.
            escaped.Replace(UriRfc3986CharsToEscape(i), Uri.HexEscape(UriRfc3986CharsToEscape(i)(0)))
        Next

        ' Return the fully-RFC3986-escaped string.
        Return escaped.ToString()
    End Function

    ''' <summary>
    ''' Returns False when the game must not continue. Sound failures that are not fatal only
    ''' disable audio and leave the result as it was.
    ''' </summary>
    Public Function CheckRequirements() As Boolean

        'Check screen resolution
        Dim w As Integer = Screen.PrimaryScreen.Bounds.Width
        ' Uses the full bounds of the primary screen, not its working area, so a taskbar does not
        ' count against the size.
        Dim h As Integer = Screen.PrimaryScreen.Bounds.Height

        ' Only the missing or mismatched script library and the fatal audio case set this to
        ' False; the resolution warning and other audio failures leave it True.
        Dim CanContinue As Boolean = True

        ' Files are looked up beside the executable, not in the working directory.
        Dim exePath As String = Path.GetDirectoryName(Application.ExecutablePath)

        If File.Exists(exePath & "\Scripts.dll") = False Then
            MsgBox("A critical game file, 'Scripts.dll', cannot be found in the game path. Please reinstall the game and try again.", MsgBoxStyle.Critical, "Zafehouse: Diaries")
            Application.Exit()
            CanContinue = False
        Else
            ' The file's hash is checked by DataManager.CheckFileHash against a fixed digest; any
            ' mismatch is treated like a missing file.
            If File.Exists(exePath & "\Scripts.dll") = True And DataManager.CheckFileHash(exePath & "\Scripts.dll", "C37C2D20A5423C796E877BB82C5765C777FD6B95") = False Then
                MsgBox("The integrity of ""Scripts.dll"" could not be determined. Please reinstall the game.", MsgBoxStyle.Critical, "Zafehouse: Diares")
                ' Application.Exit asks the message loops to close but does not leave this method,
                ' so the checks below still run.
                Application.Exit()
                CanContinue = False
            End If
        End If

        ' The warning shows at most once: after it appears the skip option is set and saved, so
        ' later launches skip the check.
        If GameManager.GameOptions.SkipResolutionCheck = False Then
            ' Either dimension alone fails the check: 1280 x 720 warns because 720 is below 768.
            If h < 768 Or w < 1024 Then
                MessageBox.Show("Zafehouse: Diaries requires a screen resolution of at least 1024 x 768 pixels, otherwise parts of the game window will be obscured." & vbCr & vbLf & vbCr & vbLf & "The game will continue to load, however, it is recommended you play the game on a system that supports a higher resolution.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                GameManager.GameOptions.SkipResolutionCheck = True
                GameManager.GameOptions.Save()
            End If
        End If

        Try
            ' Only an exception whose Source is "Audio" stops the game; any other failure disables
            ' sound and lets loading go on.
            xWMADecoder.Initialise()
        Catch ex As Exception
            If ex.Source = "Audio" Then
                MsgBox("Zafehouse: Diaries requires the Microsoft Visual C++ 2008 runtimes and the latest DirectX 9.0c runtimes. The game will now exit.", MsgBoxStyle.Critical, "Zafehouse: Diaries")
                CanContinue = False
            Else
                MsgBox("The audio subsystem could not be initialised. Please make sure you have the latest DirectX 9.0c runtimes installed. Sound and music have been disabled." & Environment.NewLine & Environment.NewLine & "Error: " & ex.Message, MsgBoxStyle.Critical, "Zafehouse: Diaries")
                AudioManager.Enabled = False
                ' Audio is disabled before CleanUp is called, so the rest of the game runs without
                ' sound and music.
                AudioManager.CleanUp()
            End If
        End Try

        ' True unless the script library is missing or mismatched, or audio failed fatally.
        Return CanContinue

    End Function

End Module

'Specifies the classes that are available for inspection within a mod
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Enum)> _
Public Class ExposeToEngine
    Inherits Attribute
End Class
