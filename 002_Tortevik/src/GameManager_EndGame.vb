Imports Tortevik.DataManager
Imports Tortevik.InterfaceManager

Partial Public Class GameManager

    'Variables for managing the end game state
    'Variables for managing the internal state of the game
    Public Shared StartDate As Date

    Public Shared CurrentDate As Date

    Public Sub New()
        Me._gameLoadState = GameLoadStates.None
    End Sub

    ''' <summary>
    ''' If you are getting an error about description types, it is likely that you do not have enough elements in the description list.
    ''' If you add a new resource, add a new element in the Item Collection.
    ''' </summary>
    Public Shared Function GetSupplyTypesCount() As Integer
        ' Nine names give an upper bound of 8, so this returns 6. Adding a member changes the
        ' result.
        Return [Enum].GetNames(GetType(ResourceTypes)).GetUpperBound(0) - 2
    End Function

    Friend Shared Sub SetGameMode(ByVal mode As GameModes)
        _gameMode = mode
    End Sub

    Public Shared ReadOnly Property CurrentGameMode As GameModes
        Get
            Return _gameMode
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of game over causes to be displayed in the post-end score screen.
    ''' </summary>
    Public Shared Property SurvivorCausesOfDeath As New List(Of String)

    Public Shared ReadOnly Property Random As CMWC
        Get
            Return Core.RND
        End Get
    End Property

    ''' <summary>
    ''' None and All stay last; GetSupplyTypesCount depends on the number of members.
    ''' </summary>
    Public Enum ResourceTypes
        Ammunition = 0
        Barricades = 1
        Food = 2
        Medicine = 3
        Survivors = 4
        Water = 5
        Weapons = 6
        None = 7
        All = 8
    End Enum

    Public Enum GameModes
        Rescue  'The default game mode
        Love
        Repair
        Siege
        SoleSurvivor
        Investigators
        Survive
    End Enum

    Public Enum RiskThresholdLevels
        Low
        Medium
        High
    End Enum

    'Variables governing the use of zombies and survivors
    Public Shared GainTraitSurvivorHoursThresholds() As Integer
    Public Shared RiskThresholds() As Integer

    'Maximum survivor traits individual survivors can have
    Public Shared MaximumSurvivorTraits As Integer

    'Maximum survivors that can participate in a single location event
    Public Shared MaximumSurvivorsPerEvent As Integer

    'Maximum resources from a location that can be used for a single event
    Public Shared MaximumResourcesPerEvent As Integer

    'Tables specifically tied to survivor usage
    Public Shared MaximumFoodAllocationPerSurvivor As Integer
    Public Shared MaximumBarricadesAllocationPerSurvivor As Integer
    Public Shared BaseHungerDecayRate As Single

    Private Shared _gameMode As GameModes
    Private Shared _victoryState As GameVictoryStates
    Private Shared _gameOver As Boolean
    Private Shared _winText As String
    Private Shared _loseText As String
    Private Shared _cachedFirstPlayCheck As Boolean
    Private Shared _checkedFirstPlayFile As Boolean

    ''' <summary>
    ''' Checks for check.dat only once per run and caches the answer. Deleting the file mid-run
    ''' is not noticed.
    ''' </summary>
    Public Shared Function IsFirstPlay() As Boolean
        If Not _checkedFirstPlayFile Then
            'Do the check
            _cachedFirstPlayCheck = Not IO.File.Exists(DataManager.GameUserDataPath & "\check.dat")
            _checkedFirstPlayFile = True
        End If
        Return _cachedFirstPlayCheck
    End Function

    ''' <summary>
    ''' Creates an empty check.dat and clears the cached flag, so IsFirstPlay returns False from
    ''' now on.
    ''' </summary>
    Public Shared Sub FirstPlayDone()
        If Not IO.File.Exists(DataManager.GameUserDataPath & "\check.dat") Then IO.File.WriteAllText(DataManager.GameUserDataPath & "\check.dat", "")
        _cachedFirstPlayCheck = False
    End Sub

    Public Shared Sub SetEndGameFontSize(ByVal size As Single)
        ' The previous font is disposed before being replaced, so nothing may still be drawing
        ' with it.
        HandwritingFontExtraLarge.Dispose()
        HandwritingFontExtraLarge = New Font(HandwritingFontFamily, size, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Reports points, while SetEndGameFontSize takes pixels. For example, at 96 DPI, 24 px
    ''' reads back as 18 pt.
    ''' </summary>
    Public ReadOnly Property CurrentEndGameFontSize As Single
        Get
            If HandwritingFontExtraLarge IsNot Nothing Then
                Return HandwritingFontExtraLarge.SizeInPoints
            Else
                Return -1
            End If
        End Get
    End Property

    Public Enum GameVictoryStates
        None
        Won
        Lost
    End Enum

    ''' <summary>
    ''' Victory states other than Won and Lost are ignored.
    ''' </summary>
    Public Shared Sub SetEndGameText(ByVal text As String, ByVal victoryState As GameVictoryStates)
        Select Case victoryState
            Case GameVictoryStates.Won
                _winText = text
            Case GameVictoryStates.Lost
                _loseText = text
        End Select
    End Sub

    Public Shared ReadOnly Property GameVictoryState As GameVictoryStates
        Get
            Return _victoryState
        End Get
    End Property

    Public Shared ReadOnly Property IsGameOver As Boolean
        Get
            Return _gameOver
        End Get
    End Property

    ''' <summary>
    ''' The game won text that is used in certain end-game and diary situations. Do not alter this value directly.
    ''' </summary>
    Public Shared ReadOnly Property WinGameText As String
        Get
            Return _winText
        End Get
    End Property

    ''' <summary>
    ''' The game lose text that is used in certain end-game and diary simulation. Do not alter this value directly.
    ''' </summary>
    Public Shared ReadOnly Property LoseGameText As String
        Get
            Return _loseText
        End Get
    End Property

    Public Shared Sub WinGame()
        ' The first WinGame or LoseGame call sets _gameOver, so later calls to either do
        ' nothing.
        If Not _gameOver Then
            _gameOver = True
            _victoryState = GameVictoryStates.Won
            EventsManager.DisengageSimulation(False)
            ' The saved game is deleted, so a finished game cannot be reloaded.
            DataManager.DeleteSavedGame()

            ' Achievements are granted only for the Steam distribution, and only in the Repair
            ' and Rescue modes. The "WITH5" achievements need exactly five survivors.
            If Core.Distribution = Core.DistributionIdentifier.Steam Then
                'Define win achievements
                Select Case CurrentGameMode
                    Case GameManager.GameModes.Repair
                        SteamManager.FastCompleteAchievement("ZD_WIN_REPAIR")
                        If GameState.Survivors.AllSurvivors.Count = 5 Then SteamManager.FastCompleteAchievement("ZD_WIN_REPAIR_WITH5")
                    Case GameManager.GameModes.Rescue
                        SteamManager.FastCompleteAchievement("ZD_WIN_RESCUE")
                        If GameState.Survivors.AllSurvivors.Count = 5 Then SteamManager.FastCompleteAchievement("ZD_WIN_RESCUE_WITH5")
                End Select
            End If
        End If
    End Sub

    Public Shared Sub LoseGame()
        ' Same one-time guard as WinGame.
        If Not _gameOver Then
            _gameOver = True
            _victoryState = GameVictoryStates.Lost
            EventsManager.DisengageSimulation(False)
            DataManager.DeleteSavedGame()
        End If
    End Sub

    Public Shared Property MaximumEndGameTextRenderingHeight As Integer

    Private _gameLoadState As GameLoadStates

    Public ReadOnly Property GameLoadState As GameLoadStates
        Get
            Return Me._gameLoadState
        End Get
    End Property

    ''' <summary>
    ''' This worker drives both new games and loads. Its three events are handled below.
    ''' </summary>
    Private Shared WithEvents GameLoadWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' For loading code running on the worker. It relies on NewGame having set
    ''' WorkerReportsProgress.
    ''' </summary>
    Public Shared Sub ReportLoadProgress(ByVal percent As Integer)
        GameLoadWorker.ReportProgress(percent, GameLoadStates.LoadingGame)
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Progress steps through 5, 25, 45, 65 and 95 for a new game,
    ''' and 10, 15, 85 and 100 for a load.
    ''' </summary>
    Private Shared Sub GameLoadWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles GameLoadWorker.DoWork

        'Identify that the game is currently playing a saved game
        If DataManager.LoadingGame Then DataManager.IsPlayingSavedGame = True

        'Do general game orientation events
        ResetGameViewState()

        SurvivorManager.LoadCustomJobs()

        'Start handling of systems graphics
        If DataManager.LoadingGame Then
            GameLoadWorker.ReportProgress(10, GameLoadStates.LoadingGame)
        Else
            GameLoadWorker.ReportProgress(5, GameLoadStates.Events)
        End If

        ' The saved mode is set before EventsManager.Initialise, so events are initialised for
        ' the loaded mode.
        If DataManager.LoadingGame Then SetGameMode(DataManager.GetGameModeFromSavedGame)
        EventsManager.Initialise()

        If DataManager.LoadingGame Then
            GameLoadWorker.ReportProgress(15, GameLoadStates.LoadingGame)
            DataManager.LoadGame()
            GameLoadWorker.ReportProgress(85, GameLoadStates.LoadingGame)
            ' Post-load hooks run before ItemManager.Initialise.
            FinaliseGameLoad()
        Else
            GameLoadWorker.ReportProgress(25, GameLoadStates.Diary)
        End If

        ' Runs on both paths: after the load, or before items are seeded for a new game.
        ItemManager.Initialise()

        'If we aren't loading, perform fresh start up code
        If Not DataManager.LoadingGame Then
            GameLoadWorker.ReportProgress(45, GameLoadStates.Town)

            'Generate map and seed items
            If MapManager.GameMap Is Nothing Then
                ' Maps are regenerated until they have more than five major entries, each
                ' without the locations and zombies of the one before. A map that already
                ' exists is kept.
                Do
                    LocationManager.ClearGame() : ZombieManager.ClearGame()
                    MapManager.GameMap = MapManager.GenerateTownMap()
                Loop While MapManager.GameMap.MajorEntries.Count <= 5
            End If

            ItemManager.SeedItems()

        End If

        If Not DataManager.LoadingGame Then
            GameLoadWorker.ReportProgress(65, GameLoadStates.Survivors)

            'Create starting survivors
            Dim startingCount, startingIndex As Integer

            'Determine number of starting survivors
            Dim startingSurvivors As Integer = ZombieManager.Tweakables.StartingSurvivors
            ' Modes not listed, such as Siege and Investigators, keep the default number of
            ' starting survivors.
            Select Case _gameMode
                Case GameModes.Rescue, GameModes.Repair
                    startingSurvivors = ZombieManager.Tweakables.StartingSurvivors
                Case GameModes.SoleSurvivor, GameModes.Love, GameModes.Survive
                    startingSurvivors = 1
            End Select

            ' Bounded to between 1 and 5 survivors.
            startingCount = HelperFunctions.Clamp(startingSurvivors, 5, 1)

            startingIndex = GameState.Locations.AllLocations.IndexOf(GameState.Locations.StartingLocation)
            For i As Integer = 1 To startingCount
                Dim s As SurvivorManager.Survivor = SurvivorManager.CreateNewSurvivor(False)
                s.BackupLocation = startingIndex
                GameState.Locations.StartingLocation.Survivors.Add(s)
                s.RefreshLocationCache()
            Next

            Select Case _gameMode
                Case GameModes.SoleSurvivor, GameModes.Survive
                    SurvivorManager.GenerateSurvivorPool()
            End Select

            'Hack to add in start point
            GameState.Locations.StartingLocation.Entered = True
            ' Relationships and prejudices are generated after all starting survivors exist.
            SurvivorManager.InitialiseSurvivorRelationships()
            SurvivorManager.GenerateSurvivorPrejudices()
        End If

        If Not DataManager.LoadingGame Then
            GameLoadWorker.ReportProgress(95, GameLoadStates.Zombies)
        Else
            GameLoadWorker.ReportProgress(100, GameLoadStates.LoadingGame)
        End If

    End Sub

    ''' <summary>
    ''' Runs each waiting post-load hook once, then empties the list so the hooks never run
    ''' twice.
    ''' </summary>
    Public Shared Sub FinaliseGameLoad()

        For Each obj In GameObjectsWaitingPostLoad
            InvokePostLoad(obj)
        Next
        GameObjectsWaitingPostLoad.Clear()

    End Sub

    Public Enum GameLoadStates
        None
        Diary
        Events
        Town
        Survivors
        Zombies
        LoadingGame
    End Enum

    Public Shared Event GameLoadProgressChanged(ByVal state As GameLoadStates, percent As Integer)
    Public Shared Event GameLoadCompleted()

    Private Shared Sub GameLoadWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles GameLoadWorker.ProgressChanged
        ' UserState carries the load stage passed to ReportProgress.
        RaiseEvent GameLoadProgressChanged(CType(e.UserState, GameLoadStates), e.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' GameLoadCompleted is raised even after an error, so its handlers must not assume the
    ''' load succeeded.
    ''' </summary>
    Private Shared Sub GameLoadWorker_WorkCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles GameLoadWorker.RunWorkerCompleted
        'Report exceptions if required
        Dim iError As Exception = e.Error
        Dim bError As Exception = Nothing
        If iError IsNot Nothing Then
            ' The inner exception is preferred when present.
            If iError.InnerException IsNot Nothing Then
                bError = iError.InnerException
            Else
                bError = iError
            End If
            If bError IsNot Nothing Then
                Dim exceptionMessage As String = "An error occurred while starting the game. The following information has been copied to the clipboard: " & Environment.NewLine & Environment.NewLine
                exceptionMessage &= "Game version: " & Core.InternalGameVersion & Environment.NewLine
                exceptionMessage &= "Message: " & bError.Message & Environment.NewLine
                exceptionMessage &= "Source: " & bError.Source.ToString & Environment.NewLine & Environment.NewLine
                exceptionMessage &= "Stack trace: " & bError.StackTrace
                Clipboard.SetText(exceptionMessage)
                DebugManager.Log.CommitRawLog()
                MessageBox.Show(exceptionMessage, "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        RaiseEvent GameLoadCompleted()
    End Sub

    ''' <summary>
    ''' The same call starts a new game or a load; DataManager.LoadingGame chooses the path.
    ''' RunWorkerAsync throws if the worker is still busy.
    ''' </summary>
    Public Shared Sub NewGame()
        GameLoadWorker.WorkerReportsProgress = True
        GameLoadWorker.RunWorkerAsync()
    End Sub

    Public Shared Function IsValidObjectForGameMode(ByVal gameObject As Object) As Boolean

        If TypeOf (gameObject) Is ItemManager.Item Then
            Dim iitem As ItemManager.Item = DirectCast(gameObject, ItemManager.Item)
            ' An empty ValidGameModes means the object is valid in every mode. Types not
            ' listed are always valid.
            Return (iitem.ValidGameModes.Count = 0 Or iitem.ValidGameModes.Contains(_gameMode))
        ElseIf TypeOf (gameObject) Is TaskManager.Task Then
            Dim itask As TaskManager.Task = DirectCast(gameObject, TaskManager.Task)
            Return (itask.ValidGameModes.Count = 0 Or itask.ValidGameModes.Contains(_gameMode))
        End If

        Return True
    End Function

End Class
