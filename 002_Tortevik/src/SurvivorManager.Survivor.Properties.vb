' Holds the state of one survivor and works out derived values from the location, task,
' move-group, item, injury and statistics collections. Properties marked Save are kept apart from
' runtime-only data such as textures, draw positions and task flags, while SaveState writes the
' collections and location references by hand. Location is found lazily: the first read scans
' every location under locks, and later reads return the stored result until RefreshLocationCache
' clears the flag. Dead and RelationshipWith each pick between real and simulated state: Dead by
' the battle simulation mode, RelationshipWith by the Simulated flag.
Imports System.Drawing.Imaging
Imports Tortevik.Core
Imports Extensions

'Class holding all survivor functionality
Partial Public Class SurvivorManager
#Region "Survivor Class"
    Partial Public Class Survivor
        Inherits BattleManager.Entity

        ''' <summary>
        ''' Starting with the cache flag cleared means the first read of Location always scans the
        ''' locations instead of returning the stored Nothing.
        ''' </summary>
        Sub New()
            _locationCached = False
            _cachedLocation = Nothing
        End Sub

        ''' <summary>
        ''' Name is only an alias for FirstName, so setting Name overwrites FirstName and leaves
        ''' LastName untouched.
        ''' </summary>
        Public Property Name() As String
            Get
                Return FirstName
            End Get
            Set(ByVal value As String)
                FirstName = value
            End Set
        End Property

        ''' <summary>
        ''' Only properties carrying the Save attribute are marked for saving; Items, Injuries,
        ''' ItemsToTake, Rumours and the origin and destination locations have no attribute and are
        ''' written in SaveState instead.
        ''' </summary>
        <Save()> Public Property FirstName As String
        <Save()> Public Property LastName As String
        <Save()> Public Property Stamina As Single
        <Save()> Public Property MaxStamina As Single
        <Save()> Public Property WasRestingThisTurn As Boolean = False
        <Save()> Public Property Gender As Gender
        <Save()> Public Property Ancestry As Ancestries
        <Save()> Public Property Wealth As WealthLevels
        <Save()> Public Property Education As EducationLevels
        <Save()> Public Property SexualOrientation As SexualOrientations
        <Save()> Public Property Prejudices As New List(Of String)
        <Save()> Public Property TokenTexture As DX9Renderer.TexturePlus
        Public Property TokenDrawPoint As Point
        Public Property TokenRotation As Single
        Public Property SurvivorDrawPoint As Point
        Public Property SurvivorPortraitRotation As Integer
        'Holds the complete portrait with a splattered background-  remains in memory 
        'for when survivor is selected so we don't rebuild each frame - removed once
        'survivor is deselected
        Public Property RenderedSurvivorPortrait As DX9Renderer.TexturePlus
        'Holds the complete portrait, without a background - 
        'used for ones not in survivor moral states
        Public Property RenderedSurvivorPortraitGrayScale As DX9Renderer.TexturePlus
        Public Property RenderedSurvivorSplatPortraits As New List(Of DX9Renderer.TexturePlus)
        Public Property RenderedSurvivorSplatPortraitsTreated As New List(Of DX9Renderer.TexturePlus)
        Public Property RenderedSurvivorSplatPortraitsGrayScale As New List(Of DX9Renderer.TexturePlus)
        Public Property LoadingSurvivorPortraitTexture As DX9Renderer.TexturePlus = Nothing
        <Save()> Public Property UserCustomTextureFileName As String = Nothing
        <Save()> Public Property Age As Integer
        <Save()> Public Property Occupation As Occupation
        Public Property Injuries As New List(Of SurvivorManager.Injury)
        <Save()> Public Property Hunger As Single
        <Save()> Public Property Personality As New SurvivorPersonality
        <Save()> Public Property Statistics As New SurvivorStatistics
        Public Property Items As New ItemManager.ItemCollection
        ''' <summary>
        ''' These two flags back the read-only Dead property, and which one it returns depends on
        ''' BattleManager.ImpromptuBattleSimulationMode.
        ''' </summary>
        <Save()> Private Property _dead() As Boolean
        <Save()> Private Property _simDead() As Boolean
        <Save()> Private Property _internalZombieInfectionProgression() As Single = 0.0F
        'Hashed by string as we keep track of rumours by abbreviation, not object (different locations can create
        'different rumours with the same abbreviation) UNLESS the IsPersonalRumour flag is set, in which case
        'the only rumour list that contains it (or should) is the one held by the survivor who created it
        Public Property Rumours As New Dictionary(Of String, Rumour)
        Public Property CustomValues As New Dictionary(Of String, Object)
        ''' <summary>
        ''' Values are keyed first by the task object and then by a string name, so each task keeps
        ''' its own separate set of values for this survivor.
        ''' </summary>
        Private Property _taskValues() As New Dictionary(Of TaskManager.Task, Dictionary(Of String, Object))
        Public Property HasActed As Boolean = False
        Public Property IsNPC As Boolean = False
        Public Property RepositionToken As Boolean = False
        Public Property BattleProperties As New SurvivorBattleProperties(Me)
        Public Property HandDurability As Integer = 0
        Public Property OriginLocation As LocationManager.Location = Nothing
        Public Property TempOriginLocation As Integer = 0
        Public Property DestinationLocation As LocationManager.Location = Nothing
        Public Property TempDestinationLocation As Integer = 0
        <Save()> Public Property BackupLocation As Integer = -1
        Public Property GrayScaleTokenTexture As DX9Renderer.TexturePlus
        Public Property RedScaleTokenTexture As DX9Renderer.TexturePlus
        Public Property PerformingIdleTask As TaskManager.Task
        <Save()> Public Property TokenTextureName As String = ""
        <Save()> Public Property PortraitAssetName As String
        <Save()> Public Property ZombieInfectionProgression As ZombieInfectionLevels = ZombieInfectionLevels.None
        <Save()> Public Property ZombieTransformationDelay As Integer = 0
        <Save()> Public Property InfectionNoticedState As InfectionNoticedStates = InfectionNoticedStates.None
        <Save()> Public Property ZombieInfectionSuppressedTime As Integer = 0
        <Save()> Public Property ZombieInfectionBoostedImmunity As Boolean = False
        <Save()> Public Property PainSuppressedTime As Integer = 0
        <Save()> Public Property PainSuppressedMagnitude As Single = 0.0F
        Public Property RenderedSurvivorSplatPortraitsSepia As New List(Of DX9Renderer.TexturePlus)
        Public Property RenderedSurvivorPortraitSepia As DX9Renderer.TexturePlus
        <Save()> Public Property HoursOfInactivity As Integer = 0
        <Save()> Public Property SuppressIdleTaskAssignmentInHours As Integer = 0
        <Save()> Public Property ForcedMove As Boolean = False
        <Save()> Public Property ForcedMoveQueued As Boolean = False
        <Save()> Public Property DeathRollStateReported As Boolean = False
        <Save()> Public Property ImmuneToInfection As Boolean = False
        <Save()> Public Property TimeSpentStarvingInHours As Integer = 0
        <Save()> Public Property Exhausted As Boolean = False
        <Save()> Public Property UniqueKey As String = ""
        <Save()> Public Property Filth As Single = 0.0F
        <Save()> Public Property InfectionRecorded As Boolean = False 'Have we ever had an infection?
        Public Property ItemsToTake As New ItemManager.ItemCollection
        Public Property Simulated As Boolean = False
        Public Property SimulatedRelationships As RelationshipCollection
        <Save()> Public Property BreachingState As BreachingStates = BreachingStates.None
        <Save()> Public Property BreachingCombatMode As Boolean = False
        ''' <summary>
        ''' In Visual Basic, assigning Nothing to a DateTime gives DateTime.MinValue rather than a
        ''' null value.
        ''' </summary>
        <Save()> Public Property ZombieInfectionTimeStamp As DateTime = Nothing

        ''' <summary>
        ''' True only when the survivor has a location and appears in the assigned list of an active
        ''' task flagged as a rest task; a survivor with no location is never resting.
        ''' </summary>
        Public ReadOnly Property IsResting() As Boolean
            Get
                If Not Location Is Nothing Then
                    For Each t As TaskManager.Task In Location.ActiveTasks
                        If t.IsRestTask And t.AssignedSurvivors.Contains(Me) Then
                            Return True
                        End If
                    Next
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Worked example: Vigour.Full of 25 gives 2 + 12.5 = 14.5; the 0.5 literal is a Double, so
        ''' the sum is narrowed back to Single on return.
        ''' </summary>
        Public ReadOnly Property MaximumCarryingCapacity() As Single
            Get
                Return 2.0F + (Statistics.Vigour.Full * 0.5)
            End Get
        End Property

        Public ReadOnly Property CurrentCarryingWeight() As Single
            Get
                ' Sums item weights straight from the _Items backing field; an empty collection
                ' gives 0.
                Dim weight As Single = 0
                For Each i As ItemManager.Item In _Items
                    weight += i.ItemWeightInGameUnits
                Next
                Return weight
            End Get
        End Property

        ''' <summary>
        ''' Only the first location whose survivor list holds this survivor decides the result: True
        ''' if one of its active tasks lists the survivor, otherwise False. A survivor found in no
        ''' location at all falls through and reports True.
        ''' </summary>
        Public ReadOnly Property AssignedToActiveTask() As Boolean
            Get
                For Each l As LocationManager.Location In LocationManager.Locations
                    'Surv is in a location with a task - needs to be active though
                    If l.Survivors.Contains(Me) Then
                        For Each t As TaskManager.Task In l.ActiveTasks
                            If t.AssignedSurvivors.Contains(Me) Then
                                Return True
                            End If
                        Next
                        'As can be in locations with active tasks
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Public ReadOnly Property AssignedToTask() As TaskManager.Task
            Get
                ' An idle task takes priority over any task at the survivor's location, even if
                ' the survivor is also assigned there.
                If Not PerformingIdleTask Is Nothing Then
                    Return PerformingIdleTask
                End If
                If Not Location Is Nothing Then
                    ' The lock on ActiveTasks keeps the list steady while it is walked; returning
                    ' from inside SyncLock still releases the lock.
                    SyncLock Location.ActiveTasks
                        For Each t As TaskManager.Task In Location.ActiveTasks
                            If t.AssignedSurvivors.Contains(Me) Then
                                Return t
                            End If
                        Next
                    End SyncLock
                    Return Nothing
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' True while the survivor belongs to any group in SurvivorMoveGroups; this list is walked
        ''' without a lock, unlike the location lookups.
        ''' </summary>
        Public ReadOnly Property IsMoving() As Boolean
            Get
                'Surv is in a move group
                For Each g As SurvivorGroup In SurvivorMoveGroups
                    If g.Survivors.Contains(Me) Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Grows by 2 per point of base Vigour on top of 35, so Vigour.Full of 10 gives 55.
        ''' </summary>
        Public ReadOnly Property MaxHandDurability() As Integer
            Get
                '35 base durability with a full 25 Vigour (base Vigour, not modifiers)
                '(arbitrary but seems to work out about right)
                Return 35 + (Statistics.Vigour.Full * 2)
            End Get
        End Property

        Public ReadOnly Property CurrentStamina() As Single
            Get
                ' Gives stamina as a fraction of its maximum, for example 30 / 40 = 0.75; with
                ' MaxStamina at 0 the Single division gives infinity or NaN instead of throwing.
                Return _Stamina / _MaxStamina
            End Get
        End Property

        ''' <summary>
        ''' Because this is the Default property, survivorA(survivorB) reads or writes the
        ''' relationship from A to B. The simulated collection is used only when Simulated is set
        ''' and that collection exists; otherwise the shared Relationships store is used.
        ''' </summary>
        Default Public Property RelationshipWith(ByVal s As Survivor) As Relationship
            Get
                If Simulated And Not SimulatedRelationships Is Nothing Then
                    Return SimulatedRelationships(Me, s)
                Else
                    Return Relationships(Me, s)
                End If
            End Get
            Set(ByVal value As Relationship)
                If Simulated And Not SimulatedRelationships Is Nothing Then
                    SimulatedRelationships(Me, s) = value
                Else
                    Relationships(Me, s) = value
                End If
            End Set
        End Property

        Public ReadOnly Property AllInjuriesTreated() As Boolean
            Get
                ' With no injuries the loop never runs, so an uninjured survivor counts as fully
                ' treated.
                For Each i As Injury In _Injuries
                    If Not i.Treated Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        Public ReadOnly Property ExtentOfInjuries() As Integer
            Get
                Dim magnitude As Integer = 0
                ' Adds up the magnitude of every injury, treated or not; with no injuries the
                ' result is 0.
                For Each inj As Injury In _Injuries
                    magnitude += inj.InjuryMagnitude
                Next
                Return magnitude
            End Get
        End Property

        Public ReadOnly Property Dead() As Boolean
            Get
                ' During an impromptu battle simulation only the simulated death flag is reported,
                ' so a survivor who dies in a simulation still reads as alive outside it.
                If BattleManager.ImpromptuBattleSimulationMode Then
                    Return _simDead
                Else
                    Return _dead
                End If
            End Get
        End Property

        ''' <summary>
        ''' Locks the whole location list first and then each location's survivor list, and returns
        ''' the first location holding this survivor, or Nothing if none does.
        ''' </summary>
        Private Function GetCurrentLocation() As LocationManager.Location
            SyncLock LocationManager.Locations
                For Each l As LocationManager.Location In LocationManager.Locations
                    SyncLock l.Survivors
                        If l.Survivors.Contains(Me) Then
                            Return l
                        End If
                    End SyncLock
                Next
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Location keeps returning its stored value until this is called, so it must follow any
        ''' move of the survivor between location survivor lists.
        ''' </summary>
        Public Sub RefreshLocationCache()
            _locationCached = False
        End Sub

        Public ReadOnly Property Location() As LocationManager.Location
            Get
                ' A result of Nothing is stored and flagged too, so a survivor found in no
                ' location stays without a location until the cache is refreshed.
                If Not _locationCached Then
                    _cachedLocation = GetCurrentLocation()
                    _locationCached = True
                End If
                Return _cachedLocation
            End Get
        End Property

        ''' <summary>
        ''' Writes the lists in a fixed order: Rumours, Items, ItemsToTake and Injuries, then the
        ''' two location indices, then one modifier list per statistic.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            saver.StartList("Rumours")
            For Each r As Rumour In Rumours.Values
                ' Rumours that are not finalised are skipped, and the ones that are saved go in as
                ' XML strings rather than objects.
                If r.Finalised Then
                    saver.AddToList(r.ToXML())
                End If
            Next
            saver.EndList()
            saver.StartList("Items")
            For Each item In _Items
                saver.AddToList(item)
            Next
            saver.EndList()
            saver.StartList("ItemsToTake")
            For Each item In ItemsToTake
                saver.AddToList(item)
            Next
            saver.EndList()
            saver.StartList("Injuries")
            For Each inj In Injuries
                saver.AddToList(inj)
            Next
            saver.EndList()
            ' Locations are stored as their position in GameState.Locations.AllLocations rather
            ' than as objects, so restoring them depends on that list keeping the same order.
            saver.Save("OriginLocation", GameState.Locations.AllLocations.IndexOf(OriginLocation))
            saver.Save("DestinationLocation", GameState.Locations.AllLocations.IndexOf(DestinationLocation))
            ' Each statistic gets its own list, named from the statistic's name plus "StatMods".
            ' Each modifier is stored as Name|Modifier|Duration; for example a modifier named
            ' Rested with value 2 and duration 12 becomes "Rested|2|12".
            For I As Integer = 0 To Statistics.Count - 1
                Dim sStat As SurvivorStatistics.Stat = Statistics(I)
                Dim statName As String = SurvivorStatistics.GetStatNameForIndex(I)
                saver.StartList(statName & "StatMods")
                For Each smod As SurvivorStatistics.Stat.StatModifier In sStat.Modifiers.Values
                    Dim modString As String = smod.Name & "|" & smod.Modifier.ToString & "|" & smod.Duration.ToString
                    saver.AddToList(modString)
                Next
                saver.EndList()
            Next
        End Sub

    End Class
#End Region
End Class
