Imports System.ComponentModel
Imports System.Reflection
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' All state here is Shared. The simulation loop runs on a BackgroundWorker thread, while finish
''' handling and dilemma display run on the UI thread.
''' </summary>
Public Class EventsManager

#Region "Dynamic Event System"
    ''' <summary>
    ''' Enumerator which defines the origin and type of game event
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GameEventTypes
        ''' <summary>
        ''' GetPendingTaskList and GetActiveTaskList compare against 4, TaskList's value counting
        ''' from None = 0. Finalise compares against ChildGameEvent's value, 6. Members must keep
        ''' their positions.
        ''' </summary>
        None
        SuggestRaid
        SuggestInvestigate
        BuildBarricades
        TaskList
        DistributeFood
        ChildGameEvent
        SurvivorDeath
        TaskListCompleted
        InitialSafehouseSearch
        InitialSafehouseBarricade
        Dynamic
    End Enum

    ''' <summary>
    ''' Enumerator which defines the type of token
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TokenTypes
        ''' <summary>
        ''' Event data for these tokens is keyed by the member's number as a string;
        ''' AssignedSurvivors, for example, is "12". Inserting or reordering members changes those
        ''' keys.
        ''' </summary>
        None
        LocationName
        LocationAddress
        Resources
        Tone
        EagerSurvivors
        ApatheticSurvivors
        OpposedSurvivors
        WorkingSurvivors
        LazySurvivors
        AddEntry
        CancelEntry
        AssignedSurvivors
        TalkToSurvivor
        AddSurvivor
        Location
        Resource
        Region
        AddResource
        ChangeWeapon
        RepeatEvent
        SetTime
        BarricadeStrength
        Door
        HasHave
        IsAre
        DontDoesnt
        TimeAssessment
        CurrentPhase
        NextPhase
        TaskCompletionMethod
        TaskRank
        BarricadeMaterials
        SingleSurvivorNoLink
        SurvivorFoodAllocation
        SurvivorFoodAllocationReaction
        AddFood
        Custom
        AddBarricadeMaterial
        WorkUnits
        CurrentTask
        DeathType
        DyingSurvivor
        DeathLocation
        InitialSafehouseSearchJudgeSuccess
        Dynamic
    End Enum

    ''' <summary>
    ''' Enumerator which defines the type of child game event
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ChildGameEventTypes
        None
        EagerSurvivors
        ApatheticSurvivors
        OpposedSurvivors
        BarricadeTask
        HungrySurvivor
        [Dynamic]
    End Enum

    ''' <summary>
    ''' Enumerator which defines the type of entity requested from the GetRegisteredEntity() method
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum GameTypes
        GameEvent
        ChildGameEvent
        Token
    End Enum

    ''' <summary>
    ''' Enumerator which defines the priority of an event
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EventPriority
        Major
        Minor
    End Enum

    ''' <summary>
    ''' Represents a dynamic event
    ''' </summary>
    ''' <remarks></remarks>
    Public Class GameEvent
        ' Stores event type
        Private m_EventType As String

        ' Stores child event type
        Private m_ChildEventType As ChildGameEventTypes

        ' Stores the location of the game event
        Private m_Location As LocationManager.Location

        ' Stores the trigger date of the game event
        Private m_TriggerDateTime As New Date

        ' Specifies the parent game event if one exists
        Private m_ParentGameEvent As GameEvent

        ' Specifies the parser method used to manipulate the event
        Private m_EventParser As EventParserDelegate

        ' Specifies the trigger method used to determine if the event can be fired
        Private m_EventTrigger As EventTriggerDelegate

        ' Specifies the resolve method used to perform additional processing on events when the simulation loop has completed
        Private m_EventResolver As EventResolverDelegate

        ' Specifies the finaliser method to be invoked after everything has been parsed
        Private m_EventFinaliser As EventFinaliserDelegate

        ' Specifies the cancel delegate method
        Private m_CancelHandler As CancelDelegate = Nothing

        ' Specifies if this event should be ignored during the simulation
        Private m_IgnoreSimulation As Boolean

        ' Stores converted text
        Private m_DisplayText As String

        ' Stores template text
        Private m_TemplateText As String = ""

        ' Keep a reference of link information
        Private m_TokenInfo As New Dictionary(Of String, LinkLabel.Link)

        ' Stores removed tokens
        Private m_RemovedTokens As New List(Of String)

        ' Stores a reference to the event tracker
        Private m_EventControl As Object

        ' Stores child game events
        Private m_ChildGameEvents As New List(Of GameEvent)

        ' Stores event arguments
        Private m_EventData As New Dictionary(Of String, Object)

        ' Identifies whether the event was resolved
        Private m_Completed As Boolean

        ' Stores the priority of the event
        Private m_Priority As EventPriority

        ' Stores if the event has been finalised
        Private m_Finalised As Boolean

        ' Stores if the event has resolved itself
        Private m_Resolved As Boolean

        ' Stores if the event is major
        Private m_MajorEvent As Boolean

        ' Stores if the event has been parsed at least once
        Private m_ParsedOnce As Boolean = False

        ' Stores if the event will periodically repeat
        Private m_Periodic As Boolean = False

        ' Stores the periodic interval of the event if it is to be periodic
        Private m_Interval As Integer = 0

        ''' <summary>
        ''' Indicates that the event should be ignored during the simulator loop
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IgnoredBySimulation As Boolean
            Get
                Return m_IgnoreSimulation
            End Get
            Set(value As Boolean)
                m_IgnoreSimulation = value
            End Set
        End Property

        ''' <summary>
        ''' Calls the resolve method of the event
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Resolve()
            m_Resolved = True
            ' m_Resolved is set even without a resolver, so Resolved reports that the call
            ' happened, not that a handler ran.
            If m_EventResolver Is Nothing = False Then m_EventResolver.Invoke(Me)
        End Sub

        ''' <summary>
        ''' Stores the time elapsed between subsequent periods
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Interval As Integer
            Get
                Return m_Interval
            End Get
            Set(value As Integer)
                m_Interval = value
            End Set
        End Property

        ''' <summary>
        ''' Specifies the event is periodic
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsPeriodic As Boolean
            Get
                Return m_Periodic
            End Get
            Set(value As Boolean)
                m_Periodic = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the delegate method to parse the resolve information
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventResolver As EventResolverDelegate
            Get
                Return m_EventResolver
            End Get
            Set(value As EventResolverDelegate)
                m_EventResolver = value
            End Set
        End Property

        ''' <summary>
        ''' Identifies if the event has resolved itself yet
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Resolved As Boolean
            Get
                Return m_Resolved
            End Get
        End Property

        ''' <summary>
        ''' Identifies the status of the major event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsMajor As Boolean
            Get
                Return m_MajorEvent
            End Get
            Set(value As Boolean)
                m_MajorEvent = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the cancel delegate method
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CancelHandler As CancelDelegate
            Get
                Return m_CancelHandler
            End Get
            Set(value As CancelDelegate)
                m_CancelHandler = value
            End Set
        End Property

        ''' <summary>
        ''' Specifies the priority of the event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Priority As EventPriority
            Get
                Return m_Priority
            End Get
            Set(value As EventPriority)
                m_Priority = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the event finalised delegate method
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventFinaliser As EventFinaliserDelegate
            Get
                Return m_EventFinaliser
            End Get
            Set(value As EventFinaliserDelegate)
                m_EventFinaliser = value
            End Set
        End Property

        ''' <summary>
        ''' Identifies if the event has been finalised yet
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Finalised As Boolean
            Get
                Return m_Finalised
            End Get
        End Property

        ''' <summary>
        ''' Identifies if the event has been parsed once yet
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property HasParsedOnce As Boolean
            Get
                Return m_ParsedOnce
            End Get
        End Property

        ''' <summary>
        ''' Adds the event to the list of pending events
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub AddToPendingEvents()
            ' The guard queues an event only once. The same event may still also sit in
            ' EventQueue.
            If PendingEvents.Contains(Me) = False Then
                PendingEvents.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' Adds token information to a reference to a token
        ''' </summary>
        ''' <param name="tokenType">The token type the information will be stored as</param>
        ''' <param name="tokenString">The text which will be used</param>
        ''' <param name="replaceOnly">Specifies whether the tokenString should be replaced directly in the display text or not</param>
        ''' <remarks></remarks>
        Public Sub AddTokenInfo(tokenType As String, tokenString As String, Optional ByVal replaceOnly As Boolean = False, Optional ByVal referenceObject As Object = Nothing)
            ' With replaceOnly, the text is written straight in with no link. Otherwise a random
            ' placeholder of the same length as the text stands in for it, and TokenInfo maps the
            ' placeholder to the link.
            If replaceOnly Then
                ' Replace directly
                Text = Text.Replace(Token(tokenType), tokenString)
            Else
                ' Replace indirectly
                Dim newToken As String = GenerateUniqueTokenSignature(tokenString.Length)
                ' Create a link
                Dim link As LinkLabel.Link
                ' CreateLink finds the token in the current Text, so the link is built before the
                ' Replace below. A string wrapped in [ ] becomes an option link that leaves out
                ' the brackets.
                If tokenString.StartsWith("[") And tokenString.Trim.EndsWith("]") Then
                    ' Create a removal link
                    link = CreateLink(Me, tokenType, tokenString, True)
                Else
                    ' Create a normal link
                    link = CreateLink(Me, tokenType, tokenString, False)

                End If
                ' The optional reference object travels with the link in Tag.
                link.Tag = referenceObject

                ' Set the display text to reflect the original token
                Text = Text.Replace(Token(tokenType), newToken)

                ' Add the link
                TokenInfo.Add(newToken, link)
            End If
        End Sub
        Public Sub AddTokenInfo(tokenType As TokenTypes, tokenString As String, Optional ByVal replaceOnly As Boolean = False, Optional ByVal referenceObject As Object = Nothing)
            ' Forwards the token's enum name, not its number.
            AddTokenInfo(CType(tokenType, TokenTypes).ToString, tokenString, replaceOnly, referenceObject)
        End Sub

        ''' <summary>
        ''' Indicates the game event can be finalised
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Finalise()
            ' Finalising happens once; later calls do nothing, including the control update.
            If m_Finalised = False Then
                m_Finalised = True

                ' Finalise all child events first
                For Each e As GameEvent In ChildEvents
                    ' Children are finalised first, so their token text is ready before the
                    ' parent's finaliser and control update run.
                    e.Finalise()
                Next

                ' Rebuilds Text from TemplateText, discarding any text set since the last parse.
                GenerateTokenInfo()
                ' Child events are not finalised on their own
                If m_EventType <> CInt(GameEventTypes.ChildGameEvent).ToString Then
                    ' ChildGameEventAdd stores GameEventTypes.ChildGameEvent in the String
                    ' property, which VB converts to "6". Such child events never run a finaliser.
                    If m_EventFinaliser Is Nothing = False Then m_EventFinaliser.Invoke(Me)
                End If

                ' Update the control
                If m_EventControl Is Nothing = False Then m_EventControl.UpdateControl()
            End If
        End Sub

        ''' <summary>
        ''' Returns the collection of child game events
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ChildEvents As List(Of GameEvent)
            Get
                Return m_ChildGameEvents
            End Get
        End Property

        ''' <summary>
        ''' Returns or sets the child event type
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ChildEventType As ChildGameEventTypes
            Get
                Return m_ChildEventType
            End Get
            Set(value As ChildGameEventTypes)
                m_ChildEventType = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the event data collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventData As Dictionary(Of String, Object)
            Get
                Return m_EventData
            End Get
            Set(value As Dictionary(Of String, Object))
                m_EventData = value
            End Set
        End Property

        ''' <summary>
        ''' Identifies if the game event has been initialised
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsInitialised As Boolean
            Get
                ' VB compares a String with Nothing as with the empty string, so this is True only
                ' once a non-empty template is set.
                Return m_TemplateText <> Nothing
            End Get
        End Property

        ''' <summary>
        ''' Adds event data
        ''' </summary>
        ''' <param name="datatype">The token type</param>
        ''' <param name="data">The data to associate with the token type</param>
        ''' <remarks></remarks>
        Public Sub EventDataAdd(datatype As TokenTypes, data As Object)
            ' The key is the enum's number converted to a string (AssignedSurvivors becomes "12").
            ' Adding the same key again replaces the value.
            If m_EventData.ContainsKey(CInt(datatype)) Then m_EventData.Remove(CInt(datatype))
            m_EventData.Add(CInt(datatype), data)
        End Sub
        Public Sub EventDataAdd(datatype As String, data As Object)
            ' Shares the dictionary with the enum overload. Names are stored as given and are not
            ' converted to numbers.
            If m_EventData.ContainsKey(datatype) Then m_EventData.Remove(datatype)
            m_EventData.Add(datatype, data)
        End Sub

        ''' <summary>
        ''' Returns or sets the collection of removed tokens
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RemovedTokens As List(Of String)
            Get
                Return m_RemovedTokens
            End Get
            Set(value As List(Of String))
                m_RemovedTokens = value
            End Set
        End Property

        ''' <summary>
        ''' Generates the token information for the display text
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GenerateTokenInfo()
            ' Get the display text from the template text
            m_DisplayText = m_TemplateText
            ' RemovedTokens is cleared even for an empty template, but TokenInfo is cleared only
            ' when there is text.
            RemovedTokens.Clear()

            ' Store the link count first
            Dim addLinksCount As Integer = GetAddLinkCount(Me)
            Dim tempLinks As Integer = addLinksCount

            ' Go through each token type, parse it
            If m_DisplayText.Length > 0 Then
                m_TokenInfo.Clear()

                ' A numeric key is turned into its enum placeholder; a name is used as given. A
                ' parser runs only if its placeholder is in the text when its turn comes.
                For Each s In TokenParsers.Keys
                    If IsNumeric(s) Then
                        Dim tokenType As TokenTypes = CType(Convert.ToInt32(s), TokenTypes)
                        If m_DisplayText.Contains(Token(tokenType)) Then
                            TokenParsers(s).Invoke(Me)
                        End If
                    Else
                        If m_DisplayText.Contains(Token(s)) Then
                            TokenParsers(s).Invoke(Me)
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>Returns or sets the collection of link information for tokens</summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TokenInfo As Dictionary(Of String, LinkLabel.Link)
            Get
                Return m_TokenInfo
            End Get
            Set(value As Dictionary(Of String, LinkLabel.Link))
                m_TokenInfo = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the template text string
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TemplateText As String
            Get
                Return m_TemplateText
            End Get
            Set(value As String)
                ' The template can be set only once. Later assignments are ignored while it is
                ' non-empty.
                If m_TemplateText.Length = 0 Then
                    m_TemplateText = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Adds a child game event
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ChildGameEventAdd(gEvent As GameEvent)
            ' EventType is stored as the enum's number, "6". ExistsEventData and GetEventData then
            ' fall back to this parent.
            gEvent.EventType = GameEventTypes.ChildGameEvent
            gEvent.ParentGameEvent = Me
            m_ChildGameEvents.Add(gEvent)
        End Sub

        ''' <summary>
        ''' Removes a child game event
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ChildGameEventRemove(gEvent As GameEvent)
            gEvent.EventType = GameEventTypes.None
            ' Removal restores the child's defaults; ChildGameEventClear below does not.
            gEvent.ParentGameEvent = Nothing
            m_ChildGameEvents.Remove(gEvent)
        End Sub

        ''' <summary>
        ''' Empties all child game events
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ChildGameEventClear()
            Do While m_ChildGameEvents.Count > 0
                ' Each cleared child's own child list becomes Nothing, so a cleared child must not
                ' be finalised or parsed again. Its ParentGameEvent and EventType keep their old
                ' values.
                m_ChildGameEvents(0).m_ChildGameEvents = Nothing
                m_ChildGameEvents.RemoveAt(0)
            Loop
        End Sub

        ''' <summary>
        ''' Flags the event as completed
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub MarkAsCompleted()
            m_Completed = True
            ' CleanEventQueue removes completed events from EventQueue at the end of each run and
            ' then empties CompletedEvents.
            CompletedEvents.Add(Me)

        End Sub

        ''' <summary>
        ''' Returns or sets a flag which specifies if the event is completed
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Completed As Boolean
            Get
                Return m_Completed
            End Get
            Set(value As Boolean)
                m_Completed = value
            End Set
        End Property

        ''' <summary>
        ''' Returns true if the event can be run
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RunEvent() As Boolean
            ' Specify the event will not fire by default
            Dim result As Boolean = False

            ' Check for date/time events
            If m_TriggerDateTime <> Nothing Then
                ' Check if the event can be triggered
                If GameState.Time.Now >= m_TriggerDateTime Then result = True

            End If

            ' Don't use the trigger function if the event is already ready to fire or is complete
            If result = False And m_EventTrigger Is Nothing = False Then
                ' The delegate runs only while the trigger date has not been reached. An unset
                ' date (Date's default) counts as no date trigger.
                result = m_EventTrigger.Invoke(Me)


                ' Check if we have fired, in which case we need to set up the next trigger date
                If result And m_Periodic Then
                    ' Only a delegate firing moves a periodic event's date: with Interval 30 and a
                    ' firing at 10:00, the next date is 10:30. A firing by date leaves the date
                    ' alone, so later calls keep returning True until it changes.
                    m_TriggerDateTime = GameState.Time.Now.AddMinutes(m_Interval)
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Parses data the game event
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ParseEvent(Optional ByVal ParseParent As Boolean = True)
            ' Children are parsed with ParseParent False so they do not call back into this
            ' parent, which parses itself next.
            For Each gEvent As GameEvent In m_ChildGameEvents
                gEvent.ParseEvent(False)
            Next

            m_ParsedOnce = True
            ' A parser is required; ParseEvent on an event without one throws
            ' NullReferenceException.
            m_EventParser.Invoke(Me)
            ' Token info is rebuilt from the template after the parser has filled the event data.
            GenerateTokenInfo()
            If m_EventControl Is Nothing = False Then m_EventControl.UpdateControl()

            ' Parse parent if present
            If ParseParent Then
                If ParentGameEvent Is Nothing = False Then
                    ' The parent re-parses all its children, this one included, so parsing one
                    ' child costs a full parse of the family.
                    ParentGameEvent.ParseEvent(True)
                End If
            End If

            ' Re-parse every event so that the cancel times are updated accurately
            If EventsManager.IsParsingAllEvents = False Then
                ' The flag makes nested ParseEvent calls skip this block, so each top-level call
                ' re-parses every pending event once instead of recursing without end. Parsers
                ' must not add to or remove from PendingEvents while it is being enumerated.
                IsParsingAllEvents = True
                For Each e As GameEvent In PendingEvents
                    e.ParseEvent()
                Next
                EventsManager.IsParsingAllEvents = False
            End If
        End Sub

        ''' <summary>
        ''' Returns or sets the parser method which deals with the event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventParser As EventParserDelegate
            Get
                Return m_EventParser
            End Get
            Set(value As EventParserDelegate)
                m_EventParser = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the trigger method which determines if the event is triggered
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventTrigger As EventTriggerDelegate
            Get
                Return m_EventTrigger
            End Get
            Set(value As EventTriggerDelegate)
                m_EventTrigger = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the display text
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Text As String
            Get
                Return m_DisplayText
            End Get
            Set(value As String)

                m_DisplayText = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the parent event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ParentGameEvent As GameEvent
            Get
                Return m_ParentGameEvent
            End Get
            Set(value As GameEvent)
                m_ParentGameEvent = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the control which displays this event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Control As Object
            Get
                Return m_EventControl
            End Get
            Set(value As Object)
                m_EventControl = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the initial start date & time for the event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TriggerDateTime As Date
            Get
                Return m_TriggerDateTime
            End Get
            Set(value As Date)
                m_TriggerDateTime = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the location the event occurred or will occur at
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Location As LocationManager.Location
            Get
                Return m_Location
            End Get
            Set(value As LocationManager.Location)
                m_Location = value
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the event type
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EventType As String
            Get
                Return m_EventType
            End Get
            Set(value As String)
                m_EventType = value
            End Set
        End Property

        ''' <summary>
        ''' Checks if the specified event data exists already
        ''' </summary>
        ''' <param name="edType">The TokenType identifying the event data to check for</param>
        ''' <param name="fromChild">Specifies if the request is from a child event</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ExistsEventData(edType As String, Optional ByVal fromChild As Boolean = False) As Boolean
            ' Convert external token to internal token
            edType = ToInternalToken(edType)
            ' Token names are first converted to their enum number ("AssignedSurvivors" to "12"),
            ' so a name and its number find the same entry. This checks this event and its direct
            ' parent only; GetEventData walks every ancestor.
            If m_EventData.ContainsKey(edType) Then Return True

            If m_ParentGameEvent Is Nothing = False Then
                If m_ParentGameEvent.EventData.ContainsKey(edType) Then Return True
            End If
            Return False
        End Function
        Public Function ExistsEventData(edType As TokenTypes, Optional ByVal fromChild As Boolean = False) As Boolean
            Return ExistsEventData(CInt(edType).ToString(), False)
        End Function

        ''' <summary>
        ''' Returns data belonging to the specified token type
        ''' </summary>
        ''' <param name="edType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEventData(edType As TokenTypes, Optional ByVal fromChild As Boolean = False) As Object
            ' Looks up the enum's number string, then walks up the parent chain. Returns Nothing
            ' if no ancestor holds the key.
            If m_EventData.ContainsKey(CInt(edType)) Then Return m_EventData(CInt(edType))

            ' Check the parent event
            If m_ParentGameEvent Is Nothing = False Then
                Return m_ParentGameEvent.GetEventData(edType)
            End If

            Return Nothing
        End Function
        Public Function GetEventData(edType As String, Optional ByVal fromChild As Boolean = False) As Object
            ' The key is used as given, with no name-to-number conversion. Enum-backed entries
            ' must be asked for by number ("12", not "AssignedSurvivors").
            If m_EventData.ContainsKey(edType) Then Return m_EventData(edType)

            ' Check the parent event
            If m_ParentGameEvent Is Nothing = False Then
                Return m_ParentGameEvent.GetEventData(edType)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Adds the event to the event queue
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub AddToEventQueue()
            ' Unlike AddToPendingEvents, there is no duplicate check here.
            EventQueue.Add(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Holds a reference to a periodic event
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PeriodicGameEvent
        ''' <summary>
        ''' Stores the date/time the first event will be triggered, which is also used as an interval between subsequent events
        ''' </summary>
        ''' <remarks></remarks>
        Private TriggerDateTime As Date = Nothing

        ''' <summary>
        ''' Specifies the method to call on trigger
        ''' </summary>
        ''' <remarks></remarks>
        Private OnTrigger As PeriodicEventOnTriggerDelegate = Nothing

        ''' <summary>
        ''' Specifies the source assembly this event comes from
        ''' </summary>
        ''' <remarks></remarks>
        Private FromAssembly As String

        ''' <summary>
        ''' Stores the fallback timespan if the periodic event has reset itself during a simulation run
        ''' </summary>
        ''' <remarks></remarks>
        Private FallbackTriggerTimeSpan As TimeSpan

        ''' <summary>
        ''' Sets if we have a reference to a fail-safe time span
        ''' </summary>
        ''' <remarks></remarks>
        Private HaveValidTriggerDateRecord As Boolean = False

        ''' <summary>
        ''' Specifies if the event is critical or not
        ''' </summary>
        ''' <remarks></remarks>
        Private Critical As Boolean = False

        ''' <summary>
        ''' Returns if the event is critical
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsCriticalEvent As Boolean
            Get
                Return Critical
            End Get
        End Property

        ''' <summary>
        ''' Creates an empty instance of the periodic event
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates an instance of the periodic event
        ''' </summary>
        ''' <param name="source">Specifies the original assembly the event is from</param>
        ''' <param name="first_trigger_date">Specifies the first date/time of trigger</param>
        ''' <param name="triggerDelegate">The delegate to call when the event is triggered</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal source As String, ByVal first_trigger_date As Date, ByVal triggerDelegate As PeriodicEventOnTriggerDelegate, Optional isCritical As Boolean = False)
            FromAssembly = source
            TriggerDateTime = first_trigger_date
            OnTrigger = triggerDelegate
            Critical = isCritical
        End Sub

        ''' <summary>
        ''' Returns the source module that the event came from
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSourceModule() As String
            Return FromAssembly
        End Function

        ''' <summary>
        ''' The script's initialiser, which sets the event's globals; EventsManager.ClearGame runs it again.
        ''' </summary>
        Public Initialiser As MethodInfo

        ''' <summary>
        ''' Runs the initialiser again for the next game: its globals are set afresh and its first trigger
        ''' date counts from no date, so the event fires as the next game's turns begin.
        ''' </summary>
        Public Sub Initialise()
            Dim args(Initialiser.GetParameters.Length - 1) As Object
            args(0) = Date.MinValue
            If args.Length > 1 Then args(1) = New List(Of GameManager.GameModes)
            Initialiser.Invoke(Nothing, args)
            TriggerDateTime = args(0)
        End Sub

        ''' <summary>
        ''' Runs the periodic event
        ''' </summary>
        ''' <remarks>
        ''' Will do the following;
        '''     Check for the next run date, and update it if necessary
        '''     Run the event if the event can trigger
        '''     Update the next run date if it has run
        ''' </remarks>
        Public Function Run() As Boolean
            ' Default the result to false
            Dim result As Boolean = False

            ' If the next trigger date is in the past (indicating the simulation hasn't started, it needs to be moved up to the current date)
            If TriggerDateTime < GameState.Time.Now Then
                ' If we have a fallback timespan, apply this to the current date to stagger events again.
                If HaveValidTriggerDateRecord Then
                    ' Once the first firing has recorded a span, a lagging date is pushed that far
                    ' past Now to keep events staggered. Before that, the date snaps to Now and
                    ' the event fires at once. Example: the first firing at 08:00 sets the next
                    ' date to 14:00, a 6-hour span. If Now is 20:00 and the date has already
                    ' passed, it becomes 02:00.
                    TriggerDateTime = GameState.Time.Now.AddMinutes(FallbackTriggerTimeSpan.TotalMinutes)
                Else
                    ' Otherwise, revert to the current date
                    TriggerDateTime = GameState.Time.Now
                End If
            End If

            ' Run the event if the trigger date has arrived
            If GameState.Time.IsNow(TriggerDateTime) Then
                ' Invoke the trigger delegate
                OnTrigger.Invoke(TriggerDateTime)


                ' Set the fallback timespan if necessary
                If HaveValidTriggerDateRecord = False Then
                    ' OnTrigger receives TriggerDateTime ByRef and sets the next date in place.
                    ' The span is measured from the first firing only and is never updated.
                    FallbackTriggerTimeSpan = TriggerDateTime - GameState.Time.Now
                    HaveValidTriggerDateRecord = True
                End If

                ' Flag that the next date should be updated
                result = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns the next trigger date/time for this event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NextTriggerDate As Date
            Get
                Return TriggerDateTime
            End Get
        End Property

        ''' <summary>
        ''' Adjusts the current trigger date to be set to the specified date
        ''' </summary>
        ''' <param name="dt">Specifies the date to use as a new trigger date to adjust to</param>
        ''' <remarks></remarks>
        Public Sub SetTriggerDate(ByVal dt As Date)
            ' Only the next date moves; the recorded fallback span is kept.
            TriggerDateTime = dt
        End Sub

        ''' <summary>
        ''' Specifies the delegate method used to handle periodic events
        ''' </summary>
        ''' <param name="next_trigger_date">Will contain the next date to trigger on at the end of the method call</param>
        ''' <remarks></remarks>
        Public Delegate Sub PeriodicEventOnTriggerDelegate(ByRef next_trigger_date As Date)
    End Class

    ''' <summary>
    ''' A dilemma fires at most once per run: ConditionsMet sets Triggered, and StartSimulation
    ''' clears it. DilemmaDatabase instances are shared and reused, so Location, Variables and
    ''' PhotoTexture carry over between firings.
    ''' </summary>
    Public Class Dilemma
        ' Stores the token name
        Private _name As String

        ' Stores the file this event came from
        Private _fromAssembly As String

        ' Stores the delegate method which checks if the dilemma can be triggered
        Private _conditions As Conditions

        ' Stores the delegate method which handles running the dilemma initialisation routines
        Private _initialiser As InitialiseChildDilemmas

        ' Stores the delegate method which generates the short text description of this dilemma
        Private _shortTextDelegate As GenerateDilemmaShortDescription

        ' Stores the delegate method which generates the long text description of this dilemma
        Private _longTextDelegate As GenerateDilemmaLongDescription

        ' Stores the delegate method executed when the dilemma is resolved
        Private _onclick As OnDilemmaClick

        ' Stores the delegate method executed when the dilemma is resolved by chain
        Private _onclickChain As DilemmaChain.DilemmaChainDelegate

        ' Stores the photo
        Public Property PhotoTexture As DX9Renderer.TexturePlus = Nothing

        ' Stores the location
        Public Property Location As LocationManager.Location = Nothing

        ' Stores if the dilemma is triggered or not
        Public Property Triggered As Boolean = False

        ' Stores if the dilemma can be triggered at the end of the turn only 
        Public Property RunAtEndOfTurnOnly As Boolean = False

        ' Stores the short text override
        Public Property ShortTextOverride As String = ""

        ' Stores the game modes the dilemma is valid for
        Public Property ValidGameModes As New List(Of GameManager.GameModes)

        ''' <summary>
        ''' Enumerator which defines the type of dilemma
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum DilemmaTypes
            Standard
            Adventure
        End Enum

        ' Stores the frequency limit of the dilemma
        Public Property FrequencyLimit As DilemmaFrequencyLimits = DilemmaFrequencyLimits.GlobalOncePerTurn

        ' Stores if the dilemma has been configured via a dilemma chain or not
        Private Property _isChained As Boolean = False

        ''' <summary>
        ''' Returns if the dilemma is configured via a dilemma chain
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ConfiguredViaChain As Boolean
            Get
                Return _isChained
            End Get
        End Property

        ' Stores the variables associated with this dilemma
        Public Property Variables As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Sets the dilemma chain handler delegate
        ''' </summary>
        ''' <param name="handler"></param>
        ''' <remarks></remarks>
        Public Sub SetDilemmaChainHandler(handler As DilemmaChain.DilemmaChainDelegate)
            _onclickChain = handler
            ' Marks the dilemma as chain-driven. Run uses this handler only when no OnClick
            ' delegate is set.
            _isChained = True
        End Sub

        ' Stores the dilemma type
        Public Property DilemmaType As DilemmaTypes = DilemmaTypes.Standard

        ''' <summary>
        ''' Specifies how often the dilemma can be triggered
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum DilemmaFrequencyLimits
            None
            GlobalOncePerTurn
        End Enum

        ' Stores a list of child dilemmas
        Private _childDilemmas As New List(Of Dilemma)

        ''' <summary>
        ''' Creates an empty instance of the dilemma
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Creates an instance of the game dilemma
        ''' </summary>
        ''' <param name="name">Specifies the token name for this dilemma</param>
        ''' <param name="source">Specifies the original assembly name this dilemma is from</param>
        ''' <param name="init">The delegate method to use to initialise the dilemma</param>
        ''' <param name="conditions">The delegate method to use to verify a dilemma's suitability</param>
        ''' <param name="shorttext">The delegate method used to create a short text description for the dilemma</param>
        ''' <param name="longtext">The delegate method used to create a long text description for the dilemma</param>
        ''' <param name="onclick">The delegate method executed when a dilemma is resolved</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal name As String, ByVal source As String, ByVal init As InitialiseChildDilemmas, conditions As Conditions, shorttext As GenerateDilemmaShortDescription, longtext As GenerateDilemmaLongDescription, onclick As OnDilemmaClick)
            _initialiser = init
            _conditions = conditions
            _longTextDelegate = longtext
            _shortTextDelegate = shorttext
            _onclick = onclick
            _name = name
            _fromAssembly = source
        End Sub

        ''' <summary>
        ''' Creates an instance of the game dilemma
        ''' </summary>
        ''' <param name="name">Specifies the token name for this dilemma</param>
        ''' <param name="source">Specifies the original assembly name this dilemma is from</param>
        ''' <param name="shorttext">The delegate method used to create a short text description for the dilemma</param>
        ''' <param name="onclick">The delegate method executed when a dilemma is resolved</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal name As String, ByVal source As String, ByVal shorttext As GenerateDilemmaShortDescription, onclick As OnDilemmaClick)
            _initialiser = Nothing
            _conditions = Nothing
            _longTextDelegate = Nothing
            _shortTextDelegate = shorttext
            _onclick = onclick
            _name = name
            _fromAssembly = source
        End Sub

        ''' <summary>
        ''' Delegate signature for the conditions delegate method
        ''' </summary>
        ''' <param name="_d">The dilemma object</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function Conditions(ByRef _d As Dilemma) As Boolean

        ''' <summary>
        ''' Returns the source module that the event came from
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSourceModule() As String
            Return _fromAssembly
        End Function

        ''' <summary>
        ''' Returns if this event can be triggered or not
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ConditionsMet() As Boolean
            ' If already triggered, return false
            If Triggered = True Then Return False

            ' Return false if there is no condition for this event
            If _conditions Is Nothing Then Return False

            ' Otherwise, return the result of the condition
            Dim result As Boolean = _conditions.Invoke(Me)

            ' Passing marks the dilemma fired for the rest of the run, so callers should test
            ' ConditionsMet only when they will queue the dilemma. Dilemmas without a conditions
            ' delegate (short-form and chain dilemmas) never pass and fire only when queued
            ' directly.
            If result = True Then Triggered = True

            Return result
        End Function

        ''' <summary>
        ''' Calls the delegate method to initialise the event and any child events
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Initialise()
            If _initialiser Is Nothing = False Then
                ' The child list is rebuilt on every call. The initialiser must return a list,
                ' because Nothing makes the loop below throw.
                _childDilemmas.Clear()
                Dim result As List(Of String) = _initialiser.Invoke(Me)

                If PhotoTexture IsNot Nothing Then
                    ' The photo is replaced by a polaroid copy before it is handed to the
                    ' children.
                    Dim polaroidCopy As DX9Renderer.TexturePlus = InterfaceManager.CreatePhotoTexture(PhotoTexture, "", DX9Renderer.ShaderEffect.Polaroid, Nothing, 255, Nothing, 0)
                    PhotoTexture = polaroidCopy
                End If

                For Each s As String In result
                    ' Names not in DilemmaDatabase are skipped, which is why initialisation runs
                    ' only after every library has loaded.
                    If DilemmaDatabase.ContainsKey(s) Then
                        ' Children are the shared database instances. Setting their photo changes
                        ' it for every parent that lists them.
                        _childDilemmas.Add(DilemmaDatabase(s))
                        ' Set photo (if any) on child dilemmas
                        DilemmaDatabase(s).PhotoTexture = PhotoTexture
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Delegate signature for the initialise child dilemmas method
        ''' </summary>
        ''' <param name="_d"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function InitialiseChildDilemmas(ByRef _d As Dilemma) As List(Of String)
        ''' <summary>
        ''' Returns the generated short description text
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ShortDescription As String
            Get
                If _shortTextDelegate Is Nothing = False Then
                    ' A short-text delegate takes precedence over ShortTextOverride. Chain
                    ' dilemmas have no delegate and use the override.
                    Return _shortTextDelegate.Invoke(Me)
                Else
                    Return ShortTextOverride
                End If
            End Get
        End Property
        ''' <summary>
        ''' Delegate signature for the short text generation method
        ''' </summary>
        ''' <param name="_d"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function GenerateDilemmaShortDescription(ByRef _d As Dilemma) As String

        ''' <summary>
        ''' Returns the generated long description text
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LongDescription As String
            Get
                ' Short-form and chain dilemmas have no long-text delegate, so for them this
                ' throws NullReferenceException.
                Return _longTextDelegate.Invoke(Me)
            End Get
        End Property
        ''' <summary>
        ''' Delegate signature for the long text generation method
        ''' </summary>
        ''' <param name="_d"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function GenerateDilemmaLongDescription(ByRef _d As Dilemma) As String

        ''' <summary>
        ''' Populates a dilemma chain
        ''' </summary>
        ''' <param name="dc"></param>
        ''' <remarks></remarks>
        Public Sub PopulateDilemmaChain(ByRef dc As DilemmaChain, ByRef result As Boolean)
            ' Reference the variables
            dc.Variables = Variables

            ' Run the delegate for this dilemma
            result = _onclickChain.Invoke(dc)

            ' Grab the resultant variables
            Variables = dc.Variables
        End Sub

        ''' <summary>
        ''' Runs the dilemma and returns the generated text
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Run() As String
            ' Run the dilemma
            If _onclick Is Nothing = False Then
                ' An OnClick delegate takes precedence over a chain handler.
                Return _onclick.Invoke(Me)
            Else
                ' Create a processor for dilemma chains
                If _onclickChain Is Nothing = False Then
                    Dim chain As DilemmaChain = New DilemmaChain
                    Dim result As Boolean = False
                    ' The chain shares this dilemma's Variables dictionary. Whatever dictionary
                    ' the handler leaves in dc.Variables becomes the dilemma's own.
                    PopulateDilemmaChain(chain, result)
                    ' A True result from the chain handler means no text is shown, so Nothing is
                    ' returned.
                    If result Then Return Nothing

                    Return chain.Text
                End If
            End If

            ' When neither handler is set, the result is Nothing.
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns or sets a collection of child dilemmas
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ChildDilemmas As List(Of Dilemma)
            Get
                Return _childDilemmas
            End Get
            Set(value As List(Of Dilemma))
                _childDilemmas = value
            End Set
        End Property
        ''' <summary>
        ''' Delegate signature for the onclick delegate method
        ''' </summary>
        ''' <param name="_d"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function OnDilemmaClick(ByRef _d As Dilemma) As String
    End Class

    ''' <summary>
    ''' Holds the result of the Narrator object
    ''' </summary>
    Public Class Narrator
        ''' <summary>
        ''' Returns or sets the text in the narration
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Text As String = ""
        ''' <summary>
        ''' Returns or sets the collection of tokens for the narration
        ''' </summary>
        ''' <remarks></remarks>
        Private Property Tokens As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Adds a token
        ''' </summary>
        ''' <param name="name">Specifies the name of the token</param>
        ''' <param name="token">Specifies the token content</param>
        ''' <remarks></remarks>
        Public Sub AddToken(ByVal name As String, ByVal token As Object)
            ' Adding an existing name again replaces its value.
            If Tokens.ContainsKey(name) Then Tokens.Remove(name)
            Tokens.Add(name, token)
        End Sub

        ''' <summary>
        ''' Generates the narration result and returns it as string
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            Dim survivors As SurvivorManager.SurvivorCollection = Nothing
            Dim items As ItemManager.ItemCollection = Nothing
            Dim pos As Integer = -1
            Dim addCapital As Boolean = False

            ' Tokens are written as {name}. An item-list token is capitalised when it starts
            ' within two characters after a '.'. In "Hi. {x}" the dot is at 2 and the brace at 4,
            ' so it counts.
            For u = 0 To Text.Length - 1
                Dim c As Char = Text.Chars(u)
                ' The capital flag lasts until more than two characters past the last '.', so ".
                ' {" keeps it and ".  x{" does not.
                If u - pos > 2 Then
                    addCapital = False
                End If
                ' Determine context, start token test
                If c = "." Then
                    addCapital = True
                    pos = u
                    sb.Append(c)
                ElseIf c = "{" Then
                    ' Find the next "}"
                    Dim i As Integer = Text.IndexOf("}", u)
                    ' With no closing '}', the '{' is dropped and the rest of the text is copied
                    ' as plain text.
                    If i <> -1 Then
                        ' End token found.
                        ' Extract value
                        Dim length As Integer = i - u - 1
                        Dim val As String = Text.Substring(u + 1, length)
                        ' The last character of the name is its operator. An empty token "{}"
                        ' makes this Substring throw ArgumentOutOfRangeException.
                        Dim op As String = val.Substring(val.Length - 1, 1)
                        Dim tokenValid As Boolean = True

                        ' Check if the value is in a collection
                        If Tokens.ContainsKey(val) Then
                            Dim o As Object = Tokens(val)
                            ' Values of any other type write nothing.
                            Select Case True
                                ' Remembers the last survivor list so a later "!" token can take
                                ' its pronoun.
                                Case TypeOf o Is SurvivorManager.SurvivorCollection
                                    Dim s_ = CType(o, SurvivorManager.SurvivorCollection)
                                    survivors = s_
                                    sb.Append(s_.ToString)
                                Case TypeOf o Is ItemManager.ItemCollection
                                    Dim i_ As ItemManager.ItemCollection = CType(o, ItemManager.ItemCollection)
                                    items = i_
                                    Dim tmp As String = i_.ToGroupedString
                                    ' Only item lists are capitalised; survivor lists are written
                                    ' as they come.
                                    If addCapital Then tmp = tmp.Substring(0, 1).ToUpper & tmp.Substring(1)
                                    sb.Append(tmp)
                            End Select
                        Else
                            tokenValid = False
                        End If

                        If tokenValid = False Then
                            ' Test for token type
                            Dim current As String = ""
                            Select Case op
                                ' For a name not in Tokens that ends in "!", the pronoun of the
                                ' last survivor list seen earlier in the text is written. If none
                                ' came before, nothing is written.
                                Case "!"
                                    If survivors Is Nothing = False Then
                                        sb.Append(survivors.HeSheThey)
                                    End If
                            End Select

                            ' Change to lowercase if not at the start of the sentence
                            If addCapital = False Then
                                current = current.ToLower
                            End If

                            sb.Append(current)
                        End If

                        ' Moves u onto the '}' so the For loop's own step continues after it. For
                        ' "{abc}" at u = 5, the '}' is at 9 and scanning resumes at 10.
                        u = u + val.Length + 1
                    End If
                Else
                    sb.Append(c)
                End If
            Next

            Return sb.ToString
        End Function
    End Class

    ''' <summary>
    ''' Provides an object for deliver input/output from a multi-page dilemma chain
    ''' </summary>
    Public Class DilemmaChain
        ''' <summary>
        ''' Returns or sets the dilemma text
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Text As String = ""

        ''' <summary>
        ''' Returns or sets the dilemma name
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Name As String = ""

        ''' <summary>
        ''' Returns or sets the choices presented by the dilemma
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Choices As New Dictionary(Of String, String)

        ''' <summary>
        ''' Returns or sets the location the dilemma is taking place
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Location As LocationManager.Location = Nothing

        ''' <summary>
        ''' Returns or sets the variables tied to the dilemma chain process
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Variables As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Returns or sets the photo for the chain
        ''' </summary>
        ''' <remarks></remarks>
        Public Property PhotoName As String = ""

        ''' <summary>
        ''' Returns or sets if the option was selected or not
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Selected As Boolean = False

        ''' <summary>
        ''' Returns or sets if this is the last dilemma chain page for processing
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Live As Boolean = False

        ''' <summary>
        ''' Specifies that the dilemma screen image should be disabled
        ''' </summary>
        ''' <remarks></remarks>
        Public Property DisableDilemmaPhotoInDiary As Boolean = False

        ''' <summary>
        ''' Defines the delegate template for the dilemma chain handler
        ''' </summary>
        ''' <param name="chain">The chain to process</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function DilemmaChainDelegate(ByRef chain As DilemmaChain) As Boolean
    End Class

    ''' <summary>
    ''' Carries a link's event, its data object and its token type to ItemLinkParserDelegate
    ''' handlers, which receive it ByRef.
    ''' </summary>
    Public Class LinkItemData
        Private _linkedEvent As GameEvent
        Private _linkedData As Object
        Private _tokenType As String
        Private _isRemoveElement As Boolean

        Public Sub New(gEvent As GameEvent, data As Object, tokenType As String, Optional isRemoveElement As Boolean = False)
            _linkedEvent = gEvent
            _linkedData = data
            _tokenType = tokenType
            _isRemoveElement = isRemoveElement
        End Sub

        Property IsRemoveElement As Boolean
            Get
                Return _isRemoveElement
            End Get
            Set(value As Boolean)
                _isRemoveElement = value
            End Set
        End Property

        Property LinkedEvent As GameEvent
            Get
                Return _linkedEvent
            End Get
            Set(value As GameEvent)
                _linkedEvent = value
            End Set
        End Property

        Property LinkedData As Object
            Get
                Return _linkedData
            End Get
            Set(value As Object)
                _linkedData = value
            End Set
        End Property

        Property TokenType As String
            Get
                Return _tokenType
            End Get
            Set(value As String)
                _tokenType = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Wraps the script delegates for one rumour. The loader requires Description and Apply;
    ''' Conditions may be absent, in which case every survivor qualifies.
    ''' </summary>
    Public Class RumourProcessor
        ' Holds a reference to the method which generates the description of the rumour
        Private descProcessor As RumourDescriptionDelegate

        ' Holds a reference to the method which applies the rumour
        Private applyProcessor As ApplyRumourDelegate

        ' Holds a reference to the method which determines if the rumour conditions are met for survivors
        Private conditionsProcessor As RumourConditionsDelegate

        ''' <summary>Defines the signature of the applyrumour delegate handler</summary>
        ''' <param name="s"></param>
        ''' <param name="choices"></param>
        Public Delegate Sub ApplyRumourDelegate(ByVal s As SurvivorManager.Survivor, ByVal choices As Dictionary(Of String, String))

        ''' <summary>Defines the signature of the rumour conditions delegate handler</summary>
        ''' <param name="s">Specifies the survivor</param>
        Public Delegate Function RumourConditionsDelegate(ByVal s As SurvivorManager.Survivor) As Boolean

        ''' <summary>Defines the signature of the rumour description handler</summary>
        ''' <param name="s"></param>
        Public Delegate Function RumourDescriptionDelegate(ByVal s As SurvivorManager.Survivor) As String

        Public Sub New(ByVal desc As RumourDescriptionDelegate, ByVal processor As ApplyRumourDelegate, ByVal conditions As RumourConditionsDelegate)
            descProcessor = desc
            applyProcessor = processor
            conditionsProcessor = conditions
        End Sub

        Public Function GetDescription(ByVal s As SurvivorManager.Survivor) As Object
            Return descProcessor.Invoke(s)
        End Function

        Public Sub ApplyRumour(ByVal s As SurvivorManager.Survivor, ByVal choices As Dictionary(Of String, String))
            applyProcessor.Invoke(s, choices)
        End Sub

        Public Function ConditionsMet(ByVal s As SurvivorManager.Survivor) As Boolean
            If conditionsProcessor Is Nothing Then
                ' no condition processor, no conditions, return the default "true" value
                Return True
            End If

            Return conditionsProcessor.Invoke(s)
        End Function
    End Class

    ''' <summary>
    ''' Represents a bufferred game event
    ''' </summary>
    Public Class BufferedGameEvent
        ''' <summary>
        ''' Specifies the type of game event
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum GameEventTypes
            None
            Dilemma
            SoundEffect
        End Enum

        ''' <summary>
        ''' Returns or sets the type of game event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property GameEventType As GameEventTypes = GameEventTypes.None

        ''' <summary>
        ''' Returns or sets the timestamp associated with the buffered event
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TimeStamp As Date

        ''' <summary>
        ''' Holds the game event object
        ''' </summary>
        ''' <remarks></remarks>
        Private _gameEventObject As Object

        ''' <summary>
        ''' Sets the game event object
        ''' </summary>
        ''' <param name="obj">Specifies the object to set</param>
        ''' <remarks></remarks>
        Public Sub SetGameEventObject(Of T)(obj As T)
            ' Stored as Object; the type parameter only serves the caller.
            _gameEventObject = obj
        End Sub

        ''' <summary>
        ''' Returns the game event object
        ''' </summary>
        ''' <typeparam name="T">Specifies the type of object to return</typeparam>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetGameEventObject(Of T)() As T
            ' Converted to T on return; asking for the wrong type throws InvalidCastException.
            Return _gameEventObject
        End Function

        ''' <summary>
        ''' Creates an instance of the buffered event
        ''' </summary>
        ''' <param name="stamp">Specifies the timestamp to put on the event</param>
        ''' <param name="gameEvent">The object to buffer</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal stamp As Date, ByVal gameEvent As Object)
            SetGameEventObject(Of Object)(gameEvent)

            TimeStamp = stamp

            ' Set the game event type
            Select Case True
                Case TypeOf gameEvent Is Dilemma
                    GameEventType = GameEventTypes.Dilemma

                ' Any other object leaves GameEventType as None, which the replay loop ignores.
                Case TypeOf gameEvent Is BufferedAudioEvent
                    GameEventType = GameEventTypes.SoundEffect
            End Select
        End Sub

        ''' <summary>
        ''' Represents a buffered audio event
        ''' </summary>
        ''' <remarks></remarks>
        Public Class BufferedAudioEvent
            Public Property SoundEffectName As String
            Public Property Wait As Boolean = False
            ''' <summary>
            ''' A delay of -1 plays at once during the replay. Any other value, 0 included, is
            ''' queued through AudioManager.QueuePlay with that delay.
            ''' </summary>
            Public Property Delay As Integer = 0
            Public Property SoundEffectVolume As AudioManager.VolumeLevels
            Public Property Looped As Boolean = False
        End Class
    End Class

#End Region

#Region "Core Functions"
    ''' <summary>
    ''' Represents the SimulationTick event handler
    ''' </summary>
    ''' <param name="stage">Specifies the stage of the simulation</param>
    ''' <remarks></remarks>
    Public Delegate Sub SimulationTickHandler(ByVal stage As SimulationStage)

    ''' <summary>
    ''' Raised when the simulation thread reports progress
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event SimulationTick As SimulationTickHandler

    ''' <summary>
    ''' Specifies if the simulation is disengaged or not
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _isSimulationDisabled As Boolean = False

    ''' <summary>
    ''' Used to specify the stage of the simulation process
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum SimulationStage
        Running
        Stopped
    End Enum

    ''' <summary>Represents the disengaged pre-turn tick event handler</summary>
    Public Shared Event OnSimulationDisengagedPreTurnTick()

    ''' <summary>Represents the disengaged turn tick event handler</summary>
    Public Shared Event OnSimulationDisengagedTurnTick()

    ''' <summary>Holds a timer used to check for the end of the simulation run</summary>
    Private Shared WithEvents SimulationFinishedTimer As New Timers.Timer(1)

    ''' <summary>Specifies if dilemmas have fired yet on this iterative turn loop</summary>
    Private Shared HasDilemmaFiredThisTurn As Boolean = False

    ''' <summary>Time increments for the standard and accelerated time tick states</summary>
    Private Shared StandardTimeIncrement As Integer
    Private Shared AcceleratedTimeIncrement As Integer

    ''' <summary>Holds the external event trackers dictionary</summary>
    Public Shared ExternalEventTrackers As IDictionary

    ''' <summary>Holds the external task trackers dictionary</summary>
    Public Shared ExternalTaskTrackers As IDictionary

    ''' <summary>Holds the external dilemma trackers dictionary</summary>
    Public Shared ExternalDilemmaTrackers As IDictionary

    ''' <summary>
    ''' Set by DisengageSimulation; lets periodic events keep running while disengaged.
    ''' </summary>
    Private Shared AllowEventsInDisengagedMode As Boolean = False

    ''' <summary>Contains a reference to a newly arrived survivor who needs to be dealt with before simulation can continue</summary>
    Public Shared NewSurvivorQueued As SurvivorManager.Survivor = Nothing

    ''' <summary>
    ''' Disables the game simulation
    ''' </summary>
    ''' <param name="allowEvents">Specifies if events are permitted to run in disengaged mode</param>
    ''' <remarks></remarks>
    Public Shared Sub DisengageSimulation(Optional allowEvents As Boolean = False)
        AllowEventsInDisengagedMode = allowEvents
        _isSimulationDisabled = True
    End Sub

    ''' <summary>
    ''' Enables the game simulation
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub EngageSimulation()
        _isSimulationDisabled = False
    End Sub

    ''' <summary>
    ''' Returns the value of _isSimulationDisabled
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property IsSimulationDisengaged As Boolean
        Get
            Return _isSimulationDisabled
        End Get
    End Property

    ''' <summary>
    ''' Specifies the amount of work units a city resource gives per hour
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared WorkUnitsPerHour As Single = 2.0F


    ''' <summary>Provides an instance of the simulation thread</summary>
    Private Shared WithEvents SimulationThread As New BackgroundWorker

    ''' <summary>Stores events in the event queue which are yet to be ticked through</summary>
    Private Shared UnresolvedEvents As New List(Of GameEvent)

    ''' <summary>Specifies the last major event that occured in the city</summary>
    Private Shared LastMajorEvent As Date = GameState.Time.Now

    ''' <summary>
    ''' Returns or sets a value which specifies if all events are being parsed currently
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property IsParsingAllEvents As Boolean
        Get
            Return ParsingAllEvents
        End Get
        Set(value As Boolean)
            ParsingAllEvents = value
        End Set
    End Property

    ''' <summary>
    ''' This is one seventieth of a second in Stopwatch ticks, so replay advances at most 70 game
    ''' minutes per real second. With a 10,000,000 Hz Stopwatch it is about 142,857 ticks, roughly
    ''' 14.3 ms.
    ''' </summary>
    Private Shared simTickInterval As Double = (Stopwatch.Frequency / 70)
    Private Shared simLastTicks As Long = 0
    Private Shared simCurrentTicks As Long = 0
    ''' <summary>
    ''' An AutoResetEvent releases one WaitOne per Set and then resets itself. A Set with no thread
    ''' waiting stays signalled, so the next WaitOne returns at once.
    ''' </summary>
    Private Shared simWaitHandle As EventWaitHandle = New AutoResetEvent(False)
    Private Shared PreviousDay As Integer = 0

    ''' <summary>
    ''' For each location, the survivors sent to rest during the current run. Rebuilt by each
    ''' StartSimulation.
    ''' </summary>
    Private Shared TiredSurvivorsRemoved As New Dictionary(Of LocationManager.Location, SurvivorManager.SurvivorCollection)

    ''' <summary>
    ''' Gets or sets the buffered simulation mode
    ''' </summary>
    Private Shared BufferSimulationMode As Boolean = False

    ''' <summary>
    ''' Holds the emitted time for the buffered simulation mode
    ''' </summary>
    Private Shared BufferedSimulationTime As Date

    ''' <summary>
    ''' Determines the number of times the buffered simulation mode can be run
    ''' </summary>
    Private Shared BufferedSimulationRunForTime As Integer

    ''' <summary>
    ''' Holds if the debug dilemma has been fired.
    ''' </summary>
    ''' <exclude />
    Private Shared AddDebugDilemma As Boolean = True

    ''' <summary>Readonly. Returns True when the thread is executing.</summary>
    Private Shared _simulationRunning As Boolean = False
    Public Shared ReadOnly Property IsSimulationRunning As Boolean
        Get
            Return _simulationRunning
        End Get
    End Property

    ''' <summary>
    ''' Stores the pause status of the simulation
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _pauseSimulation As Boolean = False

    ''' <summary>Readonly. Returns True when the simulation is paused.</summary>
    Public ReadOnly Property IsSimulationPaused As Boolean
        Get
            Return _pauseSimulation
        End Get
    End Property

    ''' <summary>
    ''' A value of -1 is never counted down.
    ''' </summary>
    Private Shared SimulationRunForTime As Integer = -1

    ''' <exclude />
    Private Shared StopSimulationCalled As Boolean = False
    ''' <summary>
    ''' True means the next StartSimulation stores GameState.LastTurn.
    ''' </summary>
    Private Shared _storeGameState As Boolean = True

    ''' <summary>
    ''' Game minutes since the last full turn; DoTurnTick needs 60.
    ''' </summary>
    Private Shared InternalMinuteTicks As Integer = 0

    ''' <summary>Specifies if the simulation in continuous mode and whether it should stop on next diary entry</summary>
    Private Shared _stopOnlyOnDiaryEntry As Boolean = False


    ''' <summary>Holds a list of buffered game events which are executed when simulating large time gaps</summary>
    Private Shared BufferedGameEvents As New List(Of BufferedGameEvent)

    ''' <summary>Specifies if the simulation run has completed</summary>
    Private Shared SimulationComplete As Boolean = False

    ''' <summary>Holds a reference to the end error when running the simulation</summary>
    Private Shared SimulationError As Exception = Nothing

    ''' <summary>Stops the thread execution.</summary>
    Public Shared Sub StopSimulation()
        StopSimulationCalled = True
    End Sub

    ''' <summary>
    ''' Specifies the game has initialised and the game has started fully
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _initialised As Boolean = False

    ''' <summary>Holds existing game events to avoid event loops</summary>
    Private Shared periodicEventsCache As New Dictionary(Of String, GameEvent)

#End Region

#Region "Public Subs/Functions"
    ''' <summary>Returns if this is a buffered simulation mode or not</summary>
    Public Shared ReadOnly Property IsBufferedSimulationMode As Boolean
        Get
            Return BufferSimulationMode
        End Get
    End Property

    ''' <summary>Determines if simulator is running when set to True and will run the simulation in an endless loop till set back to False.</summary>
    Public Shared ReadOnly Property ContinuousSimulationMode As Boolean
        Get
            Return _stopOnlyOnDiaryEntry
        End Get
    End Property

    Public Shared Sub StopContinuousSimulationMode()
        _stopOnlyOnDiaryEntry = False
    End Sub

    Private Shared Sub SetRumourSharedToday()
        GameState.Globals("RumourSpreadToday") = True
    End Sub

    Private Shared Sub ClearRumourSharedToday()
        GameState.Globals("RumourSpreadToday") = False
    End Sub

    Public Shared Function WasRumourSharedToday() As Boolean
        ' A missing entry counts as not shared.
        Return GameState.Globals.ContainsKey("RumourSpreadToday") AndAlso GameState.Globals("RumourSpreadToday")
    End Function

    ''' <summary>
    ''' Starts the simulation
    ''' </summary>
    ''' <param name="Minutes">The number of minutes to run for, if this value should be reached or exceeded. -1 = return only when event hit.</param>
    ''' <param name="StopOnlyOnDiaryEntry">Keep running SimulationThread until a DiaryEntry is made.</param>
    ''' <remarks></remarks>
    Public Shared Sub StartSimulation(Optional ByVal Minutes As Integer = -1, Optional ByVal StopOnlyOnDiaryEntry As Boolean = False)

        ' A call during a run does nothing. The continuous-mode restart relies on
        ' _simulationRunning having been cleared before it calls back in.
        If IsSimulationRunning = False Then
            _stopOnlyOnDiaryEntry = StopOnlyOnDiaryEntry

            If DebugManager.GeneralDebugOptions.SimOneTick Then
                ' SimOneTick runs a single minute, which on its own never reaches DoTurnTick's
                ' 60-minute threshold.
                Minutes = 1
            End If

            ' Auto generated achievement tracking
            If GameManager.CurrentGameMode = GameManager.GameModes.Survive Then
                ' no survivors lasted X days
                If Not GameState.Globals.ContainsKey("NoSurvivorsLasted") Then
                    GameState.Globals("NoSurvivorsLasted") = 0
                End If
                ' The counter rises once per StartSimulation call, continuous-mode restarts
                ' included. The achievement fires when it equals 24 * 7 = 168, and only at that
                ' exact value.
                GameState.Globals("NoSurvivorsLasted") += 1
                If GameState.Globals("NoSurvivorsLasted") = (24 * 7) Then
                    ' Complete the seven day achievement
                    SteamManager.FastCompleteAchievement("ZD_WIN_NOSURVIVORS7DAYS")
                End If
            End If


            ' Reset the buffer for this run
            BufferedGameEvents.Clear()
            ' Each run starts with an empty buffer and in the live phase; anything buffered by the
            ' previous replay is discarded.
            BufferSimulationMode = False

            ' Record the base time for the run
            BufferedSimulationTime = GameState.Time.Now
            ' This makes the replay cover exactly as many minutes as the live phase.
            BufferedSimulationRunForTime = Minutes

            ' Store the current survivors alive
            SurvivorManager.SurvivorsLivingLastTurn.Clear()
            ' This snapshot supplies the loss text if everyone dies during the run.
            SurvivorManager.SurvivorsLivingLastTurn.AddRange(GameState.Survivors.LivingSurvivors)

            If _storeGameState Then
                ' The flag is reset to True only after a replay completes, so one snapshot is
                ' stored per completed run.
                _storeGameState = False

                ' Specify this is the first run of this iteration
                GameState.LastTurn.Store()
            End If

            ' Specify the thread should report progress
            SimulationThread.WorkerReportsProgress = True

            ' If there are events in the pending queue, move them to the event queue
            If PendingEvents.Count > 0 Then
                For Each e As GameEvent In PendingEvents
                    ' Pending events are finalised before entering the queue. The pending list is
                    ' cleared after the loop, since removing items during For Each throws.
                    e.Finalise()
                    EventQueue.Add(e)
                Next
                PendingEvents.Clear()
            End If

            ' Reset the battle counters to zero
            BattleManager.Reset()

            ' Reset relationship change data
            For Each r As SurvivorManager.Relationship In SurvivorManager.Relationships
                r.ClearRelationshipChanges()
            Next

            ' Trigger the job increment timer for each idle survivor
            ' Also process off any queued rumours
            For Each s As SurvivorManager.Survivor In SurvivorManager.Survivors
                If s.AssignedToActiveTask = False Then
                    ' Incremented once per run, which counts as one hour of idleness.
                    s.HoursOfInactivity += 1
                Else
                    s.HoursOfInactivity = 0

                End If

                ' Apply any rumours targeted at this survivor
                For Each r As SurvivorManager.Rumour In s.Rumours.Values
                    If r.Finalised = False Then
                        ' Finalised stops later runs from applying the rumour again. Each applied
                        ' rumour also marks rumours as spread today, which is cleared at the next
                        ' day change.
                        r.Finalised = True
                        ' Reset the date we spread the rumour to now
                        r.RumourDate = GameState.Time.Now

                        r.Processor.ApplyRumour(s, r.Choices)

                        ' Add rumours used to avoid it getting used again
                        SetRumourSharedToday()
                        SurvivorManager.AddUsedRumour(r.RumourType)

                        ' log achievement data
                        GameManager.RecordKeeper.IncrementValue("RumoursSpread")
                    End If
                Next
            Next

            ' Resets cached location data during the start of the simulation
            For Each l As LocationManager.Location In LocationManager.Locations

                ' Add the location to the dictionary for reporting tired survivors if it isn't already
                If TiredSurvivorsRemoved.ContainsKey(l) = False Then
                    ' Every location gets an entry here, because the minute loop indexes
                    ' TiredSurvivorsRemoved directly.
                    TiredSurvivorsRemoved.Add(l, New SurvivorManager.SurvivorCollection)
                Else
                    ' Clear any data from previous turns
                    TiredSurvivorsRemoved(l).Clear()
                End If
                For Each e In l.Entrances
                    e.ZombiesPassedThrough = 0
                Next

                ' Randomise the zombie leak limit for breaches
                l.BreachingZombieLeakCountMax = Core.RND.Next(4, 10)
                l.BreachingZombieLeakCount = 0

                ' Check if this location has no survivors, in which case clear the generic items from it
                Dim solo As Boolean = False
                For Each s In l.Survivors
                    If s.DestinationLocation Is Nothing Then
                        ' JunkLocationItems runs once for each survivor at the location without a
                        ' destination. If no survivor is staying, the junk marks on the location's
                        ' items are cleared instead.
                        ItemManager.JunkLocationItems(l)
                        solo = True
                    End If
                Next

                If solo = False Then
                    For Each i In l.GetAllItems.GetJunkItems
                        i.MarkForJunk = False
                    Next

                End If

            Next

            For Each d As Dilemma In DilemmaDatabase.Values
                ' Dilemmas may fire again in each run. ConditionsMet sets Triggered to prevent a
                ' second firing within the same run.
                d.Triggered = False
            Next

            ' Set before the worker starts, so any StartSimulation call in the meantime is
            ' ignored.
            _simulationRunning = True

            SurvivorsDiedThisTurn = False
            GameState.Survivors.InfectedSurvivorsThisTurn.Clear()

            SurvivorManager.DeathRollSurvivorStrings.Clear()

            ' Reset the play blood effect flag
            InterfaceManager.PlayedBloodSplatSound = False

            ' If the simulator is running for a specified period, store it
            SimulationRunForTime = Minutes

            ' Set the timer
            SimulationFinishedTimer.Interval = 1
            SimulationFinishedTimer.AutoReset = True

            ' Polls for completion every millisecond until DoSimulationFinishedEvents stops the
            ' timer.
            SimulationFinishedTimer.Start()

            ' Reset the zombie enter cell count
            ZombieManager.ZombiesEnteredLocationsThisTurn = 0

            ' Specify this is the first run in the loop
            HasDilemmaFiredThisTurn = False

            ' Specify we must raise the event
            If _isSimulationDisabled Then
                ' Raised only when disengaged, and before the worker starts.
                RaiseEvent OnSimulationDisengagedPreTurnTick()
            End If

            SimulationThread.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Processes end of turn updates and upkeep procedures
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub DoTurnTick()

        ' Execute only if a full turn has passed and the simulation is running
        If InternalMinuteTicks >= 60 AndAlso _isSimulationDisabled = False Then

            ' Do survivor upkeep
            SurvivorManager.DoSurvivorTurnUpkeep()

            ' Process battle relationship changes
            BattleManager.ApplyBattleRelationshipChanges()

            ' Create diary entries for battles
            BattleManager.CreateBattleDiaryEntries()

            ' Add any remaining zombies
            ZombieManager.AddNewZombiesToTown()

            ' Update zombie spotting and location entry states
            For Each z As ZombieManager.Zombie In ZombieManager.Zombies
                If z.Spotted Then
                    ' SpotDecay drops by one per turn. A zombie with SpotDecay 2 stops being
                    ' spotted after two turns.
                    z.SpotDecay = System.Math.Max(0, z.SpotDecay - 1)
                    If z.SpotDecay = 0 Then z.Spotted = False
                End If

                ' The entered state alternates between JustEntered and EnteredLastTurn each turn.
                ' Zombies in any other state are untouched.
                Select Case z.EnteredLocationState
                    Case ZombieManager.Zombie.ZombieEnterLocationStates.JustEntered
                        z.EnteredLocationState = ZombieManager.Zombie.ZombieEnterLocationStates.EnteredLastTurn
                    Case ZombieManager.Zombie.ZombieEnterLocationStates.EnteredLastTurn
                        z.EnteredLocationState = ZombieManager.Zombie.ZombieEnterLocationStates.JustEntered
                End Select
            Next

            ' Iterate through each available location
            For Each l As LocationManager.Location In GameState.Locations.AllLocations

                ' Clean up after a battle
                If BattleManager.CumulativeBattleResults.ContainsKey(l) Then
                    ' Survivors infected in this run's battles are recorded before the battle
                    ' results are finalised below.
                    GameState.Survivors.InfectedSurvivorsThisTurn.AddRange(BattleManager.CumulativeBattleResults(l).SurvivorsInfected)

                    Dim parser As New BattleManager.BattleNarrativeParser(BattleManager.CumulativeBattleResults(l), l)

                    If parser.WereSurvivorsInjured() Then
                        InterfaceManager.AddBookBloodSplat()
                    End If
                End If

                Dim BattleWasntABattle As Boolean = True

                If BattleManager.CumulativeBattleResults.ContainsKey(l) AndAlso BattleManager.CumulativeBattleResults.Item(l).BattleStarted = True Then

                    BattleWasntABattle = False

                End If

                ' A location whose battle is over and which is clear of zombies is cleaned up
                ' without ticking tasks. Tasks tick only where no battle started at all.
                If l.GetZombieCount = 0 And BattleWasntABattle = False Then

                    BattleManager.CleanUpAfterBattle(l, Nothing)

                End If

                If l.GetZombieCount = 0 And BattleWasntABattle = True Then

                    Dim TempCompletedTaskList As New List(Of TaskManager.Task)
                    Dim TempActiveTaskList As New List(Of TaskManager.Task)
                    Dim TempActiveTaskListRest As New List(Of TaskManager.Task)

                    For Each task In l.ActiveTasks
                        ' If we are dealing with an idle task push it to the the end of the list so it doesn't block any new tasks.
                        ' If we are not dealing with an idle task push it to the front of the list to ensure it gets called before any idle tasks.
                        If task.IsIdleTask Then
                            TempActiveTaskListRest.Add(task)
                        Else
                            ' This uses the same ordering as the minute loop: non-idle tasks go to
                            ' the front in reverse order, idle tasks last.
                            TempActiveTaskListRest.Insert(0, task)
                        End If
                    Next

                    For Each t In TempActiveTaskListRest
                        If SurvivorsDiedThisTurn = False Then
                            ' After a death this turn, the tick is skipped, but completed tasks
                            ' are still moved and unstaffed ones dropped.
                            t.DoTurnTick()
                        End If
                        If t.IsComplete = True Then
                            TempCompletedTaskList.Add(t)
                        Else
                            ' Tasks with no one assigned leave ActiveTasks. The loop walks the
                            ' temporary list, so removing from ActiveTasks here is allowed.
                            If t.AssignedSurvivors.Count = 0 Then l.ActiveTasks.Remove(t)
                        End If
                    Next

                    ' Completed tasks are moved after the loop for the same reason.
                    For Each t In TempCompletedTaskList
                        l.ActiveTasks.Remove(t)
                        l.CompletedTasks.Add(t)
                    Next

                    ' Finalise the battle results and remove all zombie corpses
                    BattleManager.CleanUpAfterBattle(l, Nothing)
                    BattleManager.FinaliseBattleResults(l)
                End If

                ' Enable combat mode at the location once again
                l.DisableCombatAtLocationForTurn = False

                ' Update the overwhelm dilemma cooldown period
                l.OverwhelmedDilemmaCooldown = Math.Max(0, l.OverwhelmedDilemmaCooldown - 1)

                ' Re-enable zombies to enter rooms from neighbouring rooms if necessary
                ' Also reset the locations this is flagged for
                For Each r In l.Rooms
                    r.PreventZombiesFromEnterting = False
                Next

                ' Go through each survivor (if any) and update their filth level
                ' Also remove any items that can't be taken into battle by accident,
                ' Mark survivors as needing to carry on their breach combat state as necessary
                For Each s In l.Survivors

                    ' Add filth for hanging around 
                    s.Filth += ZombieManager.Tweakables.FilthGainPerHour

                    ' Add filth if the location is battling
                    If BattleManager.CumulativeBattleResults.ContainsKey(l) Then
                        ' On top of the hourly gain, survivors get 5 more filth when the location
                        ' has battle results this run.
                        s.Filth += 5.0F
                    End If

                    ' Update the idle task timer
                    s.SuppressIdleTaskAssignmentInHours = Math.Max(0, s.SuppressIdleTaskAssignmentInHours - 1)

                    ' Handle hunger and starvation counters
                    If s.Hunger <= 15 Then
                        ' Hunger of 15 or less counts as one hour of starving; any higher value
                        ' resets the streak to 0.
                        s.TimeSpentStarvingInHours += 1
                    Else
                        s.TimeSpentStarvingInHours = 0
                    End If

                    ' Reset the survivor's combat status if there are no zombies in this location
                    If l.GetZombieCount = 0 Then
                        s.BreachingCombatMode = False
                        s.BreachingState = SurvivorManager.Survivor.BreachingStates.None
                    End If

                    ' Ensure survivors only carry task related items outside of combat
                    If s.BreachingCombatMode = False Then

                        ' Iterates a copy because items are moved off the survivor inside the
                        ' loop; non-task items are dropped at the location.
                        For Each i In s.Items.ToList
                            If i.IsTaskItem = False Then
                                s.Items.Remove(i)
                                l.AddItem(i)
                            End If
                        Next

                    End If

                    ' Breach state handler
                    Select Case s.BreachingState
                        ' A breach lasts two turns: JustBreached becomes BreachedLastTurn, which
                        ' becomes None on the next turn.
                        Case SurvivorManager.Survivor.BreachingStates.JustBreached
                            ' Just breached, so flag that they just breached last turn
                            s.BreachingState = SurvivorManager.Survivor.BreachingStates.BreachedLastTurn

                        Case SurvivorManager.Survivor.BreachingStates.BreachedLastTurn
                            ' Just breached before, so the character is now no longer breached and is safe in the current location
                            s.BreachingState = SurvivorManager.Survivor.BreachingStates.None
                    End Select

                    ' Records whether the survivor is resting at the end of the turn.
                    s.WasRestingThisTurn = s.IsResting
                Next

                ' Report survivors who stopped working to rest
                If TiredSurvivorsRemoved.ContainsKey(l) Then

                    ' Clear any dead survivors
                    TiredSurvivorsRemoved(l).ClearDeadSurvivors()

                    ' Only produce an entry if we actually have survivors left
                    If TiredSurvivorsRemoved(l).Count > 0 Then
                        ' Produces text such as "A and B stopped working and are resting." from
                        ' the collection's joined names and its own verb form.
                        DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(TiredSurvivorsRemoved(l).ToString & " stopped working and " & TiredSurvivorsRemoved(l).IsAre.ToLower & " resting.", l, DiaryManager.DiaryEntry.DiaryEntryPriorities.None))
                    End If
                End If

                ' Reset the raid modifiers applied to locations
                l.RaidActions.Clear()
                ' The quarrel count resets only when the location has neither zombies nor corpses.
                If l.GetZombieCount = 0 And l.GetCorpseCount = 0 Then
                    l.QuarrelsFired = 0
                End If
            Next

            For Each k In SurvivorManager.DeathRollSurvivorStrings.Keys
                ' Death-roll lines are written only for survivors who are still alive and still
                ' have a location.
                If k.Dead = False And k.Location Is Nothing = False Then
                    DiaryManager.AddEntry(New DiaryManager.StaticDiaryEntry(SurvivorManager.DeathRollSurvivorStrings(k), k.Location, DiaryManager.DiaryEntry.DiaryEntryPriorities.AlwaysLast))
                End If
            Next

            ' Add end of turn dilemmas
            ' Don't fire dilemmas if a survivor has died this turn or the game has been won
            If DebugManager.GeneralDebugOptions.DisableDilemmas = False And SurvivorsDiedThisTurn = False And CheckWinConditions() = False Then

                ' HasDilemmaFiredThisTurn is shared with the minute loop. A GlobalOncePerTurn
                ' dilemma that fired during the minutes blocks end-of-turn ones of the same kind.
                For Each d In DilemmaDatabase.Values

                    ' Check for frequency limits
                    If d.FrequencyLimit = EventsManager.Dilemma.DilemmaFrequencyLimits.None Or _
                       d.FrequencyLimit = EventsManager.Dilemma.DilemmaFrequencyLimits.GlobalOncePerTurn And HasDilemmaFiredThisTurn = False Then

                        ' As in the minute loop, the end-of-turn flag is tested before
                        ' ConditionsMet, because ConditionsMet marks the dilemma Triggered.
                        If d.RunAtEndOfTurnOnly AndAlso d.ConditionsMet Then
                            UnresolvedDilemmas.Add(d)

                            ' Flag the dilemma is running
                            HasDilemmaFiredThisTurn = True
                        End If
                    End If
                Next
            End If

            DebugManager.Log.Write(ZombieManager.ZombiesEnteredLocationsThisTurn.ToString & " zombies entered locations this turn.", False)
        End If
    End Sub

    ''' <summary>
    ''' Runs the end of simulation routines on the interface thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub DoSimulationFinishedEvents()
        ' Only the first poll after completion does any work. The flag is cleared first so
        ' overlapping timer ticks do nothing.
        If SimulationComplete Then
            SimulationComplete = False
            SimulationFinishedTimer.Stop()
            _simulationRunning = False
            BufferSimulationMode = False

            ' Play the end of turn effects
            If StopSimulationCalled = False And InternalMinuteTicks >= 60 Then
                If SurvivorsDiedThisTurn Then
                    AudioManager.Play("tension", AudioManager.VolumeLevels.Full, True, False, False)
                    InterfaceManager.DoGrayScaleGlow()
                End If

                Select Case BattleManager.ZombieBreachMagnitude
                    Case BattleManager.ZombieBreachMagnitudes.Low
                        InterfaceManager.DoScreenShake(InterfaceManager.ScreenShakeMagnitudes.Low)
                    Case BattleManager.ZombieBreachMagnitudes.Medium
                        InterfaceManager.DoScreenShake(InterfaceManager.ScreenShakeMagnitudes.Medium)
                    Case BattleManager.ZombieBreachMagnitudes.High
                        InterfaceManager.DoScreenShake(InterfaceManager.ScreenShakeMagnitudes.High)
                End Select

                InternalMinuteTicks = 0
            End If
            StopSimulationCalled = False

            If _isSimulationDisabled Then
                RaiseEvent OnSimulationDisengagedTurnTick()
            End If

            ' Keep running until a diary entry is made if necessary
            If _stopOnlyOnDiaryEntry And Not DiaryManager.BufferedEntriesExist Then
                ' _simulationRunning was cleared above, so StartSimulation's running guard lets
                ' the next 60-minute run start. Continuous mode thus chains runs until a diary
                ' entry is buffered.
                StartSimulation(60, True)
            Else
                _stopOnlyOnDiaryEntry = False
                DiaryManager.DoDiaryUpdate()
            End If

            My.Forms.GameWindow.DoWatchUpdate(True)

            ' Check for the end of the game
            If GameState.Survivors.LivingSurvivors.Count = 0 Then
                GameManager.MaximumEndGameTextRenderingHeight = -1
                GameManager.SetEndGameFontSize(48.0F)
                ' This uses the snapshot taken at the start of the run, because LivingSurvivors is
                ' now empty.
                GameManager.SetEndGameText(SurvivorManager.SurvivorsLivingLastTurn.ToString & " could not hold out against the horrors of the town; " & SurvivorManager.SurvivorsLivingLastTurn.HisHerTheir.ToLower & " struggle for survival has come to an end.", GameManager.GameVictoryStates.Lost)
                GameManager.LoseGame()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no SynchronizingObject, Timers.Timer raises Elapsed on a thread-pool thread, so the
    ''' finish routine is marshalled onto the game window. It polls every 1 ms until completion. A
    ''' failed Invoke is retried on the next tick because SimulationComplete stays set.
    ''' </summary>
    Private Shared Sub SimulationFinishedTimer_Tick(sender As Object, e As EventArgs) Handles SimulationFinishedTimer.Elapsed
        If InterfaceManager.GameWindow IsNot Nothing AndAlso Not InterfaceManager.GameWindow.IsDisposed Then
            Try
                InterfaceManager.GameWindow.Invoke(New MethodInvoker(AddressOf DoSimulationFinishedEvents))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Shared Sub SimulationThread_WorkCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles SimulationThread.RunWorkerCompleted
        ' This is set even on success, to Nothing. SimulationComplete is set below in every case,
        ' so the UI still finishes the run after an error.
        SimulationError = e.Error
        Dim ex As Exception = Nothing

        If SimulationError IsNot Nothing Then
            ' Exceptions from script code called through MethodInfo.Invoke arrive wrapped in
            ' TargetInvocationException, and the inner exception is the useful one.
            If SimulationError.InnerException IsNot Nothing Then
                ex = SimulationError.InnerException
            Else
                ex = SimulationError
            End If

            If ex IsNot Nothing Then
                Dim message As String = "An error occurred during the game simulation. The following information has been copied to the clipboard: " & Environment.NewLine & Environment.NewLine
                message = message & "Game version: " & Core.InternalGameVersion & Environment.NewLine
                message = message & "Is saved game: " & DataManager.IsPlayingSavedGame.ToString & Environment.NewLine
                message = message & "Message: " & ex.Message & Environment.NewLine
                message = message & "Source: " & ex.Source.ToString & Environment.NewLine & Environment.NewLine
                message = message & "Stack trace: " & ex.StackTrace
                Clipboard.SetText(message)

                Dim report As String = "[Game was loaded]" & Environment.NewLine
                ' The crash report gets the prefix only when playing a saved game.
                If Not DataManager.IsPlayingSavedGame Then
                    report = ""
                End If

                Core.SubmitCrashReport(report & "Message: " & ex.Message & Environment.NewLine & "Source: " & ex.Source.ToString & Environment.NewLine & "Stack trace: " & ex.StackTrace)
                DebugManager.Log.CommitRawLog()
                MessageBox.Show(message, "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End If
        End If

        SimulationComplete = True
    End Sub

    Private Shared Function CheckWinConditions() As Boolean
        ' Only Rescue mode has a win check; every other mode returns False.
        Select Case GameState.GameMode
            Case GameManager.GameModes.Love

            Case GameManager.GameModes.Rescue

                If GameState.Globals.ContainsKey("RescueDateTimeObject") = True Then

                    Dim RescueDate As Date = GameState.Globals("RescueDateTimeObject")
                    ' The difference goes negative once the rescue time has passed, so the
                    ' condition stays true afterwards. With rescue at 18:00 it becomes true from
                    ' 17:01, when 59 minutes remain.
                    If (RescueDate - GameState.Time.Now).TotalMinutes < 60 Then

                        ' Check for a win condition and set the appropriate flag
                        Return True
                    End If
                End If

            Case GameManager.GameModes.Repair

            Case GameManager.GameModes.SoleSurvivor

        End Select

        Return False
    End Function

    ''' <summary>
    ''' Pauses the simulation until any unresolved dilemmas are resolved
    ''' </summary>
    Private Shared Sub ResolveDilemmas()
        ' WaitOne blocks the calling thread until ResumeSimulation sets the handle.
        ' ReportProgress(1) first lets the UI pick up the queued dilemma.
        If UnresolvedDilemmas.Count > 0 Then
            ' Tick the thread and update the GUI
            SimulationThread.ReportProgress(1)

            ' Pause the simulation, resolve any dilemmas
            _pauseSimulation = True

            ' Wait for events to be resolved
            simWaitHandle.WaitOne()
        End If
    End Sub

    ''' <summary>
    ''' Starts the specified dilemma
    ''' </summary>
    ''' <param name="dilemmaName">The name of the dilemma to start</param>
    ''' <param name="dilemmaLocation">The location to start the dilemma at</param>
    ''' <param name="variables">A Dictionary of variables to transfer to the dilemma</param>
    ''' <remarks></remarks>
    Public Shared Sub StartDilemma(ByVal dilemmaName As String, ByVal dilemmaLocation As LocationManager.Location, ByVal variables As Dictionary(Of String, Object))
        ' Unknown names are ignored. The shared database entry itself is queued and changed, so
        ' its Location and Variables carry into later firings.
        If DilemmaDatabase.ContainsKey(dilemmaName) Then
            Dim result As Dilemma = DilemmaDatabase(dilemmaName)

            result.Location = dilemmaLocation

            If variables IsNot Nothing Then
                ' The caller's dictionary instance replaces the dilemma's own, so later changes on
                ' either side are shared.
                result.Variables = variables
            End If

            UnresolvedDilemmas.Add(result)
            ResolveDilemmas()
        End If
    End Sub

    Private Shared Sub SimulationReportProgress(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles SimulationThread.ProgressChanged
        Dim stage As SimulationStage
        ' Any other percentage leaves stage at its default value, Running.
        Select Case e.ProgressPercentage
            Case 1
                stage = SimulationStage.Running
            Case 2
                stage = SimulationStage.Stopped
        End Select

        ' Resolve any unresolved dilemmas
        If UnresolvedDilemmas.Count > 0 Then
            ' Pause the simulation
            PauseSimulation()

            ' ProgressChanged is raised through the context captured when RunWorkerAsync was
            ' called. All queued dilemmas move to ActiveDilemmas and the first becomes current.
            ' The worker stays blocked until ResumeSimulation.
            GameState.Dilemmas.ActiveDilemmas.AddRange(UnresolvedDilemmas)
            UnresolvedDilemmas.Clear()

            CurrentDilemma = GameState.Dilemmas.ActiveDilemmas(0)

            ' Configure the widgets
            InterfaceManager.GameWindow.ConfigureDilemmaWidgets(True)
        ElseIf _isSimulationDisabled = False AndAlso NewSurvivorQueued IsNot Nothing AndAlso GameState.Survivors.LivingSurvivors.Count > 0 Then
            ' Pause game execution
            PauseSimulation()

            ' Show the new survivor
            SurvivorManager.PreparePoolSurvivorForNewSurvivorView(NewSurvivorQueued)
            ' A new survivor is shown only when no dilemmas are waiting; otherwise it stays queued
            ' for a later report. PauseSimulation here only sets the flag, and only the buffered
            ' phase polls it.
            GameWindow.NewSurvivorView.SetNewSurvivor(NewSurvivorQueued)
            ' Cleared here so each arrival is shown once.
            NewSurvivorQueued = Nothing
        End If

        RaiseEvent SimulationTick(stage)
    End Sub

    Public Shared Sub PauseSimulation()
        _pauseSimulation = True
    End Sub

    ''' <summary>
    ''' Resumes the simulation
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ResumeSimulation()
        _pauseSimulation = False
        ' The flag is cleared before the handle is set. Otherwise the released worker could still
        ' see the pause flag on its next pass and wait again.
        simWaitHandle.Set()
    End Sub

    ''' <summary>Runs the simulation loop on the simulation thread</summary>
    Private Shared Sub SimulationThread_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles SimulationThread.DoWork
        ' Each run has two phases. First, the live phase advances game time one minute per pass,
        ' unthrottled, until SimulationRunForTime reaches 0. Then DoTurnTick runs once. Then the
        ' buffered phase replays the same span of minutes at a paced rate.
        While True

            ' If we are buffersimulating, then bypass most of the routine
            If BufferSimulationMode Then


                ' StopSimulationCalled is only checked in the buffered phase. A stop therefore
                ' takes effect after the live minutes and the turn tick have already run.
                If StopSimulationCalled Then
                    GoTo SimulationComplete
                End If

                ' Check the thread hasn't been paused
                If _pauseSimulation Then
                    ' _pauseSimulation is polled only in this buffered loop. The live phase blocks
                    ' only after queuing dilemmas.
                    simWaitHandle.WaitOne()
                End If

                simCurrentTicks = Stopwatch.GetTimestamp()

                ' Buffered replay is paced by Stopwatch ticks, one game minute per
                ' simTickInterval. A 60-minute run therefore takes at least 60/70 of a second to
                ' replay.
                If simCurrentTicks >= simLastTicks + simTickInterval Then
                    simLastTicks = simCurrentTicks

                    ' BufferedSimulationRunForTime starts equal to the run's Minutes, so the
                    ' replay covers exactly the minutes the live phase advanced. A value of -1
                    ' never reaches 0 here.
                    If BufferedSimulationRunForTime = 0 Then
                        ' This is set only when a replay runs to the end, so the next
                        ' StartSimulation stores LastTurn again. A run ended through
                        ' StopSimulation keeps the snapshot taken before it.
                        _storeGameState = True
                        ' Progress 2 maps to SimulationStage.Stopped for SimulationTick listeners.
                        SimulationThread.ReportProgress(2)
                        GoTo SimulationComplete
                    Else

                        ' Tick the base buffered time object
                        BufferedSimulationTime = BufferedSimulationTime.AddMinutes(1)

                        ' Fire off buffered game events
                        For Each ge In BufferedGameEvents
                            ' The replay clock is advanced just above, before this comparison.
                            ' Sounds recorded during a live tick carry the already-advanced Now.
                            ' For a 60-minute run from 10:00, live stamps run 10:01 to 11:00 and
                            ' replay compares the same minutes, so a stamp of exactly 10:00 never
                            ' plays.
                            If GameManager.Functions.AreGameDatesEqual(ge.TimeStamp, BufferedSimulationTime) Then
                                Select Case ge.GameEventType
                                    Case BufferedGameEvent.GameEventTypes.Dilemma
                                        ' A buffered dilemma is only queued here; the worker does
                                        ' not block for it. ProgressChanged picks it up on the
                                        ' next report.
                                        UnresolvedDilemmas.Add(ge.GetGameEventObject(Of Dilemma))

                                    Case BufferedGameEvent.GameEventTypes.SoundEffect
                                        Dim audio As BufferedGameEvent.BufferedAudioEvent = ge.GetGameEventObject(Of BufferedGameEvent.BufferedAudioEvent)

                                        ' A delay of -1 plays at once. Any other value, 0
                                        ' included, goes through QueuePlay with that delay.
                                        If audio.Delay = -1 Then
                                            AudioManager.Play(audio.SoundEffectName, audio.SoundEffectVolume, audio.Wait, False, audio.Looped)
                                        Else
                                            AudioManager.QueuePlay(audio.SoundEffectName, audio.Delay, audio.SoundEffectVolume, audio.Looped)
                                        End If
                                End Select

                            End If
                        Next

                        ' A value of -1 is never counted down.
                        If BufferedSimulationRunForTime > 0 Then BufferedSimulationRunForTime -= 1

                        ' Let the simulation thread know we have performed a time tick
                        SimulationThread.ReportProgress(1)

                    End If
                End If
            Else

                ' If necessary, run the turn code
                If SimulationRunForTime = 0 Then
                    ' DoTurnTick runs on the worker thread after the last live minute. It only
                    ' acts once InternalMinuteTicks has reached 60, which can take more than one
                    ' run.
                    DoTurnTick()
                    ' From here the loop only replays buffered events. SimulationRunForTime stays
                    ' 0 until the next StartSimulation.
                    BufferSimulationMode = True
                Else

                    ' Tick the time object
                    PreviousDay = GameState.Time.Now.DayOfYear
                    GameState.Time.Now = GameState.Time.Now.AddMinutes(1)


                    ' Check if we've had a new day
                    If GameState.Time.Now.DayOfYear <> PreviousDay Then
                        DiaryManager.CreateNewDay()
                        ClearRumourSharedToday()
                    End If

                    ' This counts minutes across runs and is reset only in
                    ' DoSimulationFinishedEvents once it reaches 60. Two 30-minute runs therefore
                    ' give one turn tick, at the end of the second run.
                    InternalMinuteTicks += 1

                    ' A value of -1 is never decremented, so such a run never reaches the turn
                    ' tick.
                    If SimulationRunForTime > 0 Then SimulationRunForTime -= 1

                    ' Execute only if the simulation is running
                    If _isSimulationDisabled = False Then


                        ' Zombie moved flag reset
                        ZombieManager.ResetZombieMovedFlag()

                        ' Zombie upkeep
                        ZombieManager.DoZombieUpkeep()

                        ' Fade town noise
                        MapManager.GameMap.FadeNoise()

                        ' Update survivor variables
                        SurvivorManager.DoSurvivorTickUpkeep()

                        Dim forcedMoveQueued As Boolean = False
                        For Each s In GameState.Survivors.AllSurvivors
                            ' ForcedMoveQueued is consumed for every survivor before movement. A
                            ' single queued move makes the whole town move this minute, whatever
                            ' the quantifier.
                            If s.ForcedMoveQueued Then
                                s.ForcedMoveQueued = False
                                forcedMoveQueued = True

                            End If
                        Next

                        ' During the day zombies move faster, bad weather slows them down
                        Dim timeQuantifier As Integer = 3

                        If GameState.Time.IsDay Then
                            timeQuantifier -= 1
                        End If

                        If GameState.Environment.Weather <> GameState.Environment.WeatherStates.Normal Then
                            timeQuantifier += 1
                        End If

                        ' Movement happens on minutes divisible by the quantifier. It is 3 at
                        ' night and 2 by day, plus one in any non-normal weather. A clear day
                        ' moves every 2 minutes (30 times an hour); a bad-weather night moves
                        ' every 4 (15 times).
                        If (GameState.Time.Now.Minute Mod timeQuantifier = 0 Or forcedMoveQueued = True) Then
                            ' Survivors are moved first so the player's input is received before the zombies move on this tick
                            SurvivorManager.MoveSurvivors()
                            ' Zombies stop moving once the rescue window has opened.
                            If CheckWinConditions() = False Then
                                ZombieManager.MoveZombies(MapManager.GameMap)
                            End If
                        End If

                        If CheckWinConditions() = False Then
                            ZombieManager.AttemptBreakInZombies(MapManager.GameMap)

                            ' Reset the zombie fortification calculation cache every turn to optimise performance
                            ZombieManager.CacheZombieCountForLocation.Clear()
                            ZombieManager.CacheLocationFortifications.Clear()
                            ZombieManager.CacheInternalZombieCountForLocation.Clear()

                            ' Do reanimations
                            ZombieManager.DoReanimations()
                        End If


                    End If

                    ' Run periodic events if the simulation hasn't reached a win condition
                    If _isSimulationDisabled = False Or _isSimulationDisabled And AllowEventsInDisengagedMode = True Then
                        If DebugManager.GeneralDebugOptions.DisableEvents = False Then


                            ' The keys are enumerated directly, so an OnTrigger handler must not
                            ' add or remove periodic events. Doing so makes the enumeration throw
                            ' InvalidOperationException.
                            For Each k In EventsManager.PeriodicEventDatabase.Keys

                                Dim periodicEvent As PeriodicGameEvent = EventsManager.PeriodicEventDatabase(k)
                                Dim valid As Boolean = True

                                ' Do checks to see if the event is critical. prevent the event running here if turn is invalid
                                If periodicEvent.IsCriticalEvent = False Then
                                    ' Non-critical periodic events are skipped while disengaged,
                                    ' after a survivor death this turn, or once the win window
                                    ' opens. Critical events run in all of these cases.
                                    If _isSimulationDisabled Or SurvivorsDiedThisTurn Or CheckWinConditions() Then
                                        ' the simulator has been disengaged or a survivor has died, prevent this event from firing
                                        valid = False
                                    End If
                                End If

                                If valid = True Then
                                    periodicEvent.Run()
                                End If

                            Next

                            ' Exit out early if the simulation has been disabled
                            If _isSimulationDisabled = True Then
                                ' While disengaged, the rest of the minute (tasks, combat,
                                ' dilemmas) is skipped. Time has still advanced and the run
                                ' counter has still dropped.
                                Continue While
                            End If

                        End If
                    End If

                    If _isSimulationDisabled = False Then

                        ' Do a survivor move
                        ' If survivors have completed their task, then re-assign them, dont loop through this step again

                        For Each l As LocationManager.Location In GameState.Locations.AllLocations

                            ' Test for the amount of time survivors have been idle at this location
                            If l.Survivors.Count > 0 Then
                                ' Both stay counters grow by 1 per game minute while anyone is at
                                ' the location. StayDuration resets when the location empties;
                                ' TotalStayDuration never does.
                                GameManager.RecordKeeper.AddScore("LongestStay", l.Name & ", " & l.Address, 1)
                                l.StayDuration += 1

                                l.TotalStayDuration += 1
                            Else
                                l.StayDuration = 0
                            End If

                            ' Top up the dampen noise percentage
                            If l.GetSecurityLevel() = 100 Then
                                l.DampenNoisePercentage = ZombieManager.Tweakables.DampenNoiseFortifiedBonus
                            ElseIf l.IsSecured Then
                                l.DampenNoisePercentage = ZombieManager.Tweakables.DampenNoiseSecuredBonus
                            Else
                                l.DampenNoisePercentage = 0.0!
                            End If

                            ' Work only continues at locations without zombies or battles
                            If l.GetZombieCount = 0 And BattleManager.LocationsWhereBattlesOccurred.Contains(l) = False And SurvivorsDiedThisTurn = False And CheckWinConditions() = False Then
                                Dim TempCompletedTaskList As New List(Of TaskManager.Task)
                                Dim TempActiveTaskListIdle As New List(Of TaskManager.Task)
                                Dim TaskGivingRest As TaskManager.Task


                                ' Non-idle tasks are inserted at the front, which reverses their
                                ' order. ActiveTasks [A, B, Idle] becomes [B, A, Idle], so idle
                                ' tasks always tick last.
                                For Each task In l.ActiveTasks
                                    ' If we are dealing with an idle task push it to the the end of the list so it doesn't block any new tasks.
                                    ' If we are not dealing with an idle task push it to the front of the list to ensure it gets called before any idle tasks.
                                    If task.IsIdleTask Then
                                        TempActiveTaskListIdle.Add(task)
                                    Else
                                        TempActiveTaskListIdle.Insert(0, task)
                                    End If
                                Next

                                TaskGivingRest = Nothing

                                For Each t In TempActiveTaskListIdle

                                    ' Completed tasks are skipped, and the task's own timer
                                    ' decides whether this minute counts for it.
                                    If t.Tick(1) And t.IsComplete <> True Then
                                        ' If we don't have any assigned survivors, there is no point in actually performing the task tick
                                        If t.AssignedSurvivors.Count > 0 Then

                                            'Executed only if the timer for the task is ticked
                                            t.DoSimulationTick()

                                            'Tasks which cause stamina regen effects must be handled differently
                                            'Assigns survivors to rest task instead of just resting them implicitly
                                            If t.IsRestTask = False Then

                                                'Exhaust
                                                For Each s In t.AssignedSurvivors.ToList
                                                    ' The loop runs over a copy because exhausted
                                                    ' survivors are removed from AssignedSurvivors
                                                    ' inside it.
                                                    s.Exhaust(t.ExertionLevel)

                                                    'stamina<=0.2 to make sure the survivor doesn't flicker restless when last stamina is lost.
                                                    If s.CurrentStamina <= 0.2 Or s.Exhausted Then
                                                        t.AssignedSurvivors.Remove(s)
                                                        ' Exhausted survivors move onto the rest task and
                                                        ' are recorded once per location per run in
                                                        ' TiredSurvivorsRemoved. TiredSurvivorsRemoved(l)
                                                        ' must already hold an entry for l; StartSimulation
                                                        ' adds one for every location in
                                                        ' LocationManager.Locations.
                                                        TaskManager.AssignSurvivorToRestTask(s)
                                                        s.Exhausted = True
                                                        If TiredSurvivorsRemoved(l).Contains(s) = False Then
                                                            TiredSurvivorsRemoved(l).Add(s)
                                                        End If
                                                    End If

                                                Next

                                            Else

                                                'This is the resting task, track it so rested survivors can be released
                                                TaskGivingRest = t

                                            End If

                                        End If
                                    End If
                                Next



                                ' Only the last rest task seen this minute is tracked. Its
                                ' survivors are released once Stamina exactly equals MaxStamina.
                                If TaskGivingRest IsNot Nothing Then
                                    For Each s In TaskGivingRest.AssignedSurvivors.ToList
                                        If s.Stamina = s.MaxStamina Then
                                            s.Exhausted = False
                                            s.StopPerformingIdleTask()
                                        End If
                                    Next
                                End If

                                For Each ta In TempCompletedTaskList
                                    l.ActiveTasks.Remove(ta)
                                Next
                            End If

                            For Each r In l.Rooms
                                For Each d In r.Doors
                                    ' This per-door counter is cleared every minute, before the
                                    ' battle ticks.
                                    d.ZombiesAttackedThrough = 0
                                Next
                            Next

                            ' Avoid combat if a rescue win condition is reached
                            If DebugManager.GeneralDebugOptions.DisableCombat = False And CheckWinConditions() = False Then
                                ' Each location gets six battle ticks per game minute (360 an
                                ' hour), or one when SimOneTick is set.
                                Dim iterations As Integer = 6

                                If DebugManager.GeneralDebugOptions.SimOneTick Then
                                    iterations = 1
                                End If


                                For i = 1 To iterations
                                    BattleManager.DoBattleSimulationTickForLocation(l)
                                Next

                                ' Add overwhelmed dilemma if necessary
                                If GameState.Time.Now.Minute Mod 3 = 0 Then
                                    If l.GetZombieCount > 0 Then
                                        If l.Survivors.Count > 0 Then
                                            BattleManager.CheckForOverwhelmedDilemma(l)
                                        End If
                                    End If
                                End If

                            End If

                            For Each entrance In l.Entrances
                                entrance.DoBarricadeModifierUpkeep()
                                ' This counts down by one per minute and stops at 0.
                                entrance.PreventZombieAttackInMinutes = Math.Max(0, entrance.PreventZombieAttackInMinutes - 1)

                                ' Time repair for zombies attempting to break in
                                If GameState.Time.Now.Minute Mod 30 = 0 And GameManager.Functions.Roll(10) Then
                                    entrance.ZombiesPassedThrough = Math.Max(0, entrance.ZombiesPassedThrough - 1)
                                End If
                            Next
                        Next

                        ' Auto-assign jobs
                        If SurvivorsDiedThisTurn = False Then

                            If CheckWinConditions() = False Then
                                SurvivorManager.AssignIdleTasksToSurvivors()

                            End If
                        End If

                        ' Add dilemmas
                        ' Don't fire dilemmas if a survivor has died this turn or the game has been won
                        If DebugManager.GeneralDebugOptions.DisableDilemmas = False Then
                            If SurvivorsDiedThisTurn = False Then
                                If CheckWinConditions() = False Then


                                    ' And binds tighter than Or, so the test reads: None Or
                                    ' (GlobalOncePerTurn And not yet fired). Once one
                                    ' GlobalOncePerTurn dilemma fires, the others of that kind
                                    ' wait until the next StartSimulation resets
                                    ' HasDilemmaFiredThisTurn.
                                    For Each d In DilemmaDatabase.Values
                                        ' Check for frequency limits
                                        If d.FrequencyLimit = EventsManager.Dilemma.DilemmaFrequencyLimits.None Or _
                                        d.FrequencyLimit = EventsManager.Dilemma.DilemmaFrequencyLimits.GlobalOncePerTurn And HasDilemmaFiredThisTurn = False Then

                                            ' Create a new date & time object, set it back a minute to mark triggers as firing on the current minute
                                            Dim dt As Date = GameState.Time.Now
                                            If dt.Minute = 0 And SimulationRunForTime = 0 Then dt = dt.AddMinutes(-1)

                                            ' RunAtEndOfTurnOnly is tested first because a passing
                                            ' ConditionsMet marks the dilemma Triggered. With the
                                            ' order reversed, end-of-turn dilemmas would be used
                                            ' up by these minute checks.
                                            If d.RunAtEndOfTurnOnly = False AndAlso d.ConditionsMet Then
                                                UnresolvedDilemmas.Add(d)

                                                ' Flag the dilemma is running
                                                HasDilemmaFiredThisTurn = True

                                            ElseIf DebugManager.GeneralDebugOptions.DebugDilemma IsNot Nothing Then
                                                ' The debug dilemma is queued at the first dilemma
                                                ' that does not fire here, then cleared, so it is
                                                ' queued only once. Its conditions run first for what
                                                ' they set up; it comes up whatever they answer.
                                                DebugManager.GeneralDebugOptions.DebugDilemma.ConditionsMet()
                                                UnresolvedDilemmas.Add(DebugManager.GeneralDebugOptions.DebugDilemma)
                                                DebugManager.GeneralDebugOptions.DebugDilemma = Nothing

                                                ' Flag the dilemma is running
                                                HasDilemmaFiredThisTurn = True
                                            End If

                                            ' The worker blocks here for each queued dilemma
                                            ' before testing the next one. The progress handler
                                            ' moves UnresolvedDilemmas into ActiveDilemmas, and
                                            ' ResumeSimulation releases the wait.
                                            If UnresolvedDilemmas.Count > 0 Then
                                                ' Tick the thread and update the GUI
                                                SimulationThread.ReportProgress(1)

                                                ' Pause the simulation, resolve any dilemmas
                                                _pauseSimulation = True

                                                ' Wait for events to be resolved
                                                simWaitHandle.WaitOne()

                                            End If
                                        End If
                                    Next
                                End If

                            End If

                        End If
                    End If
                End If
            End If
        End While
' Every exit from the loop comes here, so completed events leave the queue on the worker thread
' before RunWorkerCompleted.
SimulationComplete:

        ' Run maintenence on the event queue
        CleanEventQueue()

    End Sub

    ''' <summary>
    ''' Adds a buffered audio event
    ''' </summary>
    ''' <param name="effect">Specifies the name of the effect to play</param>
    ''' <param name="wait">Specifies the wait time</param>
    ''' <param name="delay">Specifies the delay before playing the effect</param>
    ''' <param name="volume">Specifies the volume level</param>
    ''' <param name="isBattleEffect">Specifies the effect is a battle effect and will arrive 5 minutes after the time delta of the buffered simulation</param>
    ''' <remarks></remarks>
    Public Shared Sub AddBufferedAudioEvent(effect As String, wait As Boolean, delay As Integer, volume As AudioManager.VolumeLevels, isBattleEffect As Boolean, looped As Boolean)
        Dim bufferedAudio As New BufferedGameEvent.BufferedAudioEvent
        bufferedAudio.Delay = delay
        bufferedAudio.Wait = wait
        bufferedAudio.SoundEffectVolume = volume
        bufferedAudio.SoundEffectName = effect
        bufferedAudio.Looped = looped

        Dim ts As Date = GameState.Time.Now
        ' During the live phase BufferedSimulationTime still holds the run's start time. Battle
        ' effects are therefore stamped relative to the start, not the current minute: a run from
        ' 10:00 plays them at 10:05 in the replay.
        If isBattleEffect Then ts = BufferedSimulationTime.AddMinutes(5)

        Dim bufferedEvent As New BufferedGameEvent(ts, bufferedAudio)
        BufferedGameEvents.Add(bufferedEvent)
    End Sub

    ''' <summary>
    ''' Returns the current time of the buffered simulation
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetBufferedSimulationTime() As Date
        Return EventsManager.BufferedSimulationTime
    End Function
#End Region

#Region "External Subs/Functions"
    ''' <summary>Holds an external library handler to get the item link parser for the specified token</summary>
    Private Shared ItemLinkParsers As New Dictionary(Of String, ItemLinkParserDelegate)

    ''' <summary>Returns the item parser for the specified item name</summary>
    Public Shared Function GetItemLinkParser(ByVal token As String) As ItemLinkParserDelegate
        ' Do token conversion for external tokens
        Dim t As String = token
        ' Parsers are registered under names, so a numeric token is first turned into its enum
        ' name.
        If IsNumeric(token) Then
            ' A number outside the enum gives Nothing from GetName, and ContainsKey(Nothing) then
            ' throws ArgumentNullException.
            t = [Enum].GetName(GetType(TokenTypes), Convert.ToInt32(t))
        End If

        If ItemLinkParsers.ContainsKey(t) Then
            Return ItemLinkParsers(t)
        End If

        Return Nothing
    End Function

    ' A bunch of things for external library calls
    Public Class ExternalDelegates
        ' Holds a delegate to the external survivor stat outputter
        Private Shared _ExternalSurvivorStatOutputter As ExternalSurvivorStatOutputterDelegate

        ' Holds a reference to the survivor describer
        Private Shared _survivorDescriber As SurvivorDescriberDelegate = Nothing

        ' Holds a reference to the location describer
        Private Shared _locationDescriber As LocationDescriberDelegate = Nothing

        ' Holds a reference to the battle results processor
        Private Shared _battleResultProcessor As BattleResultProcessorDelegate = Nothing

        ' Holds a reference to the battle relationship processor
        Private Shared _battleRelationshipProcessor As BattleRelationshipProcessorDelegate = Nothing

        ' Holds a reference to the pre-battle survivor setup processor
        Private Shared _preBattleSetupProcessor As PreBattleSetupForLocationDelegate = Nothing

        ' Holds a reference to the arriving survivors processor
        Private Shared _arrivingSurvivorsProcessor As ArrivingSurvivorsProcessorDelegate = Nothing

        ' Holds a reference to the override town map populator
        Private Shared _overrideTownMapPopulator As OverrideTownMapPopulatorDelegate = Nothing

        ' Specifies the delegate handler for the arriving survivors processor
        Public Delegate Function ArrivingSurvivorsProcessorDelegate(arrivingSurvivors As SurvivorManager.SurvivorCollection, origin As LocationManager.Location, destination As LocationManager.Location, raidAction As LocationManager.RaidActions, itemPool As ItemManager.ItemCollection, entryCell As MapManager.TownBit, returning As Boolean, originalRaidAction As LocationManager.RaidActions) As LocationManager.Location.Room

        ' Specifies the delegate handler for battle relationship processor functions
        Public Delegate Sub BattleRelationshipProcessorDelegate(l As LocationManager.Location, br As BattleManager.BattleResult)

        ' Specifies the delegate handler for the battle results processor method
        Public Delegate Sub BattleResultProcessorDelegate(l As LocationManager.Location, br As BattleManager.BattleResult)

        ' Specifies the delegate handler for the external survivor stat outputter method
        Public Delegate Sub ExternalSurvivorStatOutputterDelegate()

        ' Specifies the delegate handler for the external location describer method
        Public Delegate Function LocationDescriberDelegate(l As LocationManager.Location, arrivingSurvivors As SurvivorManager.SurvivorCollection) As String

        ' Specifies the delegate handler for override town map populator method
        Public Delegate Sub OverrideTownMapPopulatorDelegate(ByRef townBuilder As MapManager.TownBuilder)

        ' Specifies the delegate handler for the pre-battle survivors set up processor
        Public Delegate Sub PreBattleSetupForLocationDelegate(l As LocationManager.Location, br As BattleManager.BattleResult)

        ' Specifies the delegate handler for the external survivor describer method
        Public Delegate Function SurvivorDescriberDelegate(s As SurvivorManager.Survivor) As String

        ''' <summary>
        ''' Sets the survivor describer method as specified
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetSurvivorDescriber(d As SurvivorDescriberDelegate)
            ' The last library to register a handler wins; see the load order in
            ' CompileEventScriptsAndConfigurePeriodicEvents.
            _survivorDescriber = d
        End Sub

        ''' <summary>
        ''' Describes the specified survivor
        ''' </summary>
        ''' <param name="s">The survivor to describe</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function SurvivorDescriber(s As SurvivorManager.Survivor) As Object
            ' None of these invokers check for a registered handler; until a script library
            ' supplies one, the call throws NullReferenceException. OutputSurvivorStats and
            ' IsTownMapPopulatorOverrideValid are the only checked members.
            Return _survivorDescriber.Invoke(s)
        End Function

        ''' <summary>
        ''' Sets the location describe method as specified
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetLocationDescriber(d As LocationDescriberDelegate)
            _locationDescriber = d
        End Sub

        ''' <summary>
        ''' Describes the state of the location
        ''' </summary>
        ''' <param name="l">The location to describe</param>
        ''' <param name="arrivingSurvivors">The survivors arriving at the location</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function LocationDescriber(l As LocationManager.Location, arrivingSurvivors As SurvivorManager.SurvivorCollection) As String
            Return _locationDescriber.Invoke(l, arrivingSurvivors)
        End Function

        ''' <summary>
        ''' Sets the battle result processor method as specified
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetBattleResultProcessor(d As BattleResultProcessorDelegate)
            _battleResultProcessor = d
        End Sub

        ''' <summary>
        ''' Processes battle results
        ''' </summary>
        ''' <param name="l">The location the battle took place at</param>
        ''' <param name="br">The battle result object</param>
        ''' <remarks></remarks>
        Public Shared Sub BattleResultProcessor(l As LocationManager.Location, br As BattleManager.BattleResult)
            _battleResultProcessor.Invoke(l, br)
        End Sub

        ''' <summary>
        ''' Sets the battle relationship processor method
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetBattleRelationshipProcessor(d As BattleRelationshipProcessorDelegate)
            _battleRelationshipProcessor = d
        End Sub

        ''' <summary>
        ''' Processes changes to relationships involved in battle
        ''' </summary>
        ''' <param name="l">The location the battle took place</param>
        ''' <param name="br">The battle result</param>
        ''' <remarks></remarks>
        Public Shared Sub BattleRelationshipProcessor(l As LocationManager.Location, br As BattleManager.BattleResult)
            _battleRelationshipProcessor.Invoke(l, br)
        End Sub

        ''' <summary>
        ''' Processes survivors before a battle at a location
        ''' </summary>
        ''' <param name="l">The location being considered</param>
        ''' <param name="br">The pre-battle result object to configure battle events ahead of time</param>
        ''' <remarks></remarks>
        Public Shared Sub PreBattleSetupForLocation(l As LocationManager.Location, br As BattleManager.BattleResult)
            _preBattleSetupProcessor.Invoke(l, br)
        End Sub

        ''' <summary>
        ''' Sets the pre-battle survivor set up processor method
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetPreBattleSetupProcessor(d As PreBattleSetupForLocationDelegate)
            _preBattleSetupProcessor = d
        End Sub

        ''' <summary>
        ''' Sets the arriving survivors processor method
        ''' </summary>
        ''' <param name="d"></param>
        ''' <remarks></remarks>
        Public Shared Sub SetArrivingSurvivorsProcessor(d As ArrivingSurvivorsProcessorDelegate)
            _arrivingSurvivorsProcessor = d
        End Sub

        ''' <summary>
        ''' Processes arriving survivors
        ''' </summary>
        ''' <param name="arrivingSurvivors"></param>
        ''' <param name="origin"></param>
        ''' <param name="destination"></param>
        ''' <param name="raidAction"></param>
        ''' <param name="itemPool"></param>
        ''' <param name="entryCell"></param>
        ''' <param name="returning">Specifies that the survivors are returning from a journey</param>
        ''' <param name="originalRaidAction">Specifies the original raid action for returning survivors</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ProcessArrivingSurvivors(arrivingSurvivors As SurvivorManager.SurvivorCollection, origin As LocationManager.Location, destination As LocationManager.Location, raidAction As LocationManager.RaidActions, itemPool As ItemManager.ItemCollection, entryCell As MapManager.TownBit, returning As Boolean, originalRaidAction As LocationManager.RaidActions) As LocationManager.Location.Room
            Return _arrivingSurvivorsProcessor.Invoke(arrivingSurvivors, origin, destination, raidAction, itemPool, entryCell, returning, originalRaidAction)
        End Function

        ''' <summary>
        ''' Sets the override town map populator delegate
        ''' </summary>
        ''' <param name="d">The delegate method</param>
        ''' <remarks></remarks>
        Public Shared Sub SetOverrideTownMapPopulator(d As OverrideTownMapPopulatorDelegate)
            _overrideTownMapPopulator = d
        End Sub

        ''' <summary>
        ''' Signifies if the town map populator override is valid or not
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property IsTownMapPopulatorOverrideValid As Boolean
            Get
                Return _overrideTownMapPopulator IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Overrides the town map populating routine
        ''' </summary>
        ''' <param name="townBuilder"></param>
        ''' <remarks></remarks>
        Public Shared Sub OverrideTownMapPopulator(ByRef townBuilder As MapManager.TownBuilder)
            _overrideTownMapPopulator.Invoke(townBuilder)
        End Sub

        ''' <summary>
        ''' Sets or returns the external survivor stat outputter method
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property ExternalSurvivorStatOutputter As ExternalSurvivorStatOutputterDelegate
            Get
                Return _ExternalSurvivorStatOutputter
            End Get
            Set(value As ExternalSurvivorStatOutputterDelegate)
                _ExternalSurvivorStatOutputter = value
            End Set
        End Property

        ''' <summary>
        ''' Runs the external survivor stat outputter method
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function OutputSurvivorStats() As Boolean
            If ExternalSurvivorStatOutputter IsNot Nothing Then
                ExternalSurvivorStatOutputter.Invoke()

                Return True
            End If

            Return False
        End Function
    End Class


#End Region

#Region "Dynamic Event Engine"

    ''' <summary>
    ''' Holds a collection of pending events
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared PendingEvents As New List(Of GameEvent)

    ''' <summary>
    ''' Determines if all events are being parsed currently
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ParsingAllEvents As Boolean = False

    ''' <summary>
    ''' Holds the current event queue
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared EventQueue As New List(Of GameEvent)

    ''' <summary>
    ''' Holds a collection of completed events pending removal from the event queue
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared CompletedEvents As New List(Of EventsManager.GameEvent)

    ''' <summary>
    ''' Holds a dictionary collection of dilemmas
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared DilemmaDatabase As New Dictionary(Of String, Dilemma)

    ''' <summary>
    ''' Holds references to periodic events, mapped against the token name
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared PeriodicEventDatabase As New Dictionary(Of String, PeriodicGameEvent)


    ' Holds references to rumours, mapped against the token name
    Public Shared RumourDatabase As New Dictionary(Of String, RumourProcessor)

    ' Stores unresolved dilemmas which are triggered during the simulation of a period
    Public Shared UnresolvedDilemmas As New List(Of Dilemma)

    ''' <summary>
    ''' Stores the dilemma currently being resolved
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared CurrentDilemma As Dilemma = Nothing

    ''' <summary>
    ''' Holds active dilemmas
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ActiveDilemmas As New List(Of Dilemma)

    ''' <summary>
    ''' Holds a collection of dilemmas which have been resolved
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared PastDilemmas As New List(Of Dilemma)

    ' Holds a reference to token parsers
    Private Shared TokenParsers As New Dictionary(Of String, TokenParserDelegate)

    ' Holds a reference to token link parsers
    Private Shared TokenLinkParsers As New Dictionary(Of String, TokenLinkParserDelegate)

    ' Holds a reference to event parsers
    Private Shared EventParsers As New Dictionary(Of String, EventParserDelegate)

    ' Holds a reference to event resolvers
    Private Shared EventResolvers As New Dictionary(Of String, EventResolverDelegate)

    ' Holds a reference to event triggers
    Private Shared EventTriggers As New Dictionary(Of String, EventTriggerDelegate)

    ' Holds a reference to event finalisers
    Private Shared EventFinalisers As New Dictionary(Of String, EventFinaliserDelegate)

    ' Holds a collection of game start routine delegates
    Private Shared GameStartRoutines As New List(Of GameStartRoutineDelegate)

    ' Defines the token parser delegate signature
    Public Delegate Function TokenParserDelegate(ByRef gEvent As GameEvent) As Boolean

    ' Defines the parser delegate signature
    Public Delegate Sub EventParserDelegate(ByRef gEvent As GameEvent)

    ' Defines the resolve delegate signature
    Public Delegate Sub EventResolverDelegate(ByRef gEvent As GameEvent)

    ' Defines the trigger delegate signature
    Public Delegate Function EventTriggerDelegate(ByRef gEvent As GameEvent) As Boolean

    ' Defines the finaliser delegate signature
    Public Delegate Sub EventFinaliserDelegate(ByRef gEvent As GameEvent)

    ''' <summary>
    ''' Defines the cancel delegate signature
    ''' </summary>
    ''' <param name="gEvent">The game event to cancel</param>
    ''' <remarks></remarks>
    Public Delegate Function CancelDelegate(ByRef gEvent As GameEvent) As Boolean

    ' Defines the link parser delegate signature
    Public Delegate Function TokenLinkParserDelegate(ByRef gEvent As GameEvent, ByRef linkObject As Object) As ToolStripMenuItem()

    ' Defines the game start routine delegate signature
    Public Delegate Sub GameStartRoutineDelegate()

    ' Defines the item link parser delegate signature
    Public Delegate Sub ItemLinkParserDelegate(ByRef linkData As LinkItemData)

    ' Holds the flag to set the token as removed
    Public Shared RemoveElement As String = "Remove"

    ' Global parsing functions used by token & event parsers go here
#Region "Core Subs/Functions"

#Region "Event System"

    ''' <summary>
    ''' Registers everything a script assembly defines. Returns True when a library other than
    ''' "Scripts" contributed a recognised type, and that result decides whether achievements are
    ''' disabled.
    ''' </summary>
    Private Shared Function LoadExternalLibrary(fileName As String) As Boolean
        Dim result As Boolean = False

        ' Holds details which define if the token is valid or not
        Dim uniqueName As String
        Dim assembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(fileName)

        ' The simple assembly name, everything before the first comma of FullName. It doubles as
        ' the source-module tag that blocks repeated loads.
        uniqueName = Regex.Split(assembly.FullName, ",")(0)
        If uniqueName = "Scripts" Then
            ' Save the configuration assembly for later use
            DataManager.ScriptsAssembly = assembly

            ' Copy types which have the ExposeToEngine attribute set. Note: Don't check for this attribute in the methods themselves, otherwise we get name duplication.
            For Each t In assembly.GetTypes
                If t.IsDefined(GetType(ExposeToEngine), True) Then
                    ' Dictionary.Add throws if two exposed types share a short name, even across
                    ' namespaces.
                    DataManager.ScriptsExposedTypes.Add(t.Name, t)
                End If
            Next


        End If
        ' Local to this library: a task name that failed here is not retried by its other methods
        ' in this library.
        Dim InvalidTasks As New List(Of String)

        ' Now loop through each type
        For Each typ In assembly.GetTypes

            ' If the class name starts with EventScript_, look for tokens and events
            ' Alternatively, if the type is CoreFunctions (special) ignore EventScript requirement
            If typ.Name.StartsWith("EventScript") Or _
                typ.Name.StartsWith("ZafehouseScript") Or _
                typ.Name = "CoreFunctions" Or _
                typ.Name = "Tweakables" Or _
                typ.Name = "Trackers" Or _
                typ.Name = "LPHelpers" Or _
                typ.Name = "LocationDescribers" Then

                ' Set the result flag to indicate this library is not the core scripts library
                If uniqueName <> "Scripts" Then result = True

                ' CoreFunctions wires engine hooks. ConfigureEventHooks is invoked right away,
                ' during loading.
                If typ.Name = "CoreFunctions" Then
                    ' Grab the game load routine (if any)
                    Dim gameStart As MethodInfo = typ.GetMethod("Hook_OnGameStart")
                    If gameStart Is Nothing = False Then
                        ' Game start routines accumulate across libraries and run in load order
                        ' from DoFirstEvents.
                        GameStartRoutines.Add([Delegate].CreateDelegate(GetType(GameStartRoutineDelegate), gameStart))
                    End If

                    ' Attach the event hooks
                    Dim eventHooks As MethodInfo = typ.GetMethod("ConfigureEventHooks")
                    If eventHooks Is Nothing = False Then
                        eventHooks.Invoke(Nothing, Nothing)
                    End If

                    ' Attach the battle results processor
                    Dim battleResultHandler As MethodInfo = typ.GetMethod("ProcessBattleResultsForLocation")
                    If battleResultHandler Is Nothing = False Then
                        ' Each setter replaces the previous handler, so a library loaded later
                        ' overrides Scripts.dll.
                        ExternalDelegates.SetBattleResultProcessor([Delegate].CreateDelegate(GetType(ExternalDelegates.BattleResultProcessorDelegate), battleResultHandler))
                    End If

                    ' Attach the battle relationship processor
                    Dim battleRelationshipHandler As MethodInfo = typ.GetMethod("ProcessBattleRelationshipsForLocation")
                    If battleRelationshipHandler Is Nothing = False Then
                        ExternalDelegates.SetBattleRelationshipProcessor([Delegate].CreateDelegate(GetType(ExternalDelegates.BattleRelationshipProcessorDelegate), battleRelationshipHandler))
                    End If

                    ' Attach the pre-battle setup handler
                    Dim preBattleHandler As MethodInfo = typ.GetMethod("PreBattleSetupForLocation")
                    If preBattleHandler Is Nothing = False Then
                        ExternalDelegates.SetPreBattleSetupProcessor([Delegate].CreateDelegate(GetType(ExternalDelegates.PreBattleSetupForLocationDelegate), preBattleHandler))
                    End If

                    ' Attach the arriving survivors routine
                    Dim arrivingSurvivorsHandler As MethodInfo = typ.GetMethod("ProcessSurvivorsArrivingAtLocation")
                    If arrivingSurvivorsHandler Is Nothing = False Then
                        ExternalDelegates.SetArrivingSurvivorsProcessor([Delegate].CreateDelegate(GetType(ExternalDelegates.ArrivingSurvivorsProcessorDelegate), arrivingSurvivorsHandler))
                    End If

                    ' Attach town map populator handler
                    Dim overrideTownMapPopulatorHandler As MethodInfo = typ.GetMethod("OverrideTownMapPopulator")
                    If overrideTownMapPopulatorHandler Is Nothing = False Then
                        ExternalDelegates.SetOverrideTownMapPopulator([Delegate].CreateDelegate(GetType(ExternalDelegates.OverrideTownMapPopulatorDelegate), overrideTownMapPopulatorHandler))
                    End If

                    ' Attach the survivor describer handler
                    Dim survivorDescriber As MethodInfo = typ.GetMethod("SurvivorDescriber")
                    If survivorDescriber Is Nothing = False Then
                        ExternalDelegates.SetSurvivorDescriber([Delegate].CreateDelegate(GetType(ExternalDelegates.SurvivorDescriberDelegate), survivorDescriber))
                    End If


                ElseIf typ.Name = "LocationDescribers" Then
                    ' Attach the location describer
                    Dim locationDescriber As MethodInfo = typ.GetMethod("LocationDescriber")
                    If locationDescriber Is Nothing = False Then
                        ExternalDelegates.SetLocationDescriber([Delegate].CreateDelegate(GetType(ExternalDelegates.LocationDescriberDelegate), locationDescriber))
                    End If

                    ' Perform external survivor stat outputter link
                ElseIf typ.Name = "LPHelpers" Then
                    Dim extSurvivorStatOutputter As MethodInfo = typ.GetMethod("OutputSurvivorStats")

                    If extSurvivorStatOutputter Is Nothing = False Then
                        ExternalDelegates.ExternalSurvivorStatOutputter = System.Delegate.CreateDelegate(GetType(ExternalDelegates.ExternalSurvivorStatOutputterDelegate), extSurvivorStatOutputter)
                    End If


                    ' Attach the external tracker dictionaries
                ElseIf typ.Name = "Trackers" Then
                    Const EventTrackerField As String = "EventTrackerDatabase"
                    Const TaskTrackerField As String = "TaskTrackerDatabase"
                    Const DilemmaTrackerField As String = "DilemmaTrackerDatabase"

                    Dim ExtEventTrackers As FieldInfo = typ.GetField(EventTrackerField)
                    Dim ExtTaskTrackers As FieldInfo = typ.GetField(TaskTrackerField)
                    Dim ExtdilemmaTrackers As FieldInfo = typ.GetField(DilemmaTrackerField)

                    ' All three fields must exist; for an undefined field GetField returns Nothing
                    ' and GetValue then throws. The object passed to GetValue is ignored for
                    ' static fields.
                    ExternalEventTrackers = ExtEventTrackers.GetValue(typ)
                    ExternalTaskTrackers = ExtTaskTrackers.GetValue(typ)
                    ExternalDilemmaTrackers = ExtdilemmaTrackers.GetValue(typ)

                    ' Link the external statistics trackers to the record keeper
                    Dim ExtItemStats As MethodInfo = typ.GetMethod("ItemStats")
                    If ExtItemStats Is Nothing = False Then
                        GameManager.RecordKeeper.ExternalFunctions.ItemStatistics = System.Delegate.CreateDelegate(GetType(GameManager.RecordKeeper.ExternalFunctions.ExternalStatisticsDelegate), ExtItemStats)
                    End If
                    Dim ExtRelationshipStats As MethodInfo = typ.GetMethod("RelationshipStats")
                    If ExtRelationshipStats Is Nothing = False Then
                        GameManager.RecordKeeper.ExternalFunctions.RelationshipStatistics = System.Delegate.CreateDelegate(GetType(GameManager.RecordKeeper.ExternalFunctions.ExternalStatisticsDelegate), ExtRelationshipStats)
                    End If
                    Dim ExtCombatStats As MethodInfo = typ.GetMethod("CombatStats")
                    If ExtCombatStats Is Nothing = False Then
                        GameManager.RecordKeeper.ExternalFunctions.CombatStatistics = System.Delegate.CreateDelegate(GetType(GameManager.RecordKeeper.ExternalFunctions.ExternalStatisticsDelegate), ExtCombatStats)
                    End If
                    Dim ExtHousekeepingStats As MethodInfo = typ.GetMethod("HousekeepingStats")
                    If ExtHousekeepingStats Is Nothing = False Then
                        GameManager.RecordKeeper.ExternalFunctions.HousekeepingStatistics = System.Delegate.CreateDelegate(GetType(GameManager.RecordKeeper.ExternalFunctions.ExternalStatisticsDelegate), ExtHousekeepingStats)
                    End If


                ElseIf typ.Name = "Tweakables" Then
                    Dim t As Type = GetType(ZombieManager.Tweakables)
                    Dim modDisableDeveloperMode As FieldInfo = typ.GetField("DisableDeveloperMode")

                    ' Mark the game when mods disable developer mode
                    If modDisableDeveloperMode IsNot Nothing Then
                        Dim blnDisableDeveloperMode As Boolean = modDisableDeveloperMode.GetValue(typ)
                        If blnDisableDeveloperMode = True Then
                            Core.Scar = "DEVNO"
                        End If
                    End If

                    Const sSpecialDebugMode As String = "SpecialDebugMode"
                    Dim modSpecialDebugMode As FieldInfo = typ.GetField(sSpecialDebugMode)
                    If modSpecialDebugMode IsNot Nothing Then
                        Dim SpecialDebugMode As Boolean = modSpecialDebugMode.GetValue(typ)
                        If SpecialDebugMode = True Then
                            ' This only ever switches the mode on, never off.
                            DebugManager.InternalDebugOptions.SpecialDebugMode = SpecialDebugMode
                        End If
                    End If


                    ' Every public field of the script's Tweakables is copied to the
                    ' ZombieManager.Tweakables field of the same name. Names with no match are
                    ' skipped, and a type mismatch makes SetValue throw.
                    For Each variables As FieldInfo In typ.GetFields
                        Dim target As FieldInfo = t.GetField(variables.Name)
                        If target IsNot Nothing Then
                            target.SetValue(t, variables.GetValue(typ))
                        End If
                    Next

                    Dim setup As MethodInfo = typ.GetMethod("SetupTweakables")
                    If setup IsNot Nothing Then
                        ' Runs after the copy, so the copy does not overwrite its changes.
                        setup.Invoke(typ, Nothing)
                    End If
                Else

                    ' Every public method is visited, inherited ones included. Names without an
                    ' underscore fall through the splitting below.
                    For Each method In typ.GetMethods
                        ' Determine what type of object is being loaded - continue loop if necessary

                        If method.Name = "AddItemsToGame" Then
                            ' Add the items one by one and overwrite any duplicates
                            Dim iMethod As MethodInfo = typ.GetMethod("AddItemsToGame")
                            Dim iCollection As New ItemManager.ItemCollection
                            Dim iArgs(0) As Object
                            iArgs(0) = iCollection
                            ' AddItemsToGame fills the collection passed to it.
                            iMethod.Invoke(Nothing, iArgs)


                            ' Remove all duplicate entries
                            For Each i In iCollection
                                Dim match As Boolean = False
                                For Each j In ItemManager.ItemDatabase
                                    If i.Name.ToLower = j.Name.ToLower Or i.PluralName.ToLower = j.PluralName.ToLower Then
                                        ' Only the first item with the same name or plural
                                        ' (ignoring case) is removed. Exit For is needed because
                                        ' removing during For Each throws.
                                        ItemManager.ItemDatabase.Remove(j)
                                        Exit For
                                    End If
                                Next

                                ' Flag this as a built-in item (for future use)
                                i.IsBuiltIn = True
                                ItemManager.ItemDatabase.AddOne(i)

                                DebugManager.Log.Write("Item """ & i.Name.ToUpper & """ loaded successfully", False)
                            Next

                            ' Injuries are loaded by the preloader
                        ElseIf method.Name = "AddInjuriesToGame" Then

                            ' Add location builder delegate
                        ElseIf method.Name = "AddLocationBuilder" Then
                            Dim locationMethod As MethodInfo = typ.GetMethod("AddLocationBuilder")
                            Dim locationBuilder As New LocationManager.Builder
                            Dim arguments(0) As Object
                            arguments(0) = locationBuilder
                            locationMethod.Invoke(Nothing, arguments)

                            ' Skip if the name isn't set
                            Dim locationName As String = locationBuilder.GetName

                            ' Builders without a name are skipped. A repeated name replaces the
                            ' earlier builder and logs a warning.
                            If locationName <> Nothing Then
                                ' Remove duplicates
                                If LocationManager.BuilderDatabase.ContainsKey(locationName) Then
                                    LocationManager.BuilderDatabase.Remove(locationName)
                                    DebugManager.Log.Write("Warning: Duplicate location definition found for """ & locationName.ToUpper & """, overwriting", False)
                                End If

                                ' Add and flag success
                                LocationManager.BuilderDatabase.Add(locationName, locationBuilder)
                                DebugManager.Log.Write("Location definition for """ & locationName.ToUpper & """ loaded successfully.", False)
                            End If

                        Else

                            ' Otherwise process tokens & events
                            ' Fragment the method name so we can figure out the command structure
                            Dim methodWords As String() = Regex.Split(method.Name, "_")
                            Dim methodType As String
                            Dim methodName As String
                            Dim methodAttribute As String = Nothing

                            ' Validate the name
                            If methodWords.Length >= 2 Then
                                ' Names split as Type_Name[_Attribute]; "Task_X_Conditions" gives
                                ' type "Task" and name "X". Every method of a script object passes
                                ' through here, so the cases below see each object once per method
                                ' and block repeats by source module. CreateInstance below needs a
                                ' public parameterless constructor on the type and throws
                                ' MissingMethodException otherwise.
                                methodType = methodWords(0)
                                methodName = methodWords(1)
                                If methodWords.Length = 3 Then methodAttribute = methodWords(2)

                                ' Instantiate the type
                                Dim objType = Activator.CreateInstance(typ)
                                ' Determine the type
                                Select Case methodType
                                    ' Hook methods are reached through CoreFunctions and ignored
                                    ' here.
                                    Case "Hook"
                                    Case "EventParser"
                                        ' Remove then Add lets a later library replace an earlier
                                        ' handler. Remove on an absent key does nothing.
                                        EventParsers.Remove(methodName)
                                        EventParsers.Add(methodName, [Delegate].CreateDelegate(GetType(EventParserDelegate), method))
                                    Case "EventResolver"
                                        EventResolvers.Remove(methodName)
                                        EventResolvers.Add(methodName, [Delegate].CreateDelegate(GetType(EventResolverDelegate), method))
                                    Case "EventTrigger"
                                        EventTriggers.Remove(methodName)
                                        EventTriggers.Add(methodName, [Delegate].CreateDelegate(GetType(EventTriggerDelegate), method))
                                    Case "EventFinaliser"
                                        EventFinalisers.Remove(methodName)
                                        EventFinalisers.Add(methodName, [Delegate].CreateDelegate(GetType(EventFinaliserDelegate), method))
                                    Case "TokenParser"
                                        TokenParsers.Remove(methodName)
                                        TokenParsers.Add(methodName, [Delegate].CreateDelegate(GetType(TokenParserDelegate), method))
                                    Case "TokenLinkParser"
                                        TokenLinkParsers.Remove(methodName)
                                        TokenLinkParsers.Add(methodName, [Delegate].CreateDelegate(GetType(TokenLinkParserDelegate), method))
                                    Case "ItemLinkParser"
                                        ItemLinkParsers.Remove(methodName)
                                        ItemLinkParsers.Add(methodName, [Delegate].CreateDelegate(GetType(ItemLinkParserDelegate), method))
                                    Case "PeriodicEventParser", "PeriodicEventResolver", "PeriodicEventTrigger", "PeriodicEventFinaliser"
                                        ' First grab the existing instance if it exists
                                        Dim gEvent As GameEvent
                                        ' The parser, resolver, trigger and finaliser of one
                                        ' periodic event are gathered by name into a single cached
                                        ' GameEvent, possibly across libraries.
                                        If periodicEventsCache.ContainsKey(methodName) Then
                                            gEvent = periodicEventsCache(methodName)
                                        Else
                                            gEvent = New GameEvent
                                            periodicEventsCache.Add(methodName, gEvent)
                                        End If
                                        Select Case methodType
                                            Case "PeriodicEventParser"
                                                gEvent.EventParser = [Delegate].CreateDelegate(GetType(EventParserDelegate), method)
                                            Case "PeriodicEventResolver"
                                                gEvent.EventResolver = [Delegate].CreateDelegate(GetType(EventResolverDelegate), method)
                                            Case "PeriodicEventTrigger"
                                                gEvent.EventTrigger = [Delegate].CreateDelegate(GetType(EventTriggerDelegate), method)
                                            Case "PeriodicEventFinaliser"
                                                gEvent.EventFinaliser = [Delegate].CreateDelegate(GetType(EventFinaliserDelegate), method)
                                        End Select
                                    Case "Task"
                                        ' Flag the task as permitted to load
                                        Dim canLoadTask As Boolean = True
                                        ' Check if the task already exists
                                        If TaskManager.TaskDatabase.ContainsKey(methodName) Then
                                            ' Block the task if it was already loaded from this library
                                            Dim taskOriginal As TaskManager.Task = TaskManager.TaskDatabase(methodName)
                                            ' This stops the Task case rebuilding the task for
                                            ' each of its Task_X_* methods in the same library. A
                                            ' different library still replaces it.
                                            If taskOriginal.GetSourceModule = uniqueName Then
                                                canLoadTask = False
                                            End If
                                        End If

                                        ' Don't load the task if a previous version of it was detected as being invalid
                                        If InvalidTasks.Contains(methodName) Then
                                            ' A task that failed once in this library stays failed
                                            ' for its remaining methods here.
                                            canLoadTask = False
                                        End If

                                        If canLoadTask Then
                                            ' Grab the task methods
                                            Dim taskConditions As MethodInfo = typ.GetMethod("Task_" & methodName & "_Conditions")
                                            Dim taskStatus As MethodInfo = typ.GetMethod("Task_" & methodName & "_Status")
                                            Dim taskTurnTick As MethodInfo = typ.GetMethod("Task_" & methodName & "_OnTurnTick")
                                            Dim taskOnTick As MethodInfo = typ.GetMethod("Task_" & methodName & "_OnSimulationTick")
                                            Dim taskOnFirstRun As MethodInfo = typ.GetMethod("Task_" & methodName & "_OnFirstRun")
                                            Dim taskInitialise As MethodInfo = typ.GetMethod("Task_" & methodName & "_Initialise")

                                            ' Declare a flag to determine if the task is valid
                                            Dim isValidTask As Boolean = True

                                            ' Initialise, Status, Conditions, OnTurnTick and
                                            ' OnSimulationTick are required. OnFirstRun is
                                            ' optional, and its absence is only logged.
                                            If taskInitialise Is Nothing Then
                                                DebugManager.Log.Write("Error: No Initialise definition for Task """ & methodName & """", False)
                                                isValidTask = False
                                            End If

                                            If taskStatus Is Nothing Then
                                                DebugManager.Log.Write("Error: No Status definition for Task """ & methodName & """", False)
                                                isValidTask = False
                                            End If

                                            If taskConditions Is Nothing Then
                                                DebugManager.Log.Write("Error: No Conditions definition for Task """ & methodName & """", False)
                                                isValidTask = False
                                            End If

                                            If taskTurnTick Is Nothing Then
                                                DebugManager.Log.Write("Error: No OnTurnTick definition for Task """ & methodName & """", False)
                                                isValidTask = False
                                            End If

                                            If taskOnTick Is Nothing Then
                                                DebugManager.Log.Write("Error: No OnSimulationTick definition for Task """ & methodName & """", False)
                                                isValidTask = False
                                            End If

                                            If taskOnFirstRun Is Nothing Then
                                                DebugManager.Log.Write("Error: No OnFirstRun definition for Task """ & methodName & """", False)
                                            End If

                                            ' If the task is invalid add this name to the blacklist
                                            If isValidTask = True Then
                                                ' Create the new task
                                                Dim newTask As TaskManager.Task
                                                If taskOnFirstRun IsNot Nothing Then
                                                    newTask = New TaskManager.Task(methodName, uniqueName, [Delegate].CreateDelegate(GetType(TaskManager.Task.StatusDelegate), taskStatus), [Delegate].CreateDelegate(GetType(TaskManager.Task.ConditionsDelegate), taskConditions), [Delegate].CreateDelegate(GetType(TaskManager.Task.OnTurnTickDelegate), taskTurnTick), [Delegate].CreateDelegate(GetType(TaskManager.Task.OnSimulationTickDelegate), taskOnTick), [Delegate].CreateDelegate(GetType(TaskManager.Task.OnFirstRunDelegate), taskOnFirstRun))
                                                Else
                                                    newTask = New TaskManager.Task(methodName, uniqueName, [Delegate].CreateDelegate(GetType(TaskManager.Task.StatusDelegate), taskStatus), [Delegate].CreateDelegate(GetType(TaskManager.Task.ConditionsDelegate), taskConditions), [Delegate].CreateDelegate(GetType(TaskManager.Task.OnTurnTickDelegate), taskTurnTick), [Delegate].CreateDelegate(GetType(TaskManager.Task.OnSimulationTickDelegate), taskOnTick))
                                                End If

                                                ' Flag for the task being suppressed based on game mode 
                                                Dim taskSuppressed As Boolean = False


                                                If Not taskInitialise Is Nothing Then
                                                    ' Initialise the task
                                                    Dim pInit As TaskManager.Task.ConfigureTask = [Delegate].CreateDelegate(GetType(TaskManager.Task.ConfigureTask), taskInitialise)
                                                    Dim vars As New Dictionary(Of String, Object)
                                                    ' VB passes these properties ByRef by
                                                    ' copy-in/copy-out, so values the initialiser writes
                                                    ' land back in the task. vars sets any further
                                                    ' properties by name.
                                                    pInit.Invoke(newTask.TickInterval, newTask.PersonalityRequirements, newTask.StatisticsRequirements, newTask.IsIdleTask, vars)

                                                    ' Load the variables collection
                                                    For Each k In vars.Keys
                                                        Dim v = newTask.GetType.GetProperty(k)
                                                        ' Unknown or read-only property names are ignored.
                                                        If v IsNot Nothing AndAlso v.CanWrite Then
                                                            v.SetValue(newTask, vars(k), Nothing)
                                                        End If
                                                    Next

                                                    ' Test for tasks with valid game modes & supress them
                                                    If newTask.ValidGameModes.Count > 0 And newTask.ValidGameModes.Contains(GameManager.CurrentGameMode) = False Then
                                                        taskSuppressed = True
                                                    End If

                                                    ' Process dynamic variables
                                                    For Each dynMethod As MethodInfo In typ.GetMethods
                                                        ' Matching is by substring: any method whose name
                                                        ' contains both "_DynamicVariable_" and the task
                                                        ' name is taken.
                                                        If dynMethod.Name.Contains("_DynamicVariable_") And dynMethod.Name.Contains(methodName) Then

                                                            ' Grab the variable name
                                                            Dim varNameComponents As String() = dynMethod.Name.Split("_"c)
                                                            ' The variable name is the last underscore-separated
                                                            ' part.
                                                            Dim dynVarName As String = varNameComponents(varNameComponents.Length - 1)

                                                            Dim dynamicVariableArguments(4) As Object
                                                            Dim dynField As String = dynVarName
                                                            Dim modifier As TaskManager.Task.DynamicOption = Nothing
                                                            Dim populator As TaskManager.Task.DynamicOptionPopulator = Nothing
                                                            Dim varText As String = ""
                                                            Dim value As Object = Nothing
                                                            ' The method fills five ByRef slots: field name,
                                                            ' modifier, populator, text and value.
                                                            ' MethodInfo.Invoke writes them back into the array.
                                                            dynMethod.Invoke(Nothing, dynamicVariableArguments)

                                                            ' Perform sanity checks
                                                            Dim checkPassed As Boolean = True
                                                            ' The check covers slots 0 to 3, so those four must
                                                            ' be set; the value in slot 4 may stay Nothing.
                                                            For s = 0 To dynamicVariableArguments.Length - 2
                                                                If dynamicVariableArguments(s) Is Nothing Then
                                                                    checkPassed = False
                                                                    Exit For
                                                                End If
                                                            Next

                                                            If checkPassed Then
                                                                ' The field name returned by the method overrides
                                                                ' the name taken from the method name.
                                                                dynField = dynamicVariableArguments(0)
                                                                modifier = dynamicVariableArguments(1)
                                                                populator = dynamicVariableArguments(2)
                                                                varText = dynamicVariableArguments(3)
                                                                value = dynamicVariableArguments(4)

                                                                newTask.AddDynamicVariable(dynField, varText)
                                                                newTask.AddDynamicVariableObject(dynField, value)
                                                                newTask.AddDynamicVariableHandler(dynField, modifier)
                                                                newTask.AddDynamicVariablePopulator(dynField, populator)
                                                            End If
                                                        End If
                                                    Next

                                                    newTask.FinaliseTaskLoad()


                                                    ' Exceeding 6 only logs; the task still loads.
                                                    If newTask.PersonalityRequirements.Total > 6 Then
                                                        DebugManager.Log.Write("Task """ & methodName & """ from module """ & uniqueName & """ personality requirements exceed maximum (""" & newTask.PersonalityRequirements.Total & """, max: """ & 6 & """)", False)
                                                    End If

                                                End If


                                                ' A task suppressed by game mode leaves any earlier
                                                ' task of the same name in place.
                                                If taskSuppressed = False Then
                                                    TaskManager.TaskDatabase.Remove(methodName)
                                                    TaskManager.TaskDatabase.Add(methodName, newTask)

                                                    ' Log what happened
                                                    DebugManager.Log.Write("Task """ & methodName & """ loaded successfully from module """ & uniqueName & """", False)
                                                Else
                                                    DebugManager.Log.Write("Task """ & methodName & """ loaded successfully from module """ & uniqueName & """, but skipped due to game mode.", False)
                                                End If

                                            Else
                                                ' An invalid task is never added, so an earlier
                                                ' version from another library stays.
                                                InvalidTasks.Add(methodName)
                                                ' Log what happened
                                                DebugManager.Log.Write("Task """ & methodName & """ from module """ & uniqueName & """ failed to load.", False)
                                            End If


                                        End If

                                    Case "DilemmaChain"
                                        ' Grab the initial chain dilemma
                                        Dim childDilemmaMeth As MethodInfo = typ.GetMethod("DilemmaChain_" & methodName & "_Initialise")

                                        Dim childDilemmaCounter As Integer = 0
                                        Dim childDilemmas As New List(Of String)
                                        Dim initialChildName As String = ""

                                        ' Walks the chain breadth-first from
                                        ' DilemmaChain_X_Initialise. Every page method is invoked
                                        ' once at load time with an empty DilemmaChain to read its
                                        ' Name and Choices, so page methods must run at load time.
                                        While True
                                            ' Process the current chain dilemma
                                            If childDilemmaMeth IsNot Nothing Then

                                                Dim dc As New DilemmaChain
                                                childDilemmaMeth.Invoke(Nothing, {dc})
                                                Dim dName As String = methodName
                                                If initialChildName.Length > 0 Then
                                                    ' Pages after the first register as "<chain>_<choice
                                                    ' key>". Choice "Y" of chain "X" becomes dilemma
                                                    ' "X_Y", handled by method Y of the same type.
                                                    dName &= "_" & initialChildName
                                                End If
                                                ' With no conditions, chain dilemmas never fire from
                                                ' the condition checks; they start through
                                                ' StartDilemma.
                                                Dim d As New Dilemma(dName, uniqueName, Nothing, Nothing, Nothing, Nothing, Nothing)
                                                ' The page's Name becomes the short description,
                                                ' since there is no short-text delegate.
                                                d.ShortTextOverride = dc.Name
                                                d.SetDilemmaChainHandler([Delegate].CreateDelegate(GetType(DilemmaChain.DilemmaChainDelegate), childDilemmaMeth))
                                                ' Each DilemmaChain_X_* method re-enters this case
                                                ' and rebuilds the whole chain, replacing the same
                                                ' entries.
                                                If DilemmaDatabase.ContainsKey(dName) Then DilemmaDatabase.Remove(dName)
                                                DilemmaDatabase.Add(dName, d)

                                                ' Populate the new dilemmas as required
                                                Dim newDilemmas As List(Of String) = New List(Of String)(dc.Choices.Keys)
                                                ' Choice keys are queued without a visited check. A
                                                ' choice leading back to an earlier page queues it
                                                ' again, and a cycle never ends.
                                                childDilemmas.AddRange(newDilemmas)
                                                If childDilemmas.Count <= 0 Then
                                                    Exit While
                                                End If

                                                initialChildName = childDilemmas(0)
                                                childDilemmas.RemoveAt(0)
                                                childDilemmaMeth = typ.GetMethod(initialChildName)

                                                ' A choice key with no matching method ends the walk
                                                ' and drops the pages still queued.
                                                If childDilemmaMeth Is Nothing Then
                                                    DebugManager.Log.Write("Error: Child dilemma '" & initialChildName & "' for dilemma '" & methodName & "' could not be found.", True)
                                                    Exit While
                                                End If
                                            Else
                                                Exit While
                                            End If
                                        End While


                                    Case "Dilemma"
                                        ' Flag if the dilemma can be loaded or not
                                        Dim canLoadDilemma As Boolean = True

                                        ' See if the dilemma already exists in the database
                                        If DilemmaDatabase.ContainsKey(methodName) Then
                                            ' Block the dilemma if it was already loaded from this module
                                            Dim dilemmaOriginal As Dilemma = DilemmaDatabase(methodName)
                                            ' The same per-module block as for tasks, applied to
                                            ' the Dilemma_X_* methods.
                                            If dilemmaOriginal.GetSourceModule = uniqueName Then
                                                canLoadDilemma = False
                                            End If
                                        End If

                                        ' Proceed with loading the dilemma if permitted
                                        If canLoadDilemma = True Then

                                            ' Grab the relevant methods for the dilemma
                                            Dim dilemmaInit As MethodInfo = typ.GetMethod("Dilemma_" & methodName & "_Initialise")
                                            Dim dilemmaConditions As MethodInfo = typ.GetMethod("Dilemma_" & methodName & "_Conditions")
                                            Dim dilemmaShortText As MethodInfo = typ.GetMethod("Dilemma_" & methodName & "_ShortDescription")
                                            Dim dilemmaLongText As MethodInfo = typ.GetMethod("Dilemma_" & methodName & "_LongDescription")
                                            Dim dilemmaOnClick As MethodInfo = typ.GetMethod("Dilemma_" & methodName & "_OnClick")

                                            ' Create the dilemma
                                            Dim d As Dilemma
                                            Dim allowDilemmaCreation As Boolean = True

                                            If allowDilemmaCreation Then
                                                ' The short form applies when Initialise, Conditions
                                                ' and LongDescription are all undefined.
                                                ' ShortDescription and OnClick are always needed,
                                                ' and the full form needs all five, because
                                                ' CreateDelegate throws ArgumentNullException for an
                                                ' undefined method.
                                                If dilemmaInit Is Nothing And dilemmaConditions Is Nothing And dilemmaLongText Is Nothing Then
                                                    d = New Dilemma(methodName, uniqueName, [Delegate].CreateDelegate(GetType(Dilemma.GenerateDilemmaShortDescription), dilemmaShortText), [Delegate].CreateDelegate(GetType(Dilemma.OnDilemmaClick), dilemmaOnClick))
                                                Else
                                                    d = New Dilemma(methodName, uniqueName, [Delegate].CreateDelegate(GetType(Dilemma.InitialiseChildDilemmas), dilemmaInit), [Delegate].CreateDelegate(GetType(Dilemma.Conditions), dilemmaConditions), [Delegate].CreateDelegate(GetType(Dilemma.GenerateDilemmaShortDescription), dilemmaShortText), [Delegate].CreateDelegate(GetType(Dilemma.GenerateDilemmaLongDescription), dilemmaLongText), [Delegate].CreateDelegate(GetType(Dilemma.OnDilemmaClick), dilemmaOnClick))
                                                End If

                                                ' Add to the database if needed
                                                If d.ValidGameModes.Count = 0 Or d.ValidGameModes.Contains(GameManager.CurrentGameMode) Then
                                                    DilemmaDatabase.Remove(methodName)
                                                    DilemmaDatabase.Add(methodName, d)
                                                    DebugManager.Log.Write("Dilemma """ & methodName & """ loaded successfully from module """ & uniqueName & """", False)
                                                Else
                                                    DebugManager.Log.Write("Dilemma """ & methodName & """ loaded successfully from module """ & uniqueName & """, but skipped due to game mode.", False)
                                                End If

                                            End If

                                        End If

                                    Case "PeriodicEvent"
                                        ' Flag if the periodic event can be loaded or not
                                        Dim canLoadPeriodicEvent As Boolean = True

                                        If PeriodicEventDatabase.ContainsKey(methodName) Then
                                            ' Block the periodic event if it was already loaded from this source
                                            Dim periodicEventOriginal As PeriodicGameEvent = PeriodicEventDatabase(methodName)

                                            If periodicEventOriginal.GetSourceModule = uniqueName Then
                                                canLoadPeriodicEvent = False
                                            End If
                                        End If

                                        ' Load the periodic event if it is valid to do so
                                        If canLoadPeriodicEvent = True Then
                                            ' Grab the periodic event initialiser, on trigger delegate and critical status method
                                            Dim initMeth As MethodInfo = typ.GetMethod("PeriodicEvent_" & methodName & "_Initialise")
                                            Dim onTriggerMeth As MethodInfo = typ.GetMethod("PeriodicEvent_" & methodName & "_OnTrigger")
                                            Dim critMeth As MethodInfo = typ.GetMethod("PeriodicEvent_" & methodName & "_CriticalCheck")

                                            ' Validate the periodic event
                                            If onTriggerMeth Is Nothing = False And initMeth Is Nothing = False Then
                                                ' Get the initial values back
                                                Dim initResults As New List(Of Object)
                                                ' One parameter is the older signature, taking only
                                                ' the first trigger date. Two parameters add a list
                                                ' of valid game modes. Invoke writes the ByRef
                                                ' results back into args.
                                                Dim methParamCount As Integer = initMeth.GetParameters.Length

                                                If methParamCount = 1 Then
                                                    ' Version 1 (backwards compatibility support)
                                                    Dim args(0) As Object
                                                    args(0) = GameManager.CurrentDate
                                                    initMeth.Invoke(Nothing, args)
                                                    For Each x In args
                                                        Dim y As Object = x
                                                        initResults.Add(y)
                                                    Next

                                                Else
                                                    ' Version 2 (with valid game modes)
                                                    Dim args(1) As Object
                                                    args(0) = GameManager.CurrentDate
                                                    args(1) = New List(Of GameManager.GameModes)

                                                    initMeth.Invoke(Nothing, args)

                                                    For Each x In args
                                                        Dim y As Object = x
                                                        initResults.Add(y)
                                                    Next
                                                End If

                                                ' Element 0 is the first trigger date; it stays the
                                                ' current game date unless the initialiser changes
                                                ' it.
                                                Dim triggerDate As Date = initResults(0)

                                                ' Step through each game mode, if necessary
                                                Dim validGameModes As New List(Of GameManager.GameModes)
                                                If initResults.Count > 1 Then
                                                    validGameModes = initResults(1)
                                                End If

                                                ' An empty list means every game mode.
                                                If (validGameModes.Count = 0 Or validGameModes.Contains(GameManager.CurrentGameMode)) Then
                                                    ' Determine if the periodic event can be seen as critical
                                                    Dim isCritical As Boolean = False
                                                    ' CriticalCheck must return a Boolean. Critical
                                                    ' events keep running through deaths, disengagement
                                                    ' and the win window.
                                                    If critMeth Is Nothing = False Then isCritical = critMeth.Invoke(Nothing, Nothing)

                                                    ' Create the periodic event object
                                                    Dim periodicEvent As New PeriodicGameEvent(uniqueName, triggerDate, [Delegate].CreateDelegate(GetType(PeriodicGameEvent.PeriodicEventOnTriggerDelegate), onTriggerMeth), isCritical) With {.Initialiser = initMeth}

                                                    ' Remove the old copy & add the new version
                                                    PeriodicEventDatabase.Remove(methodName)
                                                    PeriodicEventDatabase.Add(methodName, periodicEvent)
                                                    DebugManager.Log.Write("Periodic event """ & methodName & """ loaded successfully from module """ & uniqueName & """", False)
                                                Else
                                                    DebugManager.Log.Write("Periodic event """ & methodName & """ loaded successfully from module """ & uniqueName & """, but skipped due to game mode.", False)
                                                End If


                                            Else
                                                ' Don't permit the periodic event to run if it doesn't define an initial run date and onTrigger handler
                                                DebugManager.Log.Write("Error: Periodic event """ & methodName & """ failed to load from module """ & uniqueName & """", False)

                                            End If
                                        End If

                                    Case "RescueItem"
                                        ' Flag if we can load the rescue item or not
                                        Dim canLoadRescueItem As Boolean = True

                                        If RescueItemManager.RescueItemDatabase.ContainsKey(methodName) Then
                                            ' Block the rescue item if it was already loaded from this source
                                            Dim rescueItemOriginal As RescueItemManager.RescueItem = RescueItemManager.RescueItemDatabase(methodName)

                                            If rescueItemOriginal.GetSourceModule = uniqueName Then
                                                canLoadRescueItem = False
                                            End If
                                        End If


                                        If canLoadRescueItem = True Then
                                            ' Grab the relevant methods
                                            Dim rescueItemInit As MethodInfo = typ.GetMethod("RescueItem_" & methodName & "_Initialise")
                                            Dim rescueItemOnAddToCurrentGame As MethodInfo = typ.GetMethod("RescueItem_" & methodName & "_OnAddToCurrentGame")

                                            ' Determine if the rescue item defines the required methods
                                            Dim ok As Boolean = True
                                            If rescueItemInit Is Nothing = True Or rescueItemOnAddToCurrentGame Is Nothing = True Then
                                                ok = False
                                            End If

                                            ' Process the routine
                                            If ok Then


                                                ' Grab the initial values back
                                                Dim args(6) As Object

                                                ' Initialise fills seven ByRef slots: description,
                                                ' type, flavour text, offset, texture name, font and
                                                ' font style.
                                                rescueItemInit.Invoke(Nothing, args)
                                                Dim t As DX9Renderer.TexturePlus = Nothing

                                                Dim rescueItemDesc As String = args(0)
                                                Dim rescueItemType As RescueItemManager.RescueItemTypes = args(1)
                                                Dim rescueItemFlavourText As String = args(2)
                                                Dim rescueItemOffset As Padding = args(3)
                                                Dim rescueItemConditionText As String = args(4)
                                                Dim rescueItemFont As InterfaceManager.GameFonts = args(5)
                                                Dim rescueItemFontStyle As String = args(6)

                                                ' Cope with mod makers who like to specify file extensions!
                                                If rescueItemType = RescueItemManager.RescueItemTypes.Photo And Not (rescueItemConditionText.ToLower.EndsWith(".jpg") Or rescueItemConditionText.ToLower.EndsWith(".png")) Then
                                                    ' Photos get ".jpg" unless the name already ends in
                                                    ' ".jpg" or ".png"; other types get ".png" unless it
                                                    ' ends in ".png". A non-photo named "key" becomes
                                                    ' "key.png".
                                                    rescueItemConditionText &= ".jpg"
                                                ElseIf rescueItemType <> RescueItemManager.RescueItemTypes.Photo And Not rescueItemConditionText.ToLower.EndsWith(".png") Then
                                                    rescueItemConditionText &= ".png"
                                                End If


                                                ' Texture file substitutions
                                                If rescueItemConditionText IsNot Nothing Then
                                                    ' An unknown texture name leaves t as Nothing, and
                                                    ' the item is still created.
                                                    If InterfaceManager.TextureAssets.ContainsKey(rescueItemConditionText) Then
                                                        t = InterfaceManager.TextureAssets(rescueItemConditionText)
                                                    End If
                                                End If


                                                ' Turn the parameters into a item object
                                                Dim rescueItem As New RescueItemManager.RescueItem(uniqueName, rescueItemDesc, rescueItemType, rescueItemFlavourText, rescueItemOffset, t, [Delegate].CreateDelegate(GetType(RescueItemManager.RescueItem.OnGameAddDelegate), rescueItemOnAddToCurrentGame), rescueItemFont, rescueItemFontStyle)
                                                rescueItem.InternalTokenName = methodName

                                                ' Remove any conflicting items
                                                RescueItemManager.RescueItemDatabase.Remove(methodName)
                                                RescueItemManager.RescueItemDatabase.Add(methodName, rescueItem)
                                                DebugManager.Log.Write("Rescue Item """ & methodName & """ loaded successfully from module """ & uniqueName & """", False)

                                            Else
                                                ' Invalid rescue item, block it
                                                DebugManager.Log.Write("Error: Rescue item """ & methodName & """ failed to load from module """ & uniqueName & """", False)
                                            End If
                                        End If


                                    ' Unlike the other cases, an existing rumour is never
                                    ' replaced. The first library to define a name wins, and
                                    ' Scripts.dll loads first.
                                    Case "Rumour"
                                        ' Check if the rumour is already in the database
                                        If RumourDatabase.ContainsKey(methodName) = False Then
                                            ' Attempt to load the methods
                                            Dim rumourDesc As MethodInfo = typ.GetMethod("Rumour_" & methodName & "_Description")
                                            Dim rumourApply As MethodInfo = typ.GetMethod("Rumour_" & methodName & "_Apply")
                                            Dim rumourConditions As MethodInfo = typ.GetMethod("Rumour_" & methodName & "_Conditions")

                                            ' continue if the rumour processors are valid
                                            If rumourDesc IsNot Nothing And rumourApply IsNot Nothing Then
                                                ' Attach the new rumour
                                                Dim rp As RumourProcessor = Nothing

                                                ' If the conditions handler exists, use it!
                                                If rumourConditions Is Nothing = False Then
                                                    rp = New RumourProcessor([Delegate].CreateDelegate(GetType(RumourProcessor.RumourDescriptionDelegate), rumourDesc), [Delegate].CreateDelegate(GetType(RumourProcessor.ApplyRumourDelegate), rumourApply), [Delegate].CreateDelegate(GetType(RumourProcessor.RumourConditionsDelegate), rumourConditions))
                                                Else
                                                    rp = New RumourProcessor([Delegate].CreateDelegate(GetType(RumourProcessor.RumourDescriptionDelegate), rumourDesc), [Delegate].CreateDelegate(GetType(RumourProcessor.ApplyRumourDelegate), rumourApply), Nothing)
                                                End If

                                                RumourDatabase.Add(methodName, rp)
                                                DebugManager.Log.Write("Rumour """ & methodName & """ loaded successfully from module """ & uniqueName & """", False)
                                            Else
                                                DebugManager.Log.Write("Error: Rumour """ & methodName & """ failed to load from module """ & uniqueName & """", False)
                                            End If
                                        End If

                                End Select
                            End If
                        End If

                    Next
                End If

            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Load order decides which handler wins: built-in EventScript types first, then Scripts.dll,
    ''' then other DLLs in the program folder, then the Mods folder. Later libraries replace earlier
    ''' entries, except for rumours.
    ''' </summary>
    Private Shared Sub CompileEventScriptsAndConfigurePeriodicEvents()
        ' Attach the input parsers automatically

        Dim EventScripts As New List(Of String)

        For Each typ In Reflection.Assembly.GetExecutingAssembly.GetTypes
            ' Uses Contains, not StartsWith, so any executing-assembly type with "EventScript"
            ' anywhere in its name is scanned.
            If typ.Name.Contains("EventScript") Then
                EventScripts.Add(typ.Name)
            End If
        Next

        ' Go through each token
        For Each t As TokenTypes In [Enum].GetValues(GetType(TokenTypes))
            ' Derive the files associated with this token
            Dim tokenName As String = [Enum].GetName(GetType(TokenTypes), t)

            For Each s In EventScripts
                ' Grab the type represented by this token
                Dim typ As Type = Type.GetType("Tortevik." & s)

                ' Perform method enumeration to grab token parsers/link parsers
                For Each meth As MethodInfo In typ.GetMethods()
                    ' Test for a token parser
                    If meth.Name = "TokenParser_" & tokenName Then
                        ' Add, not replace: two built-in script types defining the same parser
                        ' throw ArgumentException. Type.GetType needs the type at the top level of
                        ' the Tortevik namespace; a nested type gives Nothing, and GetMethods
                        ' then throws.
                        TokenParsers.Add(tokenName, [Delegate].CreateDelegate(GetType(TokenParserDelegate), meth))

                    ElseIf meth.Name = "TokenLinkParser_" & tokenName Then
                        TokenLinkParsers.Add(tokenName, [Delegate].CreateDelegate(GetType(TokenLinkParserDelegate), meth))

                    ElseIf meth.Name = "ItemLinkParser_" & tokenName Then
                        ItemLinkParsers.Add(tokenName, [Delegate].CreateDelegate(GetType(ItemLinkParserDelegate), meth))
                    End If

                Next
            Next
        Next

        ' Go through each event which has an associated event type
        For Each t As EventsManager.GameEventTypes In [Enum].GetValues(GetType(EventsManager.GameEventTypes))
            Dim eventName As String = [Enum].GetName(GetType(EventsManager.GameEventTypes), t)

            For Each s In EventScripts
                Dim typ As Type = Type.GetType("Tortevik." & s)

                For Each meth As MethodInfo In typ.GetMethods
                    ' Test for a application routine (parser, resolver, trigger, finaliser)
                    If meth.Name = "EventParser_" & eventName Then
                        ' Event handlers are keyed by the enum name, e.g. "TaskList".
                        EventParsers.Add(eventName, [Delegate].CreateDelegate(GetType(EventParserDelegate), meth))
                    ElseIf meth.Name = "EventResolver_" & eventName Then
                        EventResolvers.Add(eventName, [Delegate].CreateDelegate(GetType(EventResolverDelegate), meth))
                    ElseIf meth.Name = "EventTrigger_" & eventName Then
                        EventTriggers.Add(eventName, [Delegate].CreateDelegate(GetType(EventTriggerDelegate), meth))
                    ElseIf meth.Name = "EventFinaliser_" & eventName Then
                        EventFinalisers.Add(eventName, [Delegate].CreateDelegate(GetType(EventFinaliserDelegate), meth))
                    End If
                Next
            Next
        Next

        ' Perform periodic event enumeration
        For Each s In EventScripts
            Dim typ As Type = Type.GetType("Tortevik." & s)

            For Each m In typ.GetMethods()
                ' Test for a event initialisation routine
                If m.Name.StartsWith("PeriodicEventParser_") Or m.Name.StartsWith("PeriodicEventResolver_") Or m.Name.StartsWith("PeriodicEventTrigger_") Or m.Name.StartsWith("PeriodicEventFinaliser_") Then

                    ' Fragment the function name
                    Dim funcParts As String() = m.Name.Split({"_"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim funcType As String = funcParts(0)
                    ' The name is the method name with its prefix removed
                    ' ("PeriodicEventTrigger_Foo" gives "Foo"). All four parts of one name share a
                    ' cached GameEvent.
                    Dim name As String = m.Name.Replace(funcType & "_", "")

                    ' First grab the existing instance if it exists
                    Dim gEvent As GameEvent
                    If periodicEventsCache.ContainsKey(name) Then
                        gEvent = periodicEventsCache(name)
                    Else
                        gEvent = New GameEvent
                        periodicEventsCache.Add(name, gEvent)
                    End If

                    Select Case funcType
                        Case "PeriodicEventParser"
                            gEvent.EventParser = [Delegate].CreateDelegate(GetType(EventParserDelegate), m)
                        Case "PeriodicEventResolver"
                            gEvent.EventResolver = [Delegate].CreateDelegate(GetType(EventResolverDelegate), m)
                        Case "PeriodicEventTrigger"
                            gEvent.EventTrigger = [Delegate].CreateDelegate(GetType(EventTriggerDelegate), m)
                        Case "PeriodicEventFinaliser"
                            gEvent.EventFinaliser = [Delegate].CreateDelegate(GetType(EventFinaliserDelegate), m)
                    End Select
                End If
            Next
        Next

        ' Load the core scripts library in the root directory of the executable
        LoadExternalLibrary(Application.StartupPath & "\Scripts.dll")


        ' Now load any other external libraries from the runtime directory and the mods directory
        Dim externalLibraries As New List(Of String)(Directory.GetFiles(Application.StartupPath, "*.dll"))

        ' Scripts.dll is loaded just above outside any Try, so a failure there stops
        ' initialisation; it is skipped in the loop below. The Mods folder is read after the
        ' program folder, so its libraries override.
        If Directory.Exists(DataManager.GameUserDataPath & "\Mods") Then
            externalLibraries.AddRange(Directory.GetFiles(DataManager.GameUserDataPath & "\Mods", "*.dll"))
        End If
        ' The core libraries are recognised by "\name.dll" below; mono lists paths with "/".
        externalLibraries = externalLibraries.ConvertAll(Function(f) f.Replace(Path.DirectorySeparatorChar, "\"c))

        Dim disableAchievements As Boolean = False
        Dim unofficialModsFound As New List(Of String)


        ' Core libraries are skipped by file name, ignoring case.
        For Each file In externalLibraries

            ' Skip the core game libraries
            If file.ToLower.EndsWith("\slimdx.dll") = True Or _
                file.ToLower.EndsWith("\extensions.dll") = True Or _
                file.ToLower.EndsWith("\scripts.dll") = True Then
                Continue For
            End If

            ' Validate the DLL file before loading it
            Dim validDll As Boolean = True
            Try
                ' GetAssemblyName throws for files that are not .NET assemblies, such as native
                ' DLLs, and those files are skipped silently.
                Reflection.AssemblyName.GetAssemblyName(file)
            Catch ex As Exception
                validDll = False
            End Try

            ' Only bother with DLL files!
            If validDll = True Then
                Try
                    ' Only libraries that contributed a recognised script type count as mods.
                    If LoadExternalLibrary(file) = True Then
                        disableAchievements = True
                        unofficialModsFound.Add(Path.GetFileName(file))
                    End If
                Catch ex As Exception When Not DebugManager.InternalDebugOptions.UseVisualStudioDebugging
                    ' With UseVisualStudioDebugging set, the filter lets the exception propagate
                    ' so the debugger stops at its source.
                    MessageBox.Show("An error occurred loading external library '" & file & "'. This may result in unstable or inconsistent game behaviour." & Environment.NewLine & Environment.NewLine &
                                    "While the game will continue loading, it is highly recommended you remove this library from your game path and restart the game.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    DebugManager.Log.Write(ex.Message, False)
                End Try
            End If
        Next

        If disableAchievements = True Then
            If Core.Distribution = Core.DistributionIdentifier.Steam Then
                If disableAchievements = True Then
                    ' Achievements are disabled only on the Steam build with Steam enabled and
                    ' initialised. Otherwise mods load without any notice.
                    If SteamManager.Enabled And SteamManager.Initialised Then
                        SteamManager.DisableAchievements()
                        Dim modList As String = vbCrLf & vbCrLf
                        For Each s In unofficialModsFound
                            modList &= s & vbCrLf
                        Next

                        MessageBox.Show("Steam achievements have been disabled as the following game modifications have been loaded:" & modList & vbCrLf & "To enable achievements, please close the game, remove any modifications you're using and restart the game.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If

            End If
        End If

        ' Do dilemma initialisation for dynamic events
        For Each d As Dilemma In DilemmaDatabase.Values
            ' Runs after every library has loaded, so child dilemma names resolve against the
            ' final database.
            d.Initialise()
        Next


        ' Process the item ratings
        For Each item In ItemManager.ItemDatabase
            ' Ratings are processed only once all items are in.
            ItemManager.ProcessItemRatings(item, False)
        Next

    End Sub

    ''' <summary>
    ''' Identifies whether the queue has pending dynamic events
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventsPending As Boolean
        Get
            ' Check if there are any events in the queue
            If EventQueue.Count > 0 Then Return True

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Identifies if the survivors died during the last turn
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property SurvivorsDiedThisTurn As Boolean

    ''' <summary>
    ''' Indicates that the token has been requested to be added. Function returns the coded token. Use for text.
    ''' </summary>
    ''' <param name="TokenData">Specifies the string name of the token to parse</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Token(ByVal TokenData As TokenTypes) As String
        ' Builds "[$Name$]"; TokenTypes.Tone gives "[$Tone$]".
        Token = "[$" & [Enum].GetName(GetType(TokenTypes), TokenData) & "$]"
    End Function

    Public Shared Function ToInternalToken(token As String) As String
        Dim pos As Integer
        ' GetNames and GetValues both list members in value order, so pos pairs each name with its
        ' own value.
        Dim values() As Integer = [Enum].GetValues(GetType(TokenTypes))
        pos = 0
        For Each name In [Enum].GetNames(GetType(TokenTypes))
            ' "AssignedSurvivors" gives "12". Names not in the enum come back unchanged, so custom
            ' keys such as "Tasks" pass through.
            If name = token Then Return values(pos).ToString
            pos += 1
        Next

        Return token
    End Function

    Public Shared Function Token(ByVal TokenData As String) As String
        ' Only names with a registered parser get a placeholder; anything else gets the marker
        ' string.
        If TokenParsers.ContainsKey(TokenData) Then
            Return "[$" & TokenData & "$]"
        Else
            Return "$$INVALID TOKEN$$"
        End If
    End Function


    ' Checks for completed events & removes them from the queue
    Private Shared Sub CleanEventQueue()
        ' Move any completed events to the complete list & any composite events we can complete along the way
        For Each e As GameEvent In EventQueue
            ' Check all child events on this event and see if they are in the completed events list
            If e.ExistsEventData("Tasks") Then
                ' An event holding "Tasks" completes once every task's LinkedGameEvent is
                ' completed. An empty list completes it at once.
                Dim a As Boolean = True
                ' The "Tasks" entry must hold an enumerable of TaskManager.Task.
                For Each t As TaskManager.Task In e.GetEventData("Tasks")
                    If CompletedEvents.Contains(t.LinkedGameEvent) = False Then a = False : Exit For
                Next
                If a Then
                    ' This adds to CompletedEvents without touching EventQueue, which is being
                    ' enumerated; the removal happens after the loop.
                    CompletedEvents.Add(e)
                End If
            End If
        Next

        For Each e As GameEvent In CompletedEvents
            EventQueue.Remove(e)
        Next
        CompletedEvents.Clear()

    End Sub

    ''' <summary>
    ''' Checks if all events at the current event date have been completed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AllEventsCompleted() As Boolean
        ' If any events exist, return false
        For Each e As GameEvent In EventQueue
            ' Periodic events and ignored events never hold up completion.
            If e.Completed = False And e.IsPeriodic = False And e.IgnoredBySimulation = False Then Return False
        Next

        Return True
    End Function


    ''' <summary>
    ''' Pauses the game time
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub PauseGame()
        InterfaceManager.PauseGame()
    End Sub

    ''' <summary>
    ''' Returns the reference string to a token specified by the data type it requests.
    ''' </summary>
    ''' <param name="gEvent"></param>
    ''' <param name="callingToken"></param>
    ''' <param name="instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetReferenceTokenForToken(gEvent As EventsManager.GameEvent, callingToken As EventsManager.TokenTypes, instance As Integer) As String
        ' Iterate through the template & find the first [$<token>$] in accordance to the supplied instance.
        Dim templateText As String = gEvent.TemplateText
        Dim tokenInstance As Integer = 0

        ' Iterate through the text, split each token out.
        Dim pattern As Regex = New Regex("(\[\$.*?\$\])")
        ' The pattern matches lazily, so "[$A$][$B$]" gives two matches.
        Dim matchList As MatchCollection = pattern.Matches(templateText)

        Dim intNewIndex As Integer
        Dim x As Integer
        For x = 0 To matchList.Count - 1
            If matchList(x).Value = Token(callingToken) Then
                ' instance is zero-based; 0 means the first occurrence of the calling token.
                If tokenInstance = instance Then
                    Exit For
                Else
                    tokenInstance += 1
                End If
            End If
        Next
        ' If that occurrence is not found, x ends at matchList.Count and the search starts from
        ' the last token.
        intNewIndex = x

        ' With the new start index found, iterate in descending order to find the previous data insert.
        Dim strToken As String = ""
        Dim f As Integer
        GetReferenceTokenForToken = ""
        ' Walks back to the nearest earlier token that has event data. For "[$EagerSurvivors$]
        ' [$HasHave$]", HasHave with instance 0 returns "5" when EagerSurvivors data exists.
        For f = intNewIndex - 1 To 0 Step -1
            strToken = matchList(f).Value.Replace("[$", "").Replace("$]", "")
            strToken = ToInternalToken(strToken)
            If gEvent.ExistsEventData(strToken) Then
                Exit For
            End If
        Next
        ' If no earlier token has data, the result is the converted first token of the template.
        ' If the calling token comes first, the result is "".
        GetReferenceTokenForToken = strToken
    End Function


    ' Checks if any other event is triggered at the same time
    Private Shared Function _checkSimultaneousEvents(ByVal dt As Date, ByVal zEvent As Object) As Object
        ' Check if any other events are pending in the past which this event can be merged into
        For Each e As GameEvent In EventQueue
            If e.TriggerDateTime = dt And e Is zEvent = False Then Return True
        Next

        Return False
    End Function

    Private Shared Function EventsSimultaneous(ByVal gEvent As GameEvent) As Boolean
        EventsSimultaneous = _checkSimultaneousEvents(gEvent.TriggerDateTime, gEvent)
    End Function


    ' Creates a control for handling events in the queue
    Public Shared Function CreateEventControl(ByVal gEvent As GameEvent) As List(Of Object)
        Return Nothing
    End Function

    Private Shared Function GetExistingEventFromEventQueue(eventType As GameEventTypes) As GameEvent
        ' Iterate through the event queue, return the event if it matches the parameter flag
        For Each gEvent As GameEvent In EventQueue
            ' EventType is a String compared with a number, so VB converts it to Double. A
            ' non-numeric type name throws InvalidCastException.
            If gEvent.EventType = CInt(eventType) Then Return gEvent
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Specifies the event type, parameters and returns
    ''' </summary>
    ''' <param name="EventType">Specifies the type of event</param>
    ''' <param name="parameters">Specifies the parameters to use for event initialisation</param>
    ''' <param name="IsPeriodic">Specifies if the event is periodic</param>
    ''' <returns>Returns a reference to the created event</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateGameEvent(EventType As String, parameters As Dictionary(Of TokenTypes, Object), Optional ByVal IsPeriodic As Boolean = False) As EventsManager.GameEvent
        ' The resultant event
        Dim result As New GameEvent
        result.EventType = EventType
        CreateGameEvent = result

        ' If no parser has been specified, grab one
        If result.EventParser Is Nothing Then
            ' Delegates are looked up by the exact EventType string, so name or number must match
            ' the form they were registered under.
            If EventParsers.ContainsKey(EventType) Then result.EventParser = EventParsers(EventType)
        End If

        ' If no trigger has been specified, grab one
        If result.EventTrigger Is Nothing Then
            If EventTriggers.ContainsKey(EventType) Then result.EventTrigger = EventTriggers(EventType)
        End If

        ' If no resolver has been specified, grab one
        If result.EventResolver Is Nothing Then
            If EventResolvers.ContainsKey(EventType) Then result.EventResolver = EventResolvers(EventType)
        End If

        ' If no finaliser has been specified, grab one
        If result.EventFinaliser Is Nothing Then
            If EventFinalisers.ContainsKey(EventType) Then result.EventFinaliser = EventFinalisers(EventType)
        End If

        If IsPeriodic Then
            ' Periodic events go straight into EventQueue. Others wait in PendingEvents until
            ' StartSimulation finalises and moves them.
            EventQueue.Add(result)
        Else
            PendingEvents.Add(result)
        End If

        ' Define the parameters for the event
        If parameters Is Nothing = False Then
            For Each kvp In parameters
                ' Keys are stored as enum numbers, and each replaces any earlier value.
                result.EventDataAdd(kvp.Key, kvp.Value)
            Next
        End If
    End Function

    Public Shared Function CreateGameEvent(EventType As EventsManager.GameEventTypes, parameters As Dictionary(Of TokenTypes, Object), Optional ByVal IsPeriodic As Boolean = False) As EventsManager.GameEvent
        ' Passes the number as a string, "4" for TaskList.
        Return CreateGameEvent(CInt(EventType).ToString, parameters, IsPeriodic)
    End Function

    ''' <summary>
    ''' Adds the event to the event queue
    ''' </summary>
    ''' <param name="gEvent">Specifies the event to add to the event queue</param>
    ''' <remarks></remarks>
    Public Shared Sub GameEventAddToQueue(ByVal gEvent As GameEvent)
        EventQueue.Add(gEvent)
    End Sub

    Private Shared Function GetAddLinkCount(ByVal gEvent As GameEvent) As Integer
        ' Keeps a cumulative total of add links in this method
        Dim result As Integer = 0

        ' Resources
        If gEvent.TemplateText.Contains(Token(TokenTypes.AddResource)) Then result += 1

        ' Talk to a survivor
        If gEvent.TemplateText.Contains(Token(TokenTypes.AddSurvivor)) Then result += 1

        ' Return the cumulative result
        Return result
    End Function

    ' Generates a unique series of characters
    Public Shared Function GenerateUniqueTokenSignature(ByVal length As Integer) As String
        Dim result As New System.Text.StringBuilder
        For i = 1 To length
            ' Characters start at code 129, outside 7-bit ASCII, so a placeholder cannot match
            ' ASCII template text. Signatures are not checked against earlier ones, and a repeat
            ' would make TokenInfo.Add throw ArgumentException.
            result.Append(Chr(Core.RND.Next(129, 255)))
        Next

        Return result.ToString
    End Function

    ' Creates a link for a particular event & token combination
    Public Shared Function CreateLink(ByVal gEvent As GameEvent, ByVal tokentype As TokenTypes, ByVal replaceString As String, Optional ByVal IsOption As Boolean = False) As LinkLabel.Link
        Return CreateLink(gEvent, CType(tokentype, TokenTypes).ToString, replaceString, IsOption)
    End Function

    Public Shared Function CreateLink(ByVal gEvent As GameEvent, ByVal tokentype As String, ByVal replaceString As String, Optional ByVal IsOption As Boolean = False) As LinkLabel.Link

        Dim vStart As Integer = 0 'used to find the start of a token in the event text for adding the text.
        Dim vEnd As Integer = 0
        ' Option strings carry their brackets. "[Cancel]" (8 characters) gives a link starting one
        ' past the token's position and 6 characters long.
        If IsOption = True Then
            ' Options are wrapped in brackets, so compensate for them in the link
            vStart = 1
            vEnd = 2
        End If

        ' Define a link for the item
        CreateLink = New LinkLabel.Link
        Dim result As String

        If IsNumeric(tokentype) Then
            Dim t As TokenTypes = Convert.ToInt32(tokentype)
            result = Token(t)
        Else
            result = Token(tokentype)
        End If


        ' Uses the first occurrence of the token in the current text, so callers must build the
        ' link before replacing the token. If the token is absent, IndexOf returns -1.
        CreateLink.Start = gEvent.Text.IndexOf(result) + vStart
        CreateLink.Length = replaceString.Length - vEnd
        ' Name keeps the token as passed, name or number, and is the key TokenLinkParsers is
        ' searched with.
        CreateLink.Name = tokentype
        CreateLink.Description = replaceString

        If TokenLinkParsers.ContainsKey(tokentype) Then
            ' Only tokens with a registered link parser get LinkData.
            CreateLink.LinkData = TokenLinkParsers(tokentype)

        End If
    End Function

    ''' <summary>
    ''' Does all the string to link object conversion based on the supplied token and linkdata type.
    ''' </summary>
    ''' <param name="tokentype"></param>
    ''' <param name="gEvent"></param>
    ''' <remarks></remarks>
    Public Shared Sub GenerateSurvivorStringFromToken(ByVal tokentype As TokenTypes, ByRef gEvent As GameEvent, Optional ByVal DoNotLink As Boolean = False)
        Dim sb As New System.Text.StringBuilder
        Dim coll As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(tokentype)
        ' Absent data is treated as an empty list and written as "no one".
        If coll Is Nothing Then coll = New List(Of SurvivorManager.Survivor)

        If coll.Count = 0 Then
            sb.Append("no one")
        Else
            For Each s In coll
                Dim item As String = s.Name
                Dim lnk As LinkLabel.Link = Nothing
                Dim uniqueTokenSig As String = ""

                ' Only generate the link if we can
                If DoNotLink = True Then
                    uniqueTokenSig = item
                Else
                    ' Every link starts at the token's position, because the token is replaced
                    ' only after the loop.
                    lnk = CreateLink(gEvent, tokentype, item, False)
                    uniqueTokenSig = GenerateUniqueTokenSignature(item.Length)
                End If

                ' Append the unique signature to be replaced later on
                sb.Append(uniqueTokenSig)

                ' Joins as "A, B and C"; two names give "A and B". Positions come from IndexOf,
                ' the survivor's first index in the list.
                If coll.IndexOf(s) <> coll.Count - 1 Then
                    If coll.IndexOf(s) = coll.Count - 2 Then
                        sb.Append(" and ")
                    Else
                        sb.Append(", ")
                    End If
                End If

                If DoNotLink = False Then
                    lnk.Tag = s
                    ' Register the link
                    gEvent.TokenInfo.Add(uniqueTokenSig, lnk)
                End If

            Next
        End If

        ' Every occurrence of the token gets the same joined text.
        gEvent.Text = gEvent.Text.Replace(Token(tokentype), sb.ToString)
    End Sub

    ''' <summary>
    ''' Parses the pending task list, if any
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ParsePendingTaskList()
        Dim gEvent As GameEvent = GetPendingTaskList(False)

        ' Parse the task list if one exists
        If gEvent Is Nothing = False Then gEvent.ParseEvent()
    End Sub

    ''' <summary>
    ''' Removes survivors from assigned lists and reparses the parent task lists to update survivor references
    ''' </summary>
    ''' <param name="survivor">Specifies the survivor to remove</param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveSurvivorFromAssignedLists(ByVal survivor As SurvivorManager.Survivor)
        ' Check all pending task lists for the presence of the survivors name
        For Each gEvent As GameEvent In PendingEvents
            ' Check the assigned survivors to see if the survivor is still present
            Dim AssignedSurvivors As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(TokenTypes.AssignedSurvivors)

            ' Process off the assigned survivors data if it exists
            If AssignedSurvivors Is Nothing = False Then

                ' Remove the survivor from the list
                If AssignedSurvivors.Contains(survivor) Then
                    ' Only events that actually held the survivor are re-parsed.
                    AssignedSurvivors.Remove(survivor)
                    gEvent.ParseEvent()

                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the pending task list, if any exists
    ''' </summary>
    ''' <param name="CreateIfNoneExists">Specifies if a new instance of the pending task list should be created if one doesn't exist</param>
    ''' <returns>A game event representing the task list, or Nothing.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPendingTaskList(ByVal CreateIfNoneExists As Boolean) As GameEvent
        For Each c In PendingEvents
            ' 4 is GameEventTypes.TaskList. The String EventType is converted to a number for the
            ' comparison, so a pending event with a non-numeric type name makes this throw
            ' InvalidCastException.
            If c.EventType = 4 Then
                Return c
            End If
        Next

        ' Optionally, create a pending task list event if one doesn't exist
        If CreateIfNoneExists Then
            Dim result As New GameEvent
            ' Stored as "4", the same form CreateGameEvent uses for enum types.
            result.EventType = 4
            PendingEvents.Add(result)

            Return result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the active task list, if any exists
    ''' </summary>
    ''' <returns>A reference to the active task list if one exists, or Nothing.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetActiveTaskList() As GameEvent
        For Each c In EventQueue
            ' Same numeric comparison as GetPendingTaskList, applied to EventQueue.
            If c.EventType = 4 Then
                Return c
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the possible survivors able to carry out the event
    ''' </summary>
    ''' <param name="gEvent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPossibleSurvivorsForEvent(ByVal gEvent As GameEvent) As List(Of SurvivorManager.Survivor)
        Dim result As New List(Of SurvivorManager.Survivor)

        ' Gets each survivor involved
        Dim e As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(TokenTypes.EagerSurvivors)
        Dim o As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(TokenTypes.ApatheticSurvivors)
        Dim w As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(TokenTypes.WorkingSurvivors)
        Dim a As List(Of SurvivorManager.Survivor) = gEvent.GetEventData(TokenTypes.AssignedSurvivors)

        ' Add each survivor to the master list
        If e Is Nothing = False Then result.AddRange(e)
        If o Is Nothing = False Then result.AddRange(o)
        If w Is Nothing = False Then result.AddRange(w)

        ' Remove assigned survivors if necessary
        If a Is Nothing = False And result Is Nothing = False Then
            ' A survivor present in two of the lists appears twice, and List.Remove drops only one
            ' copy.
            For Each s In a
                result.Remove(s)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Marks the active task list as completed
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub TaskListCompleted()
        Dim gEvent As GameEvent = GetActiveTaskList()
        ' Needs an active task list; with none, this throws NullReferenceException.
        gEvent.MarkAsCompleted()

    End Sub

    ' Clears the current game setup
    Public Shared Sub ClearGame()
        ' The scripts' trackers count the game put away, and are saved with it.
        For Each trackers In {ExternalEventTrackers, ExternalTaskTrackers, ExternalDilemmaTrackers}
            If trackers IsNot Nothing Then trackers.Clear()
        Next
        ' Reinitialise dilemmas
        For Each d As Dilemma In DilemmaDatabase.Values
            ' Re-runs every dilemma's initialiser.
            d.Initialise()
        Next
        ' Reinitialise periodic events, whose initialisers set their globals
        For Each p As PeriodicGameEvent In PeriodicEventDatabase.Values
            p.Initialise()
        Next


    End Sub

    ''' <summary>
    ''' Preloads external libraries for access to tasks, items & injuries
    ''' </summary>
    ''' <returns>Returns a dictionary collection of pre-compiled tasks from external libraries</returns>
    ''' <remarks></remarks>
    Public Shared Function PreloadExternalAssemblies() As Dictionary(Of String, TaskManager.Task)
        ' A separate domain, unloaded at the end of the method.
        Dim newDomain As AppDomain = AppDomain.CreateDomain("LoadingDomain")
        Dim taskList As New Dictionary(Of String, TaskManager.Task)


        ' Now load any other external libraries from the runtime directory

        Dim externalLibraries As New List(Of String)
        ' Only the program folder is scanned here, not the Mods folder.
        externalLibraries.AddRange(Directory.GetFiles(Application.StartupPath, "*.dll"))
        externalLibraries = externalLibraries.ConvertAll(Function(f) f.Replace(Path.DirectorySeparatorChar, "\"c))

        For Each file In externalLibraries
            ' Skip the libraries that are not game scripts
            If file.ToLower.EndsWith("\slimdx.dll") = True Or _
                file.ToLower.EndsWith("\extensions.dll") = True Then
                Continue For
            End If

            ' Validate the DLL file before loading it
            Dim validDll As Boolean = True
            Try
                Reflection.AssemblyName.GetAssemblyName(file)
            Catch ex As Exception
                validDll = False
            End Try

            ' Only bother with DLL files!
            If validDll = True Then
                Try
                    Dim assembly As Reflection.Assembly
                    Dim name As New Reflection.AssemblyName
                    name.CodeBase = file
                    assembly = newDomain.Load(name)
                    Dim uniqueName = Regex.Split(assembly.FullName, ",")(0)

                    ' Now loop through each type
                    For Each typ In assembly.GetTypes

                        ' In the preloader we just load any tasks, items and injuries

                        If typ.Name.StartsWith("EventScript_Task") Or _
                        typ.Name.StartsWith("ZafehouseScript_Task") Then

                            ' Grab the method info for the initialiser
                            Try
                                Dim parts As String() = typ.Name.Split("_"c)
                                ' Task types are named EventScript_Task_<name> or
                                ' ZafehouseScript_Task_<name>; part 2 is the name.
                                Dim taskName As String = parts(2)

                                ' The lookup repeats once per method of the type. The second Add
                                ' of the same name throws, and the inner Try ends the loop,
                                ' keeping the first entry. A name repeated across types is dropped
                                ' the same way.
                                For Each meth As MethodInfo In typ.GetMethods
                                    ' Look for the initialisation routine
                                    Dim taskInit As MethodInfo = typ.GetMethod("Task_" & taskName & "_Initialise")
                                    If taskInit IsNot Nothing Then
                                        Dim pInit As TaskManager.Task.ConfigureTask = [Delegate].CreateDelegate(GetType(TaskManager.Task.ConfigureTask), taskInit)

                                        ' Get the initial values back
                                        Dim vars As New Dictionary(Of String, Object)
                                        Dim tempTask As New TaskManager.Task

                                        ' The ByRef properties copy back, as in
                                        ' LoadExternalLibrary.
                                        pInit.Invoke(tempTask.TickInterval, tempTask.PersonalityRequirements, tempTask.StatisticsRequirements, tempTask.IsIdleTask, vars)

                                        ' Load the variables collection
                                        For Each k In vars.Keys
                                            Dim v = tempTask.GetType.GetProperty(k)
                                            If v IsNot Nothing AndAlso v.CanWrite Then
                                                v.SetValue(tempTask, vars(k), Nothing)
                                            End If
                                        Next

                                        ' Idle tasks are left out.
                                        If tempTask.IsIdleTask = False Then
                                            taskList.Add(taskName, tempTask)
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                            End Try

                        Else

                            ' Determine what type of object is being loaded
                            If typ.Name.StartsWith("ZafehouseScript_Item") Then


                                For Each meth In typ.GetMethods()
                                    If meth.Name = "AddItemsToGame" Then
                                        ' Grab the items
                                        Dim iMethod As MethodInfo = typ.GetMethod("AddItemsToGame")
                                        Dim iCollection As New ItemManager.ItemCollection
                                        Dim iArgs(0) As Object
                                        iArgs(0) = iCollection
                                        iMethod.Invoke(Nothing, iArgs)

                                        For Each i In iCollection
                                            ' Only item names from Scripts.dll are recorded here.
                                            If uniqueName = "Scripts" Then
                                                ItemManager.ItemNames.Add(i.Name.ToLower)
                                                ItemManager.ItemPluralNames.Add(i.PluralName.ToLower)
                                                ' Configure the item's ratings based on the lists that have just been set up
                                                ItemManager.ProcessItemRatings(i, True)

                                            End If
                                        Next
                                    End If
                                Next

                            ElseIf typ.Name.StartsWith("ZafehouseScript_Injury") Then

                                For Each meth In typ.GetMethods
                                    ' Add the injuries in and overwrite existing mods by checking for pre-existing data

                                    Dim addReactionMeth As MethodInfo = typ.GetMethod("AddInjuriesToGame")
                                    Dim addReactionCollection As New List(Of SurvivorManager.Injury)
                                    Dim addReactionArguments(0) As Object
                                    addReactionArguments(0) = addReactionCollection
                                    ' Runs once per public method of the type. Remove-then-add
                                    ' keeps one entry per injury name, logging a duplicate warning
                                    ' from the second pass on. A type without AddInjuriesToGame
                                    ' throws here, and the library is reported as failed.
                                    addReactionMeth.Invoke(Nothing, addReactionArguments)

                                    ' Remove any conflicting injuries
                                    For Each r In addReactionCollection
                                        If SurvivorManager.InjuryDatabase.ContainsKey(r.Name) Then
                                            SurvivorManager.InjuryDatabase.Remove(r.Name)
                                            DebugManager.Log.Write("Warning: Duplicate injury found for """ & r.Name.ToUpper & """, overwriting", False)
                                        End If
                                        SurvivorManager.InjuryDatabase.Add(r.Name, r)
                                        DebugManager.Log.Write("Injury """ & r.Name.ToUpper & """ loaded successfully.", False)
                                    Next
                                Next

                            End If
                        End If
                    Next
                Catch ex As Exception When Not DebugManager.InternalDebugOptions.UseVisualStudioDebugging
                    MessageBox.Show("An error occurred loading external library '" & file & "'. This may result in unstable or inconsistent game behaviour." & Environment.NewLine & Environment.NewLine &
                                    "While the game will continue loading, it is highly recommended you remove this library from your game path and restart the game.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    DebugManager.Log.Write(ex.Message, False)
                End Try
            End If
        Next

        ' Remove the loading domain
        AppDomain.Unload(newDomain)
        GC.Collect()

        Return taskList
    End Function

#End Region

#Region "Channel Operations"

    Private Shared Sub DisplayUnresolvedEvents()
        If UnresolvedEvents.Count > 0 Then
            ' Resolve the latest event
            Dim gEvent As GameEvent = UnresolvedEvents(UnresolvedEvents.Count - 1)
            ' The newest event is resolved first, then the rest in list order.
            UnresolvedEvents.Remove(gEvent)

            gEvent.Resolve()

            ' Resolve the other events as necessary
            For Each g As GameEvent In UnresolvedEvents
                g.Resolve()
            Next

            UnresolvedEvents.Clear()

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Initialises the core parts of the game prior to running the first events
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Initialise()
        ' Only initialise the game once!
        If _initialised = False Then
            ' Set before compiling, so a failure during compilation is not retried by a later
            ' call.
            _initialised = True
            CompileEventScriptsAndConfigurePeriodicEvents()
        End If
    End Sub

    ''' <summary>
    ''' Plays out the initial events for the first turn (if any)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub DoFirstEvents()

        ' Initialise the items for each game mode
        For Each gamemode As GameManager.GameModes In [Enum].GetValues(GetType(GameManager.GameModes))
            ' Add throws if a mode already has an entry, so this must run only while the
            ' dictionary holds none.
            ItemManager.GameModeStartingItems.Add(gamemode, New ItemManager.ItemCollection)
        Next

        ' Run any game start routines
        For Each g In GameStartRoutines
            ' Start routines run before the starting items are applied, so they can add to them.
            g.Invoke()
        Next

        ' Apply the starting items
        If ItemManager.GameModeStartingItems.ContainsKey(GameManager.CurrentGameMode) Then
            For Each i In ItemManager.GameModeStartingItems(GameManager.CurrentGameMode)
                GameState.Locations.StartingLocation.AddItem(i)
            Next
            ' Cleared once applied, so the items go into the starting location only once.
            ItemManager.GameModeStartingItems(GameManager.CurrentGameMode).Clear()
        End If

        ' Initiate the save game diary entry in the first turn
        DiaryManager.DoDiaryUpdate()
    End Sub

#End Region
#End Region

End Class
