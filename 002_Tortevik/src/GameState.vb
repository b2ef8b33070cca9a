''' <summary>
''' GameState is a shared, static entry point to game data. Its nested classes group properties that
''' mostly read and write state held by GameManager, SurvivorManager, LocationManager, EventsManager
''' and RescueItemManager. A few members build a new list on every read instead of returning the
''' manager's own collection: living survivors, filtered locations and active tasks. Setting the
''' weather also drives the rain audio. LastTurn keeps a cloned snapshot of relationships, and
''' Globals is a string-keyed value bag that ClearGame empties.
''' </summary>
Public Class GameState

    ''' <summary>
    ''' Shared by the whole game. ClearGame empties only this bag and leaves the nested classes'
    ''' state and the managers untouched.
    ''' </summary>
    Public Shared Globals As New GlobalsCollection


    Public Shared ReadOnly Property GameMode As GameManager.GameModes
        Get
            Return GameManager.CurrentGameMode
        End Get
    End Property


    Public Shared Sub ClearGame()
        Globals.Clear()
    End Sub

    Public Class Environment
        ''' <summary>
        ''' Stays Normal until SetWeather is called, because no other code here writes it.
        ''' </summary>
        Private Shared _weather As WeatherStates = WeatherStates.Normal

        Public Shared ReadOnly Property Weather As WeatherStates
            Get
                Return _weather
            End Get
        End Property

        ''' <summary>
        ''' The new state is stored first and the Select reads it back, so the audio matches the new
        ''' weather. Normal and NormalNight both fade rain out. There is no check for an unchanged
        ''' state, so calling it twice with Storming plays the storm start twice.
        ''' </summary>
        Public Shared Sub SetWeather(state As WeatherStates)
            _weather = state
            Select Case Weather
                Case WeatherStates.Raining
                    AudioManager.FadeInRain(True)
                Case WeatherStates.Storming
                    AudioManager.PlayStormStart()
                    AudioManager.FadeInRain(False)
                Case Else
                    AudioManager.FadeOutRain()
            End Select
        End Sub

        Enum WeatherStates
            Normal
            Raining
            Storming
            NormalNight
        End Enum

    End Class

    Public Class Survivors
        Public Shared ReadOnly Property AllSurvivors As SurvivorManager.SurvivorCollection
            Get
                Return SurvivorManager.Survivors
            End Get
        End Property
        Public Shared ReadOnly Property DeadSurvivors As List(Of SurvivorManager.DeadSurvivor)
            Get
                Return SurvivorManager.DeadSurvivors
            End Get
        End Property
        ''' <summary>
        ''' Builds a fresh collection on each read, keeping survivors whose Dead flag is False. For
        ''' example, three survivors with one dead gives two. Adding to or removing from the result
        ''' does not change SurvivorManager.Survivors, though the survivor objects are the same
        ''' instances.
        ''' </summary>
        Public Shared ReadOnly Property LivingSurvivors As SurvivorManager.SurvivorCollection
            Get
                Dim living As New SurvivorManager.SurvivorCollection
                For Each surv In SurvivorManager.Survivors
                    If surv.Dead = False Then
                        living.Add(surv)
                    End If
                Next
                Return living
            End Get
        End Property
        Public Shared ReadOnly Property SurvivorPool As SurvivorManager.SurvivorCollection
            Get
                Return SurvivorManager.SurvivorPool
            End Get
        End Property
        Public Shared Property Relationships As SurvivorManager.RelationshipCollection
            Get
                Return SurvivorManager.Relationships
            End Get
            Set(value As SurvivorManager.RelationshipCollection)
                SurvivorManager.Relationships = value
            End Set
        End Property


        ''' <summary>
        ''' Unlike its neighbours this auto-property holds its own storage rather than passing
        ''' through to SurvivorManager, and nothing in this file resets it, ClearGame included.
        ''' </summary>
        Public Shared Property InfectedSurvivorsThisTurn As New SurvivorManager.SurvivorCollection
    End Class


    Public Class LastTurn
        ''' <summary>
        ''' Kept separate from SurvivorManager.Relationships, so changes to the live relationships
        ''' after Store do not appear here.
        ''' </summary>
        Private Shared _relationships As New SurvivorManager.RelationshipCollection

        ''' <summary>
        ''' Clears the snapshot and then adds a clone of each live relationship, so repeated calls
        ''' replace the snapshot rather than append to it. It must run before the live relationships
        ''' change if it is to capture their earlier values.
        ''' </summary>
        Public Shared Sub Store()
            _relationships.Clear()
            For Each relate In GameState.Survivors.Relationships
                _relationships.Add(relate.Clone)
            Next
        End Sub
        Public Shared Property Relationships As SurvivorManager.RelationshipCollection
            Get
                Return _relationships
            End Get
            Set(value As SurvivorManager.RelationshipCollection)
                ' Assigning swaps the snapshot object itself, and later Store calls clear and
                ' refill whatever collection was assigned.
                _relationships = value
            End Set
        End Property

    End Class

    Public Class Locations

        Enum LocationFilter
            All
            Accessible
            Inaccessible
        End Enum

        ''' <summary>
        ''' The starting location is the same object as LocationManager.Safehouse, so setting one
        ''' sets the other.
        ''' </summary>
        Public Shared Property StartingLocation As LocationManager.Location
            Get
                Return LocationManager.Safehouse
            End Get
            Set(value As LocationManager.Location)
                LocationManager.Safehouse = value
            End Set
        End Property

        Public Shared Property AllLocations As List(Of LocationManager.Location)
            Get
                Return LocationManager.Locations
            End Get
            Set(value As List(Of LocationManager.Location))
                LocationManager.Locations = value
            End Set
        End Property

        Public Shared Property SelectedLocation As LocationManager.Location
            Get
                Return LocationManager.SelectedLocation
            End Get
            Set(value As LocationManager.Location)
                LocationManager.SelectedLocation = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new list in LocationManager.Locations order. All copies every location,
        ''' Accessible keeps those whose Inaccessible flag is False, and Inaccessible keeps those
        ''' where it is True. For example, five locations with two inaccessible give three for
        ''' Accessible.
        ''' </summary>
        Public Shared Function GetLocationsBy(Optional filter As LocationFilter = LocationFilter.All) As List(Of LocationManager.Location)
            Dim locs As List(Of LocationManager.Location) = New List(Of LocationManager.Location)
            For Each Loc As LocationManager.Location In LocationManager.Locations
                Select Case filter
                    Case LocationFilter.All : locs.Add(Loc)
                    Case LocationFilter.Inaccessible : If Loc.Inaccessible = True Then locs.Add(Loc)
                    Case LocationFilter.Accessible : If Loc.Inaccessible = False Then locs.Add(Loc)
                End Select
            Next
            Return locs
        End Function

    End Class

    Public Class Tasks

        ''' <summary>
        ''' Concatenates each location's ActiveTasks, in location order, into a new list on every
        ''' read, so tasks are grouped by location.
        ''' </summary>
        Public Shared ReadOnly Property ActiveTasks As List(Of TaskManager.Task)
            Get
                Dim actTasks As New List(Of TaskManager.Task)
                For Each Loc As LocationManager.Location In LocationManager.Locations
                    actTasks.AddRange(Loc.ActiveTasks)
                Next
                Return actTasks
            End Get
        End Property
    End Class


    Public Class Dilemmas

        Public Shared Property CurrentDilemma As EventsManager.Dilemma
            Get
                Return EventsManager.CurrentDilemma
            End Get
            Set(value As EventsManager.Dilemma)
                EventsManager.CurrentDilemma = value
            End Set
        End Property
        Public Shared Property ActiveDilemmas As List(Of EventsManager.Dilemma)
            Get
                Return EventsManager.ActiveDilemmas
            End Get
            Set(value As List(Of EventsManager.Dilemma))
                EventsManager.ActiveDilemmas = value
            End Set
        End Property
        Public Shared Property PastDilemmas As List(Of EventsManager.Dilemma)
            Get
                Return EventsManager.PastDilemmas
            End Get
            Set(value As List(Of EventsManager.Dilemma))
                EventsManager.PastDilemmas = value
            End Set
        End Property

    End Class

    Public Class Time

        Public Shared ReadOnly Property IsDay As Boolean
            Get
                ' Hours 6 through 17 count as day. For example, 17:59 is day and 18:00 is not, and
                ' 05:59 is night.
                If GameManager.CurrentDate.Hour >= 6 And GameManager.CurrentDate.Hour < 18 Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public Shared Property Now As Date
            Get
                Return GameManager.CurrentDate
            End Get
            Set(value As Date)
                GameManager.CurrentDate = value
            End Set
        End Property

        ''' <summary>
        ''' Equality is decided by AreGameDatesEqual rather than by comparing the dates with the =
        ''' operator. With no declared return type, the function returns Object.
        ''' </summary>
        Public Shared Function IsNow(dt1 As Date)
            Return GameManager.Functions.AreGameDatesEqual(Now, dt1)
        End Function


    End Class

    Public Class RescueItems

        Public Shared ReadOnly Property Discovered As List(Of RescueItemManager.RescueItem)
            Get
                Return RescueItemManager.DiscoveredRescueItems
            End Get
        End Property

    End Class

#Region "Globals Collection"
    Public Class GlobalsCollection
        Private _values As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Friend access lets other code in the assembly use the backing dictionary directly,
        ''' bypassing the indexer's insert-on-read behaviour.
        ''' </summary>
        Friend ReadOnly Property BaseDictionary As Dictionary(Of String, Object)
            Get
                Return _values
            End Get
        End Property

        ''' <summary>
        ''' Reading a missing key inserts it with defaultValue (Nothing if omitted) and returns
        ''' that, so a read also creates an entry and ContainsKey then returns True. For example, on
        ''' an empty bag Globals("x", 5) returns 5 and stores it, and a later Globals("x", 9) still
        ''' returns 5. The setter removes and re-adds, which overwrites, and ignores defaultValue.
        ''' </summary>
        Default Public Property Item(key As String, Optional defaultValue As Object = Nothing) As Object
            Get
                If Not _values.ContainsKey(key) Then
                    _values.Add(key, defaultValue)
                End If
                Return _values(key)
            End Get
            Set(value As Object)
                If _values.ContainsKey(key) Then
                    _values.Remove(key)
                End If
                _values.Add(key, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the indexer, it never inserts: a missing key throws. A present key is converted
        ''' with CType, which throws if the stored value cannot convert to T.
        ''' </summary>
        Public Function GetValue(Of T)(key As String) As T
            If _values.ContainsKey(key) Then
                Return CType(_values(key), T)
            End If
            Throw New Exception("Key '" & key & "' does not exist in the Globals collection.")
        End Function

        Public Function ContainsKey(key As String) As Boolean
            If _values.ContainsKey(key) Then Return True
            Return False
        End Function

        Public Sub Clear()
            _values.Clear()
        End Sub

    End Class
#End Region

End Class
