Public Class TaskManager
    ''' <summary>
    ''' Tasks are purely virtual constructs that are monitored and activated by the TaskManager based on the needs of the moment.
    ''' They are almost always attached to Locations and are expected to reflect as much as possible, its current activities and state.
    ''' </summary>
    ''' <remarks></remarks>
    <Core.GameObject()> Public Class Task

#Region "Task Management"

        ''' <summary>
        ''' Creates a new task with the given parameters.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub

        Public Sub New(ByVal Name As String, ByVal Source As String, ByVal Status As StatusDelegate,
                       ByVal Conditions As ConditionsDelegate,
                       ByVal OnTurn As OnTurnTickDelegate, ByVal OnSimTick As OnSimulationTickDelegate, ByVal OnFirstRun As OnFirstRunDelegate)
            _taskName = Name
            _statusDelegate = Status
            _conditionsDelegate = Conditions
            _onTurnTickDelegate = OnTurn
            _onSimulationTickDelegate = OnSimTick
            _onFirstRun = OnFirstRun
            _fromAssembly = Source
        End Sub

        ''' <summary>
        ''' Creates a new task with the given parameters.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal Name As String, ByVal Source As String, ByVal Status As StatusDelegate,
                       ByVal Conditions As ConditionsDelegate,
                       ByVal OnTurn As OnTurnTickDelegate, ByVal OnSimTick As OnSimulationTickDelegate)
            _taskName = Name
            _statusDelegate = Status
            _conditionsDelegate = Conditions
            _onTurnTickDelegate = OnTurn
            _onSimulationTickDelegate = OnSimTick
            _fromAssembly = Source
        End Sub

        ''' <summary>
        ''' Returns the location object this task is attached to.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Location As LocationManager.Location
            Get
                Return _sourceLocation
            End Get
            Set(ByVal value As LocationManager.Location)
                _sourceLocation = value
            End Set
        End Property
        Private _sourceLocation As LocationManager.Location

        ''' <summary>
        ''' Creates a duplicate of this task.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Clone() As Task
            ' Builds a new task from this one. The personality, statistics and Knowledge get new
            ' objects, so edits to the copy do not reach the template. Custom values and dynamic
            ' variable objects are copied by reference.
            Dim newTask As Task = Nothing
            If _onFirstRun Is Nothing Then
                newTask = New Task(_taskName, _fromAssembly, _statusDelegate, _conditionsDelegate, _onTurnTickDelegate, _onSimulationTickDelegate)
            Else
                newTask = New Task(_taskName, _fromAssembly, _statusDelegate, _conditionsDelegate, _onTurnTickDelegate, _onSimulationTickDelegate, _onFirstRun)
            End If

            ' Copies only the entries; the values themselves are shared with the source task.
            For Each kh As KeyValuePair(Of String, Object) In _customValues
                newTask.CustomValues.Add(kh.Key, kh.Value)
            Next

            ' Walks the handler tags and reads all four dictionaries by each tag. Every handler
            ' tag must also have a variable, a populator and an object, or a KeyNotFoundException
            ' is thrown. Variables with no handler are not copied.
            For Each s As String In _dynamicOptionHandlers.Keys
                newTask.AddDynamicVariable(s, _dynamicVariables(s))
                newTask.AddDynamicVariableHandler(s, _dynamicOptionHandlers(s))
                newTask.AddDynamicVariablePopulator(s, _dynamicOptionPopulators(s))
                newTask.AddDynamicVariableObject(s, _dynamicVariableObjects(s))
            Next

            newTask.Category = _category
            newTask.TickState = _tickState

            newTask.Location = _sourceLocation

            newTask.PersonalityRequirements = New SurvivorManager.SurvivorPersonality(_personality.Realistic, _personality.Investigative, _personality.Artistic, _personality.Social, _personality.Enterprising, _personality.Conventional)
            ' Copies only the base value of each stat and passes Nothing as the last argument.
            newTask.StatisticsRequirements = New SurvivorManager.Survivor.SurvivorStatistics(_stats.Vigour.BaseValue, _stats.Acumen.BaseValue, _stats.Wits.BaseValue, _stats.Grit.BaseValue, CType(Nothing, SurvivorManager.Survivor))

            newTask.TickInterval = _tickInterval
            newTask.IsIdleTask = _idleTask
            ' Setting Description runs the status delegate on the new task immediately. The fields
            ' set above are already in place, but Gerund, the flags, ConditionsText and Knowledge
            ' below still hold their defaults at that moment. The clone's template is this task's
            ' formatted output.
            newTask.Description = _description

            newTask.Gerund = _gerund
            newTask.AssignAllOnly = _assignAllOnly

            newTask.IsRestTask = _isRestTask
            newTask.IsCorpseCleanupTask = IsCorpseCleanupTask
            newTask.ConditionsText = ConditionsText
            newTask.AlwaysCheckConditions = AlwaysCheckConditions
            newTask.AllowRestingSurvivors = AllowRestingSurvivors

            newTask.Knowledge = New Dictionary(Of String, Single)(Knowledge)

            ' Finalising has to come last, because the AddDynamicVariable methods used above
            ' ignore calls on a finalised task.
            newTask.FinaliseTaskLoad()

            ' ExertionLevel, ValidGameModes, TaskOrder, LinkedGameEvent, assigned survivors and
            ' the spawn-event delegate are not copied, so the clone has their defaults.
            Return newTask
        End Function

        ''' <summary>
        ''' Assembly files cannot be directly changed. To remedy this, we define a task in an assembly and allow the user to create custom instances.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub FinaliseTaskLoad()
            ' After this call the four AddDynamicVariable methods no longer change the task.
            ' SetDynamicVariable and SetDynamicVariableObject still replace values.
            _finalised = True
        End Sub

#End Region

#Region "Runtime: Tasks should be operated in the ticks of their parent location"

        ''' <summary>
        ''' When the turn of the parent location is triggered, the TurnTick method of this task should be called.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub DoTurnTick()
            If _onTurnTickDelegate IsNot Nothing Then
                _onTurnTickDelegate(Me)
            End If
        End Sub

        ''' <summary>
        ''' When the turn is being simulated (but someone is present in the parent location), the SimulationTick method of this task should be called instead.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function DoSimulationTick()
            ' With no simulation delegate the tick reports False.
            If _onSimulationTickDelegate IsNot Nothing Then
                Return _onSimulationTickDelegate(Me)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' This should be called when the event is spawned, for any initialisation.
        ''' </summary>
        ''' <remarks></remarks>
        Public Delegate Sub OnFirstRunDelegate(ByRef _t As TaskManager.Task)
        Private _onFirstRun As OnFirstRunDelegate
        Private _firstRunDone As Boolean = False
        Public Sub ResetOnFirstRun()
            _firstRunDone = False
        End Sub

        ''' <summary>
        ''' When a tasklist is assigned to an event, tasks will do one of three things - wait for their parent event to tick them, wait for a survivor or move to the next task. This is the delegate used to handle the wait-for-survivor option.
        ''' </summary>
        ''' <param name="_t"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function ConditionsDelegate(ByRef _t As Task) As Boolean
        Private _conditionsDelegate As ConditionsDelegate

        ''' <summary>
        ''' Returns true if the conditions delegate of this task reports that work can commence.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ConditionsMet() As Boolean
            ' With no conditions delegate the task never reports that work can start.
            If _conditionsDelegate IsNot Nothing Then
                Return _conditionsDelegate(Me)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Sets the tick counter back to zero
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ResetInternalTicks()
            _internalTicks = 0
        End Sub

        ''' <summary>
        ''' Use this to specify how often the event should tick. This can be set to anything but defaults to 1.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TickInterval() As Integer
            Get
                Return _tickInterval
            End Get
            Set(ByVal value As Integer)
                _tickInterval = value
                HelperFunctions.Clamp(_tickInterval, 60, 1)
            End Set
        End Property
        Private _tickInterval As Integer = 1

        ''' <summary>
        ''' Ticktime is how long the event will wait (in turns) before ticking again. You can change this for various events. Event is triggered when time reaches 0.
        ''' </summary>
        ''' <remarks></remarks>
        Private _internalTicks As Integer = 0

        Private _tickState As Boolean
        Public Property TickState() As Boolean
            Get
                Return _tickState
            End Get
            Set(ByVal value As Boolean)
                _tickState = value
            End Set
        End Property

        ''' <summary>
        ''' When called, will tell the calling task if the event should tick - and if an event tick is triggered, the internal count is reset to the TickInterval.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Tick(Optional ByVal ticks As Integer = 1) As Boolean
            ' The first-run delegate fires once, on the first Tick call, before any counting and
            ' whether or not that tick fires. ResetOnFirstRun arms it again.
            If _onFirstRun IsNot Nothing And _firstRunDone = False Then
                _firstRunDone = True
                _onFirstRun(Me)
            End If

            _internalTicks += ticks
            ' Only one interval is removed, so any excess carries over. With an interval of 3,
            ' Tick(5) fires and leaves 2; with an interval of 2, Tick(5) fires and leaves 3, so
            ' the next call fires as well.
            If _internalTicks >= TickInterval Then
                _internalTicks -= TickInterval
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns true if One-Time setup stuff has been performed successfully for this task.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Initialised() As Boolean
            Get
                Return _initialised
            End Get
            Set(ByVal value As Boolean)
                _initialised = value
            End Set
        End Property
        Private _initialised As Boolean = False

#End Region

#Region "Definitions: Customise the task for your needs."

        ''' <summary>
        ''' A token-based description template of the "status" of the task. See StatusDelegate for details.
        ''' </summary>
        ''' <remarks></remarks>
        Private _description As String = ""

        ''' <summary>
        ''' You can use this to put in various indicators for what should occur in the task. Replace names with tokens and assign a delegate that formats it nicely.
        ''' </summary>
        Public Delegate Function StatusDelegate(ByRef _t As Task) As String
        Private _statusDelegate As StatusDelegate

        ''' <summary>
        ''' The output description of formatted tokens. If there are some tokens in the output parts, warnings will be reported by the error manager.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Description() As String
            Get
                ' Regenerates only while the text is empty. A status delegate that returns an
                ' empty string is called again on every read, and otherwise later state changes
                ' show only after Description is set or ProcessDescriptionTokens is called.
                If _description.Length = 0 Then
                    ProcessDescriptionTokens()
                End If
                Return _description
            End Get
            Set(ByVal value As String)
                _descriptionTemplate = value
                ProcessDescriptionTokens()
            End Set
        End Property
        Private _descriptionTemplate As String

        ''' <summary>
        ''' Just a string containing a text representation of what conditions are needed for work to commence.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConditionsText As String = ""

        ''' <summary>
        ''' Calls the status delegate function attached to this task, sets and expands the TaskString variable, and fills global constant values wherever possible.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ProcessDescriptionTokens()
            If _statusDelegate IsNot Nothing Then
                _description = _statusDelegate(Me)
            Else
                ' Without a delegate this marker text is non-empty, so the getter does not retry.
                _description = "%%INVALID STATUS DELEGATE%%"
            End If
        End Sub

        ''' <summary>
        ''' This is a class that all default tasklist-based dynamic objects inherit from.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class DefaultDynamicObjects
            ''' <summary>
            ''' When used as a dynamic variable, any tokens of this type will be replaced with the pointer to the location of the task when processing dynamic variables.
            ''' </summary>
            ''' <remarks></remarks>
            Public Class TaskLocation
            End Class
        End Class

        ''' <summary>
        ''' Processes any default variables (such as the location) and updates their pointers to the appropriate object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ProcessDefaultDynamicVariables()
            ' Iterates over a copy of the keys, because assigning through the indexer while
            ' enumerating Keys throws InvalidOperationException.
            For Each s As String In New List(Of String)(_dynamicVariableObjects.Keys)
                If TypeOf _dynamicVariableObjects(s) Is DefaultDynamicObjects.TaskLocation = True Then
                    ' The marker is replaced by the location object, so a later call finds no
                    ' marker and does not pick up a changed Location.
                    _dynamicVariableObjects(s) = Location
                End If
            Next
        End Sub

#Region "Task Conditions: General"

        ''' <summary>
        ''' The personality profile that the task suits.
        ''' </summary>
        Private _personality As New SurvivorManager.SurvivorPersonality(4, 4, 4, 4, 4, 4)

        ''' <summary>
        ''' The statistics a survivor needs to perform the task.
        ''' </summary>
        Private _stats As New SurvivorManager.Survivor.SurvivorStatistics(5, 5, 5, 5, CType(Nothing, SurvivorManager.Survivor))

        ''' <summary>
        ''' SUGGESTED PRACTICE: Default constants should be used to establish the "normal" conditions of the event. 
        ''' Conditions likely to modify the event should be assigned dynamic variables as necessary.
        ''' </summary>
        ''' <remarks></remarks>
        Public Delegate Sub ConfigureTask(ByRef tickInterval As Integer, ByRef personalityRequirements As SurvivorManager.SurvivorPersonality, ByRef statisticsRequirements As SurvivorManager.Survivor.SurvivorStatistics, ByRef isIdleTask As Boolean, ByRef extraParameters As Dictionary(Of String, Object))
        Public Property StatisticsRequirements() As SurvivorManager.Survivor.SurvivorStatistics
            Get
                Return _stats
            End Get
            Set(ByVal value As SurvivorManager.Survivor.SurvivorStatistics)
                _stats = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the assigned survivor's effectiveness percentage based off their statistics, mood and personality versus this task's requirements.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSurvivorEffectiveness() As Single
            Return 1.0F
        End Function

        ''' <summary>
        ''' Specifies the personality of the task and its impact in relation to a survivor's own personality.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PersonalityRequirements() As SurvivorManager.SurvivorPersonality
            Get
                Return _personality
            End Get
            Set(ByVal value As SurvivorManager.SurvivorPersonality)
                _personality = value
            End Set
        End Property

        ''' <summary>
        ''' Returns true if this task is merely an idle task and can be used to pick up leftovers
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsIdleTask As Boolean
            Get
                Return _idleTask
            End Get
            Set(ByVal value As Boolean)
                _idleTask = value
            End Set
        End Property
        Private _idleTask As Boolean = False

        ''' <summary>
        ''' Once the task is assigned to a location, the module name of its origin is assigned here.
        ''' </summary>
        ''' <remarks></remarks>
        Private _fromAssembly As String
        Public Function GetSourceModule() As String
            Return _fromAssembly
        End Function

        Private _finalised As Boolean = False '' Once set to true, tasks are set in stone and cannot be modified.
#End Region

#Region "Task Conditions: Dynamic Descriptions"

        ''' <summary>
        ''' A class that allows users to implement a generic means of checking values selected in a property grid.
        ''' </summary>
        ''' <remarks></remarks>
        Public Delegate Sub DynamicOption(ByRef _t As Task, ByRef data As Object, ByRef newValue As String)

        ''' <summary>
        ''' Returns the option handler associated with a particular tag.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDynamicOptionHandler(ByVal tag As String) As DynamicOption
            Return _dynamicOptionHandlers(tag)
        End Function

        ''' <summary>
        ''' Fills the options with specific values (in the form of "name", value) anytime the user requests a dynamic copy of the task.
        ''' </summary>
        ''' <param name="_t"></param>
        ''' <remarks></remarks>
        Public Delegate Sub DynamicOptionPopulator(ByRef _t As Task, ByRef options As Dictionary(Of String, Object))

        ''' <summary>
        ''' Returns the option handler associated with a particular tag.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDynamicOptionPopulator(ByVal tag As String) As DynamicOptionPopulator
            Return _dynamicOptionPopulators(tag)
        End Function

        ''' <summary>
        ''' Extended information can be stored in dynamic variables which can modify both the event description and the event itself.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DynamicVariables() As Dictionary(Of String, String)
            Get
                Return _dynamicVariables
            End Get
        End Property

        ''' <summary>
        ''' Extended information can be stored in dynamic variables objects which can modify both the event description and the event itself.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DynamicVariableObjects() As Dictionary(Of String, Object)
            Get
                Return _dynamicVariableObjects
            End Get
        End Property

        Private _dynamicOptionHandlers As New Dictionary(Of String, DynamicOption)
        Private _dynamicOptionPopulators As New Dictionary(Of String, DynamicOptionPopulator)

        Private _dynamicVariables As New Dictionary(Of String, String)
        Private _dynamicVariableObjects As New Dictionary(Of String, Object)

        ''' <summary>
        ''' Gets a dynamic variable from the task.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDynamicVariable(ByVal tag As String) As String
            ' Throws KeyNotFoundException for an unknown tag. GetDynamicOptionHandler and
            ' GetDynamicOptionPopulator behave the same way.
            Return _dynamicVariables(tag)
        End Function

        ''' <summary>
        ''' Gets a dynamic variable from the task.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDynamicVariableObject(Of T)(ByVal tag As String) As T
            ' The stored object is converted to T on return; an object that cannot convert throws.
            Return _dynamicVariableObjects(tag)
        End Function

        ''' <summary>
        ''' Sets the value of a dynamic variable.
        ''' </summary>
        ''' <param name="key"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub SetDynamicVariable(ByVal key As String, ByVal value As String)
            ' Adds the tag if it is missing, and works even after FinaliseTaskLoad.
            _dynamicVariables(key) = value
        End Sub

        ''' <summary>
        ''' Sets the value of a dynamic variable object.
        ''' </summary>
        ''' <param name="key"></param>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub SetDynamicVariableObject(ByVal key As String, ByVal value As Object)
            _dynamicVariableObjects(key) = value
        End Sub

        ''' <summary>
        ''' Limits the dynamic variable to a specific set of values.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <param name="defaultValue"></param>
        ''' <remarks></remarks>
        Public Sub AddDynamicVariable(ByVal tag As String, ByVal defaultValue As String)
            ' On a finalised task this returns without any log entry. The populator and handler
            ' versions write to the debug log instead.
            If _finalised = False Then
                If _dynamicVariables.ContainsKey(tag) = True Then
                    _dynamicVariables.Remove(tag)
                End If
                _dynamicVariables.Add(tag, defaultValue)
            End If
        End Sub

        ''' <summary>
        ''' Limits the dynamic variable to a specific set of values.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <remarks></remarks>
        Public Sub AddDynamicVariableObject(ByVal tag As String, ByVal defaultObject As Object)
            If _finalised = False Then
                If _dynamicVariableObjects.ContainsKey(tag) = True Then
                    _dynamicVariableObjects.Remove(tag)
                End If
                _dynamicVariableObjects.Add(tag, defaultObject)
            End If
        End Sub

        ''' <summary>
        ''' Adds a dynamic option populator to the task.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <param name="populator"></param>
        ''' <remarks></remarks>
        Public Sub AddDynamicVariablePopulator(ByVal tag As String, ByVal populator As DynamicOptionPopulator)
            If _finalised = False Then
                If _dynamicOptionPopulators.ContainsKey(tag) = True Then
                    _dynamicOptionPopulators.Remove(tag)
                End If
                _dynamicOptionPopulators.Add(tag, populator)
            Else
                DebugManager.Log.Write("Assert: Dynamic value populators cannot be added after they have been loaded.", False)
            End If
        End Sub

        ''' <summary>
        ''' Adds a dynamic option handler to the task.
        ''' </summary>
        ''' <param name="tag"></param>
        ''' <param name="dynOption"></param>
        ''' <remarks></remarks>
        Public Sub AddDynamicVariableHandler(ByVal tag As String, ByVal dynOption As DynamicOption)
            If _finalised = False Then
                If _dynamicOptionHandlers.ContainsKey(tag) = True Then
                    _dynamicOptionHandlers.Remove(tag)
                End If
                _dynamicOptionHandlers.Add(tag, dynOption)
            Else
                DebugManager.Log.Write("Assert: Dynamic value handlers cannot be added after they have been loaded.", False)
            End If
        End Sub

#End Region

#Region "User-Defined Custom Data"

        ''' <summary>
        ''' Called when the turn is being simulated.
        ''' </summary>
        ''' <param name="_t"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Delegate Function OnSimulationTickDelegate(ByRef _t As Task) As Boolean
        Private _onSimulationTickDelegate As OnSimulationTickDelegate

        ''' <summary>
        ''' Add custom values to the task (won't last very long).
        ''' </summary>
        ''' <remarks></remarks>
        Private _customValues As New Dictionary(Of String, Object)
        Public Property CustomValues() As Dictionary(Of String, Object)
            Get
                Return _customValues
            End Get
            Set(ByVal value As Dictionary(Of String, Object))
                _customValues = value
            End Set
        End Property

        Public Delegate Sub OnTurnTickDelegate(ByRef _t As Task)
        Private _onTurnTickDelegate As OnTurnTickDelegate

        Public Delegate Function SpawnEventDelegate(ByRef _t As Task) As EventsManager.GameEvent
        Private _spawnEventDelegate As SpawnEventDelegate

        ''' <summary>
        ''' Spawns an event from this task through its spawn event delegate.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SpawnEvent() As EventsManager.GameEvent
            Return _spawnEventDelegate(Me)
        End Function

#End Region

#End Region

#Region "TaskManager: A reference of tasks"

        Private _taskName As String

        ''' <summary>
        ''' Returns the tag name of the task.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return _taskName
            End Get
        End Property

        ''' <summary>
        ''' Hardcoded descriptions to call the tasks.
        ''' </summary>
        Private _gerund As String = ""
        ''' <summary>
        ''' Used by locations to set hardcoded descriptions of a task.
        ''' </summary>
        Public Property Gerund() As String
            Get
                Return _gerund
            End Get
            Set(ByVal value As String)
                _gerund = value
            End Set
        End Property

        Private _assignAllOnly As Boolean = False
        Public Property AssignAllOnly As Boolean
            Get
                Return _assignAllOnly
            End Get
            Set(ByVal value As Boolean)
                _assignAllOnly = value
            End Set
        End Property

        Private _isRestTask As Boolean = False
        Public Property IsRestTask As Boolean
            Get
                Return _isRestTask
            End Get
            Set(ByVal value As Boolean)
                _isRestTask = value
            End Set
        End Property

        Private _IsCorpseCleanupTask As Boolean = False
        Public Property IsCorpseCleanupTask As Boolean
            Get
                Return _IsCorpseCleanupTask
            End Get
            Set(value As Boolean)
                _IsCorpseCleanupTask = value
            End Set
        End Property

        ''' <summary>
        ''' If True, then the task conditions will be consistently checked for all survivors in the list instead of just being checked once at assignment.
        ''' 
        ''' </summary>
        Public Property AlwaysCheckConditions() As Boolean = False

        Private _exertionLevel As SurvivorManager.Survivor.ExertionLevels = SurvivorManager.Survivor.ExertionLevels.Tiny

        ''' <summary>
        ''' The exertion level of this task is generally if the task is performed in a group and/or if the task will cause a lot of wear and tear.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ExertionLevel As SurvivorManager.Survivor.ExertionLevels
            Get
                Return _exertionLevel
            End Get
            Set(ByVal value As SurvivorManager.Survivor.ExertionLevels)
                _exertionLevel = value
            End Set
        End Property

        ''' <summary>
        ''' If any valid gamemodes are specified, this task can only be done in those gamemodes.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ValidGameModes() As List(Of GameManager.GameModes) = New List(Of GameManager.GameModes)

        ''' <summary>
        ''' If set to true, this task allows assignment of more survivors from resting survivors. 
        ''' Idle tasks should always have this specified at true if they do not have a task-specific override.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property AllowRestingSurvivors() As Boolean = False

        ''' <summary>
        ''' If specified, tasks may require certain levels of knowledge based on survivor skill.
        ''' Task modules that accommodate such or specify requirements are also expected to define modifiers.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Knowledge() As Dictionary(Of String, Single) = New Dictionary(Of String, Single)

#End Region

#Region "TaskList Instance: Stores specific instances and handles linking of tasks"

        ''' <summary>
        ''' If the task is owned by a copy of an event, that event is stored here.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property LinkedGameEvent As Tortevik.EventsManager.GameEvent
            Get
                Return _linkedGameEvent
            End Get
            Set(ByVal value As Tortevik.EventsManager.GameEvent)
                _linkedGameEvent = value
            End Set
        End Property
        Private _linkedGameEvent As EventsManager.GameEvent

        Private _taskOrder As Integer

        ''' <summary>
        ''' Used when loading a tasklist into an event. Determines the order of assignment.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TaskOrder() As Integer
            Get
                Return _taskOrder
            End Get
            Set(ByVal value As Integer)
                _taskOrder = value
            End Set
        End Property

        Private _category As String
        Public Property Category() As String
            Get
                Return _category
            End Get
            Set(ByVal value As String)
                _category = value
            End Set
        End Property

        Private _assignedSurvivors As New SurvivorManager.SurvivorCollection(Me)

        ''' <summary>
        ''' Survivor IDs assigned to this task.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property AssignedSurvivors() As SurvivorManager.SurvivorCollection
            Get
                Return _assignedSurvivors
            End Get
            Set(ByVal value As SurvivorManager.SurvivorCollection)
                _assignedSurvivors = value
            End Set
        End Property

        Private _completed As Boolean = False

        ''' <summary>
        ''' Called to mark the task for removal. 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Complete()
            _completed = True
        End Sub

        ''' <summary>
        ''' Tasks can be marked as complete when they are no longer needed.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return _completed
            End Get
        End Property

#End Region

    End Class

    Private Shared _currentTaskList As EventsManager.GameEvent
    ''' <summary>
    ''' Tasklists are static collections of tasks acquired from the listed selection. SelectedTaskList holds the current selected tasklist.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property SelectedTaskList As EventsManager.GameEvent
        Get
            Return _currentTaskList
        End Get
        Set(ByVal value As EventsManager.GameEvent)
            _currentTaskList = value
        End Set
    End Property

    ''' <summary>
    ''' The catalogue of task templates, keyed by name. Code here looks up "IdleRest", "Spot",
    ''' "Patrol" and "Snipe" by those keys.
    ''' </summary>
    Private Shared _taskdatabase As New Dictionary(Of String, Task)
    Private Shared _currentTaskOrder As Integer = 1
    Private Shared _activeTasks As New List(Of Task)
    Private Shared _inactiveTasks As New List(Of Task)
    Private Shared _previousActiveTasks As New List(Of Task)

    ''' <summary>
    ''' Tasklists are static collections of tasks acquired from the listed selection.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property TaskDatabase() As Dictionary(Of String, Task)
        Get
            Return _taskdatabase
        End Get
        Set(ByVal value As Dictionary(Of String, Task))
            _taskdatabase = value
        End Set
    End Property

    Public Shared Property CurrentTaskOrder() As Integer
        Get
            Return _currentTaskOrder
        End Get
        Set(ByVal value As Integer)
            _currentTaskOrder = value
        End Set
    End Property

    Public Shared Property ActiveTasks() As List(Of Task)
        Get
            Return _activeTasks
        End Get
        Set(ByVal value As List(Of Task))
            _activeTasks = value
        End Set
    End Property

    Public Shared Property InactiveTasks() As List(Of Task)
        Get
            Return _inactiveTasks
        End Get
        Set(ByVal value As List(Of Task))
            _inactiveTasks = value
        End Set
    End Property

    Public Shared Property PreviousActiveTasks() As List(Of Task)
        Get
            Return _previousActiveTasks
        End Get
        Set(ByVal value As List(Of Task))
            _previousActiveTasks = value
        End Set
    End Property

#Region "Information: Activity and Idle states"

    ''' <summary>
    ''' Returns a list of all idle tasks in the database.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllIdleTasks() As List(Of Task)
        ' The list is built on the first call and never rebuilt. Idle tasks added to TaskDatabase
        ' later, or a replacement TaskDatabase, are not seen here.
        If _cachedIdleTaskList Is Nothing Then
            Dim ot As New List(Of Task)
            For Each kh As KeyValuePair(Of String, Task) In _taskdatabase
                If kh.Value.IsIdleTask = True Then
                    ot.Add(kh.Value)
                End If
            Next
            _cachedIdleTaskList = ot
        End If
        Return _cachedIdleTaskList
    End Function
    ''' <summary>
    ''' Caches the idletasklist so that we don't have to reforeach every task to find a list.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _cachedIdleTaskList As List(Of Task) = Nothing

    ''' <summary>
    ''' Returns a list of tasks this survivor desires to do.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrderedListOfIdleTasksForSurvivor(ByVal s As SurvivorManager.Survivor) As GameManager.Collections.ScoreCollection(Of Task)
        Dim output As New GameManager.Collections.ScoreCollection(Of Task)
        For Each idleTask As Task In GetAllIdleTasks()
            ' Rest tasks are left out of suggestions. Survivors reach them through
            ' AssignSurvivorToRestTask.
            If idleTask.IsRestTask = False Then
                Dim personalityDifferentialScore As Single = 0.0F
                For i As Integer = 0 To s.Personality.Count - 1
                    personalityDifferentialScore += Math.Abs(s.Personality(i) - idleTask.PersonalityRequirements(i))
                Next

                ' GetAllIdleTasks returns the catalogue objects themselves, so this step gives the
                ' shared template this survivor and location just long enough for its conditions
                ' delegate to read them. Both are cleared below. If ConditionsMet throws, the
                ' template keeps them.
                idleTask.Location = s.Location
                idleTask.AssignedSurvivors.Add(s)
                ' Keeps every score at 1 or more. A gap below 1 counts as 1, and any other gap is
                ' rounded up and has 1 added. A gap of 0.4 gives 1, 1.0 gives 2 and 2.3 gives 4.
                If personalityDifferentialScore < 1 Then
                    personalityDifferentialScore = 1.0!
                Else
                    personalityDifferentialScore = Math.Ceiling(personalityDifferentialScore) + 1.0!
                End If

                ' ConditionsMet is False when a task has no conditions delegate, so such an idle
                ' task is never suggested.
                If idleTask.ConditionsMet = True Then
                    output.Add(idleTask, personalityDifferentialScore)
                End If

                idleTask.AssignedSurvivors.Clear()
                idleTask.Location = Nothing
            End If
        Next

        If output.Count > 0 Then
            ' Turns the personality gaps into preferences by subtracting each score from the first
            ' entry's score plus one, so a smaller gap gets a larger score. With a first score of
            ' 5, scores of 5 and 3 become 1 and 3. The descending sort then puts the closest match
            ' first.
            Dim highestScore As Single = output.GetScoreAtIndex(0) + 1.0F
            For i As Integer = 0 To output.Count - 1
                output.SetElementScore(i, highestScore - output.GetScoreAtIndex(i))
            Next
            output.Sort(GameManager.Collections.SortModes.Descending)
        End If
        Return output
    End Function

#End Region

#Region "Calculate various effectiveness percentages based on task-survivor"
    ''' <summary>
    ''' This just calculates how much the survivor will enjoy the task based only on differences in personality.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateSurvivorMotivationForTask(ByVal t As TaskManager.Task, ByVal s As SurvivorManager.Survivor, Optional ByVal percentMaximum As Single = 1.0F) As Single
        Dim total_personalitydifferent As Integer = 0 'Absolute distance between survivor and task represented in terms of personality.
        For i As Integer = 0 To s.Personality.Count - 1
            total_personalitydifferent += Math.Abs(t.PersonalityRequirements(i) - s.Personality(i))
        Next
        ' Sums the absolute gap over every personality trait and scales it against 12 /
        ' percentMaximum. A gap of 6 gives 1 - 6/12 = 0.5; with percentMaximum 0.5 the divisor is
        ' 24, giving 0.75. A gap above the divisor makes the result negative, and a percentMaximum
        ' of 0 makes the divisor infinite, so every survivor scores 1.
        Return 1.0F - (total_personalitydifferent / (12 / percentMaximum))
    End Function

    ''' <summary>
    ''' Returns how capable the survivor is of performing a task.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateSurvivorCapabilityForTask(ByVal t As Task, ByVal s As SurvivorManager.Survivor, Optional ByVal useBase As Boolean = False) As Single
        Dim total_statisticsrequired As Integer = 0
        Dim total_survivorstatistics As Integer = 0
        Dim meetsAllRequirements As Boolean = True
        Dim iStat As Integer
        ' With useBase False the check and totals use each statistic's Full value; with True they
        ' use BaseValue. CalculateSurvivorEffectivenessForTask runs both to measure what a
        ' survivor gains above their base.
        If useBase = False Then
            For iStat = 0 To t.StatisticsRequirements.Count - 1
                ' A requirement of -1 marks a statistic the task ignores. It is skipped in this
                ' check, adds nothing to the required total and is left out of the survivor total.
                If t.StatisticsRequirements(iStat).BaseValue <> -1 Then
                    If s.Statistics(iStat).Full < t.StatisticsRequirements(iStat).BaseValue Then
                        meetsAllRequirements = False
                        Exit For
                    End If
                End If
            Next
            For statIndex As Integer = 0 To t.StatisticsRequirements.Count - 1
                total_statisticsrequired += Math.Max(0, t.StatisticsRequirements(statIndex).BaseValue)
                If t.StatisticsRequirements(statIndex).BaseValue >= 0 Then
                    If meetsAllRequirements Then ' We can use their full stats if their base stats are sufficient
                        total_survivorstatistics += s.Statistics(statIndex).Full
                    Else ' If their full stats are used, they can not be more effective than now. 
                        total_survivorstatistics += Math.Min(s.Statistics(statIndex).Full, t.StatisticsRequirements(statIndex).BaseValue)
                    End If
                End If
            Next
        ElseIf useBase = True Then
            For statIndex As Integer = 0 To t.StatisticsRequirements.Count - 1
                If t.StatisticsRequirements(statIndex).BaseValue <> -1 Then
                    If s.Statistics(statIndex).BaseValue < t.StatisticsRequirements(statIndex).BaseValue Then
                        meetsAllRequirements = False
                        Exit For
                    End If
                End If
            Next
            For statIndex As Integer = 0 To t.StatisticsRequirements.Count - 1
                total_statisticsrequired += Math.Max(0, t.StatisticsRequirements(statIndex).BaseValue)
                If t.StatisticsRequirements(statIndex).BaseValue >= 0 Then
                    If meetsAllRequirements Then 'We can use their full stats if their base stats are sufficient
                        total_survivorstatistics += s.Statistics(statIndex).BaseValue
                    Else 'If their full stats are used, they can not be more effective than now. 
                        total_survivorstatistics += Math.Min(s.Statistics(statIndex).BaseValue, t.StatisticsRequirements(statIndex).BaseValue)
                    End If
                End If
            Next
        End If
        ' Capability is the survivor's summed stats over the task's summed requirements. With the
        ' default requirement of 5 in all four stats (20) and full stats of 6, 7, 5 and 5, every
        ' requirement is met, so the result is 23 / 20 = 1.15. If one stat were 4 instead, every
        ' stat is capped at its requirement and the result is 19 / 20 = 0.95, so an unmet
        ' requirement keeps the value at or below 1. Both sides are floored at 1: requirements
        ' that are all -1 give 1, and requirements that are all 0 give the survivor's stat total.
        Return Math.Max(1, total_survivorstatistics) / Math.Max(1, total_statisticsrequired)
    End Function


    ''' <summary>
    ''' Returns the survivor's effectiveness with a task summed for motivation and capability.
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculateSurvivorEffectivenessForTask(ByVal t As Task, ByVal s As SurvivorManager.Survivor, Optional ByVal percentageMaximum As Single = 1.0F) As Single
        Dim output As Single = 0.0F
        If s.Occupation.TaskOverrides.Count > 0 AndAlso s.Occupation.TaskOverrides.ContainsKey(t.Name) = True Then
            Dim selected_level As Integer = s.Occupation.TaskOverrides(t.Name)
            ' Each occupation level maps to a value just above one of the star thresholds in
            ' GetStarCountForTaskForSurvivor (3, 2, 1, 0.5). Level 5 therefore rates 5 stars,
            ' level 4 rates 4, and so on, down to 1 star for level 1 or below.
            Select Case selected_level
                Case Is >= 5
                    output = 3.25F
                Case Is >= 4
                    output = 2.25F
                Case Is >= 3
                    output = 1.25F
                Case Is >= 2
                    output = 0.75F
                Case Else
                    output = 0.25F
            End Select
            Dim base As Single = CalculateSurvivorCapabilityForTask(t, s, True)
            Dim full As Single = CalculateSurvivorCapabilityForTask(t, s, False)
            ' Adds what Full stats give over base stats, so effects that raise Full can push an
            ' override across a star threshold. For example, level 3 gives 1.25, and a gain of 0.8
            ' makes 2.05, which rates 4 stars. A Full below base lowers the value.
            output += full - base
        Else
            Dim motivation As Single = CalculateSurvivorMotivationForTask(t, s, percentageMaximum)
            Dim capability As Single = CalculateSurvivorCapabilityForTask(t, s)
            ' Without an override, effectiveness is motivation times capability. Motivation 0.5
            ' and capability 1.15 give 0.575, which rates 2 stars.
            output = motivation * capability
        End If
        ' A Knowledge entry keyed by the occupation name acts as a floor. It can raise the result
        ' but never lowers it.
        If t.Knowledge.ContainsKey(s.Occupation.Name) = True Then
            output = Math.Max(output, t.Knowledge(s.Occupation.Name))
        End If
        Return output
    End Function

    ''' <summary>
    ''' Returns the total workunit cost of the tasklist.
    ''' </summary>
    ''' <param name="taskList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTotalWorkUnitsForTaskList(ByVal taskList As EventsManager.GameEvent) As Single
        Return 0.0F
    End Function

    ''' <summary>
    ''' Returns the total work rate applied to the tasklist.
    ''' </summary>
    ''' <param name="taskList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTotalWorkRateForTaskList(ByVal taskList As EventsManager.GameEvent) As Single
        Dim output As Single = 0
        If taskList.EventType = EventsManager.GameEventTypes.TaskList Then
            Dim survivors As List(Of SurvivorManager.Survivor) = CType(taskList.GetEventData(EventsManager.TokenTypes.AssignedSurvivors, False), List(Of SurvivorManager.Survivor))
            For Each s As SurvivorManager.Survivor In survivors
            Next
            Return output
        Else
            Return 0.0F
        End If
    End Function

    ''' <summary>
    ''' Returns the total rounds needed to complete the tasklist.
    ''' </summary>
    ''' <param name="taskList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTimeRequiredForTaskList(ByVal taskList As EventsManager.GameEvent) As Integer
        Dim totalwork As Single = GetTotalWorkUnitsForTaskList(taskList)
        Dim workrate As Single = GetTotalWorkRateForTaskList(taskList)
        If workrate = 0 Then
            Return 0
        End If
        Return CType(totalwork / workrate, Integer)
    End Function

    Private Shared Function ActiveTaskExists(ByVal t As Task) As Boolean
        For Each at As Task In ActiveTasks
            ' Tasks match on name and on the very same location object, not on equal locations.
            If at.Name = t.Name And at.Location Is t.Location Then
                Return True
            End If
        Next
        For Each pe As EventsManager.GameEvent In EventsManager.PendingEvents
            ' Pending events without "Tasks" data are skipped.
            Dim di = CType(pe.GetEventData("Tasks", False), List(Of Task))
            If di IsNot Nothing Then
                For Each adf As Task In di
                    If adf.Name = t.Name And adf.Location Is t.Location Then
                        Return True
                    End If
                Next
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns an ordered list of tasks, optionally clearing the active tasks first.
    ''' </summary>
    ''' <param name="clearActiveTasks">Whether to clear the active tasks.</param>
    Private Shared Function GetOrderedTaskListFromTaskControls(ByVal clearActiveTasks As Boolean) As List(Of Task)
        Dim output As New List(Of Task)
        If clearActiveTasks = True Then
            ActiveTasks.Clear()
        End If
        Return output
    End Function

#End Region

#Region "Hardcoded assigning of tasks"
    ' Assign Survivor to IdleRest Task: The Idle Rest task has an explicit definition so that other tasks can assign survivors to it.
    Public Shared Sub AssignSurvivorToRestTask(ByVal s As SurvivorManager.Survivor)
        ' A null survivor, or one with no location, is left unassigned.
        If s Is Nothing Then
            Exit Sub
        End If
        If s.Location IsNot Nothing Then
            Dim location As LocationManager.Location = s.Location
            Dim FoundRestTask As Boolean = False
            ' Joins the first rest task at the location that does not already list this survivor.
            For Each activeTask As Task In location.ActiveTasks
                If activeTask.IsRestTask = True And activeTask.AssignedSurvivors.Contains(s) = False Then
                    activeTask.AssignedSurvivors.Add(s)
                    s.PerformingIdleTask = activeTask
                    FoundRestTask = True
                    Exit For
                End If
            Next
            If FoundRestTask = False Then
                ' Throws KeyNotFoundException if the catalogue has no "IdleRest" task. The clone
                ' is added only to the location's ActiveTasks, not to the shared ActiveTasks.
                Dim restTaskBase As Task = TaskDatabase("IdleRest").Clone
                restTaskBase.Location = location
                restTaskBase.AssignedSurvivors.Add(s)
                location.ActiveTasks.Add(restTaskBase)
                s.PerformingIdleTask = restTaskBase
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Returns the effectiveness percentile of a specific survivor as it pertains to a task.
    ''' </summary>
    Public Shared Function GetStarCountForTaskForSurvivor(ByVal s As SurvivorManager.Survivor, ByVal t As Task) As Integer

        Dim output As Single = 0.0F

        Dim efficiency As Single = CalculateSurvivorEffectivenessForTask(t, s)
        ' These thresholds are the same ones GetStarCountForMoveActionForSurvivor uses, and the
        ' override values in CalculateSurvivorEffectivenessForTask are set just above them.
        Select Case efficiency
            Case Is >= 3.0F
                output = 5.0F
            Case Is >= 2.0F
                output = 4.0F
            Case Is >= 1.0F
                output = 3.0F
            Case Is >= 0.5F
                output = 2.0F
            Case Else
                output = 1.0F
        End Select
        Return CType(output, Integer)
    End Function

    ''' <summary>
    ''' Returns the effectiveness percentile of a specific survivor as it pertains to a move action.
    ''' </summary>
    Public Shared Function GetStarCountForMoveActionForSurvivor(s As SurvivorManager.Survivor, moveAction As LocationManager.RaidActions) As Integer
        Select Case moveAction
            Case LocationManager.RaidActions.Investigate
                ' An occupation override returns its level directly as the star count and skips
                ' the calculation below.
                If s.Occupation.TaskOverrides.ContainsKey("Investigate") = True Then
                    Return s.Occupation.TaskOverrides("Investigate")
                End If
            Case LocationManager.RaidActions.Breach
                If s.Occupation.TaskOverrides.ContainsKey("Breach") = True Then
                    Return s.Occupation.TaskOverrides("Breach")
                End If
            Case LocationManager.RaidActions.Assault
                If s.Occupation.TaskOverrides.ContainsKey("Assault") = True Then
                    Return s.Occupation.TaskOverrides("Assault")
                End If
        End Select

        Dim totalRequiredPercentage As Single = 0.0F
        Select Case moveAction
            Case LocationManager.RaidActions.Investigate
                Dim baseSpot As Task
                ' A catalogue entry is cloned. When no catalogue entry exists, the entry from
                ' CustomContentManager.TaskList is used as it stands.
                If Not TaskDatabase.ContainsKey("Spot") Then
                    baseSpot = CustomContentManager.TaskList("Spot")
                Else
                    baseSpot = TaskDatabase("Spot").Clone()
                End If
                Dim basePatrol As Task
                If Not TaskDatabase.ContainsKey("Patrol") Then
                    basePatrol = CustomContentManager.TaskList("Patrol")
                Else
                    basePatrol = TaskDatabase("Patrol").Clone()
                End If
                ' Investigate rates as the average of two task effectivenesses, so it shares the
                ' same star thresholds.
                totalRequiredPercentage = (CalculateSurvivorEffectivenessForTask(baseSpot, s, 1.0F) + CalculateSurvivorEffectivenessForTask(basePatrol, s, 1.0F)) * 0.5F
            Case LocationManager.RaidActions.Assault
                Dim baseSnipe As Task
                If Not TaskDatabase.ContainsKey("Snipe") Then
                    baseSnipe = CustomContentManager.TaskList("Snipe")
                Else
                    baseSnipe = TaskDatabase("Snipe").Clone()
                End If
                Dim basePatrol As Task
                If Not TaskDatabase.ContainsKey("Patrol") Then
                    basePatrol = CustomContentManager.TaskList("Snipe")
                Else
                    basePatrol = TaskDatabase("Patrol").Clone()
                End If
                totalRequiredPercentage = (CalculateSurvivorEffectivenessForTask(baseSnipe, s, 1.0F) + CalculateSurvivorEffectivenessForTask(basePatrol, s, 1.0F)) * 0.5F

            Case LocationManager.RaidActions.Breach
                ' Breach rates on raw stats as (Acumen + Vigour + Grit / 2) / 25 * 3. Stats of 10,
                ' 10 and 10 give 3, which rates 5 stars; stats of 5, 5 and 5 give 1.5, which rates
                ' 3 stars.
                totalRequiredPercentage = (s.Statistics.Acumen.Full + s.Statistics.Vigour.Full + (s.Statistics.Grit.Full * 0.5F))
                totalRequiredPercentage /= 25.0F
                totalRequiredPercentage *= 3.0F

        End Select

        Dim starCountOutput As Integer = 0
        Select Case totalRequiredPercentage
            Case Is >= 3.0F
                starCountOutput = 5
            Case Is >= 2.0F
                starCountOutput = 4
            Case Is >= 1.0F
                starCountOutput = 3
            Case Is >= 0.5F
                starCountOutput = 2
            Case Else
                starCountOutput = 1
        End Select
        Return starCountOutput
    End Function

    ''' <summary>
    ''' Rolls a task against a difficulty, which is the percentage chance of failure. Modifiers
    ''' change the difficulty in the order they are called, and modifier_dict records each one for
    ''' the debug log.
    ''' </summary>
    Public Class Calculator

        Private _t As Task
        Private base_difficulty As Single
        Private loc As LocationManager.Location
        Private difficulty As Single
        Private min_difficulty As Single
        Private max_difficulty As Single

        Private modifier_dict As New Dictionary(Of String, String)

        Public Sub New(ByVal task As Task, Optional base_diff As Single = 90.0, Optional max_diff As Single = 95.0, Optional min_diff As Single = 1.0)
            _t = task
            loc = _t.Location
            base_difficulty = base_diff
            difficulty = base_difficulty
            min_difficulty = min_diff

            ' A negative max_diff means the cap is the base difficulty itself. With the defaults,
            ' difficulty starts at 90 and is held between 1 and 95 when rolled.
            If max_diff < 0.0 Then
                max_difficulty = base_difficulty
            Else
                max_difficulty = max_diff
            End If
        End Sub

        Public ReadOnly Property BaseTask As Task
            Get
                Return _t
            End Get
        End Property

        Private debug_on As Boolean = False
        Public Sub OutputRollResultToDebugWindow(ByVal [option] As Boolean)
            If [option] Then
                debug_on = True
            Else
                debug_on = False
            End If
        End Sub

        Private final_difficulty As Single = 0.0
        Public Function Roll() As Boolean
            ' Next(0, 100) gives 0 to 99 inclusive.
            Dim rollValue As Integer = GameManager.Random.Next(0, 100)

            ' Clamping happens here and overwrites the working difficulty, so modifiers added
            ' after a Roll start from the clamped value. Only the tool bonuses also clamp to the
            ' floor as they apply.
            If difficulty < min_difficulty Then
                difficulty = min_difficulty
            ElseIf difficulty > max_difficulty Then
                difficulty = max_difficulty
            End If
            final_difficulty = difficulty

            If debug_on = True Then
                OutputChallengeResult(rollValue)
            End If

            ' The roll must be strictly greater than the difficulty. At 90 only rolls of 91 to 99
            ' succeed, which is 9%; at the floor of 1, rolls of 2 to 99 succeed.
            If rollValue > difficulty Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function RollAndAdjustRelationships(Optional positive_rel_mod As Single = -1.0, Optional negative_rel_mod As Single = -1.0) As Boolean
            Dim output = Roll()
            ' A lone survivor has no one to build a relationship with, so only the roll is made.
            If _t.AssignedSurvivors.Count < 2 Then
                Return output
            End If

            If positive_rel_mod < 0.0 Then
                ' Without an explicit amount, the relationship change is 2 divided by ticks per
                ' hour and split across the group. An interval of 6 with 3 survivors gives 2 / 10
                ' / 3 ≈ 0.067.
                positive_rel_mod = 2 / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count
            End If

            If negative_rel_mod < 0.0 Then
                negative_rel_mod = 2 / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count
            End If

            If output = True Then
                _t.AssignedSurvivors.ApplyPositiveExperience(positive_rel_mod, _t)
                Return True
            Else
                _t.AssignedSurvivors.ApplyNegativeExperience(negative_rel_mod, _t)
                Return False
            End If
        End Function

        Public Function RollAndAdjustRelationshipsOnSurvivor(ByVal s As SurvivorManager.Survivor, Optional positive_rel_mod As Single = -1.0, Optional negative_rel_mod As Single = -1.0) As Boolean
            Dim output = Roll()
            If _t.AssignedSurvivors.Count < 2 Then
                Return output
            End If

            If positive_rel_mod < 0.0 Then
                positive_rel_mod = 2 / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count
            End If

            If negative_rel_mod < 0.0 Then
                negative_rel_mod = 2 / (60 / _t.TickInterval) / _t.AssignedSurvivors.Count
            End If

            If output = True Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub AddAllAssignedSurvivorsEffectivenessBonus(Optional baseline As Single = 0.0)
            For Each s As SurvivorManager.Survivor In _t.AssignedSurvivors
                AddSurvivorEffectivenessBonus(s, baseline)
            Next
        End Sub

        Public Sub AddSurvivorEffectivenessBonus(ByVal s As SurvivorManager.Survivor, Optional baseline As Single = 0.0)
            Dim effectiveness As Single = TaskManager.CalculateSurvivorEffectivenessForTask(_t, s)

            ' A zero effectiveness would divide by zero. At 0.001 the difficulty grows a
            ' thousandfold, and Roll pulls it back to the cap.
            If effectiveness = 0 Then
                effectiveness = 0.001F
            End If

            ' The baseline is applied after the zero check, so any baseline above 0.001 replaces a
            ' zero effectiveness.
            If effectiveness <= baseline Then
                effectiveness = baseline
            End If

            ' Entries are keyed by survivor name. Two survivors with the same name share one log
            ' entry, but both still divide the difficulty.
            Dim bonus_desc As String = s.Name & " effectiveness"
            Dim bonus_string As String = effectiveness.ToString() & " (" & (difficulty / effectiveness).ToString() & ")"
            ' Difficulty is divided by each survivor's effectiveness in turn. Two survivors at 1.2
            ' and 1.5 take 90 to 90 / 1.2 / 1.5 = 50.
            difficulty = difficulty / effectiveness
            If modifier_dict.ContainsKey(bonus_desc) = False Then
                modifier_dict.Add(bonus_desc, Nothing)
            End If
            modifier_dict(bonus_desc) = bonus_string
        End Sub

        Public Sub AddRelationshipPenalty(Optional max_impact As Single = 0.5)
            Dim rel_impact As Single = 0.0
            If _t.AssignedSurvivors.Count > 1 Then
                ' The penalty applies only with two or more survivors and scales with how far the
                ' average relationship falls short of 10. An average of 6 with max_impact 0.5
                ' gives (1 - 0.6) * 0.5 = 0.2, which raises the difficulty by 20%. An average
                ' above 10 makes the impact negative and lowers the difficulty.
                rel_impact = (1.0F - (_t.AssignedSurvivors.GetAverageRelationshipScore / 10)) * max_impact
            End If
            difficulty = difficulty + (rel_impact * difficulty)
            If modifier_dict.ContainsKey("Relationship penalty") = False Then
                modifier_dict.Add("Relationship penalty", Nothing)
            End If
            modifier_dict("Relationship penalty") = rel_impact.ToString & " (" & difficulty.ToString() & ")"
        End Sub

        Public Sub AddSurvivorToolBonus(ByVal s As SurvivorManager.Survivor, ByVal tool As ItemManager.Item, ByVal tool_property As String, Optional max_impact As Single = 1.0)
            If tool IsNot Nothing Then
                Dim bonus As Integer = tool.GetPropertyValue(ItemManager.Item.GameItemTypes.Tool, tool_property)
                Dim time As Single = 1.0
                ' The match is case-insensitive on the name's ending. At night a matching tool's
                ' bonus is doubled.
                If tool.Name.ToLower.EndsWith("flashlight") Then
                    If GameState.Time.IsDay = False Then time = 2.0
                End If
                Dim realbonus As Integer = bonus * time
                ' The bonus is a percentage cut scaled by max_impact. A night flashlight with 20
                ' becomes 40, which takes 90 to 90 * 0.6 = 54. A bonus of 100 or more drives the
                ' value to zero or below, and the floor check lifts it back.
                difficulty *= (1.0F - ((CType(realbonus, Single) / 100) * max_impact))
                If difficulty < min_difficulty Then
                    difficulty = min_difficulty
                End If
                If modifier_dict.ContainsKey("Tool bonus") = False Then
                    modifier_dict.Add("Tool bonus", Nothing)
                End If
                modifier_dict("Tool bonus") = realbonus.ToString & " (" & difficulty.ToString() & ")"
            End If
        End Sub

        Public Sub AddSurvivorToolBonus(ByVal s As SurvivorManager.Survivor, ByVal tool_property As String, Optional max_impact As Single = 1.0)
            Dim bonus As Integer = 0
            ' Only the first tool with a positive value for the property counts, because every
            ' branch leaves the loop once one is found.
            For Each i As ItemManager.Item In s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Tool, False)
                Dim ret As Integer = i.GetPropertyValue(ItemManager.Item.GameItemTypes.Tool, tool_property)
                If ret > 0 Then
                    bonus += ret
                    ' This overload needs the exact name "Flashlight", whereas the item overload
                    ' matches any name ending in flashlight.
                    If i.Name = "Flashlight" Then
                        If GameState.Time.IsDay = False Then
                            bonus += ret
                            Exit For
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                End If
            Next
            difficulty *= (1.0F - ((CType(bonus, Single) / 100) * max_impact))
            If difficulty < min_difficulty Then
                difficulty = min_difficulty
            End If
            If modifier_dict.ContainsKey("Tool bonus") = False Then
                modifier_dict.Add("Tool bonus", Nothing)
            End If
            modifier_dict("Tool bonus") = bonus.ToString & " (" & difficulty.ToString() & ")"
        End Sub

        Public Sub AddSurvivorWeaponBonus(ByVal s As SurvivorManager.Survivor, ByVal weapon_property As String, Optional max_impact As Single = 1.0)
            Dim bonus As Integer = 0
            For Each i As ItemManager.Item In s.Items.GetItemsOfType(ItemManager.Item.GameItemTypes.Weapon, False)
                Dim vallist As ItemManager.ValueList(Of String, Integer) = i.GetProperty(Of ItemManager.Item.WeaponProperties).GetAllPropertyValues
                For w As Integer = 0 To vallist.Count - 1
                    If vallist.Keys(w) = weapon_property Then
                        bonus += vallist(w)
                    End If
                Next
            Next
            ' Unlike the other modifiers, this one subtracts a fixed share of the base difficulty,
            ' so call order changes the result. With a base of 90 and a bonus of 10, the
            ' subtraction is 9. Applying it before an effectiveness of 1.5 gives (90 - 9) / 1.5 =
            ' 54; applying it after gives 90 / 1.5 - 9 = 51. The total is summed over every
            ' matching property on every weapon the survivor carries.
            difficulty -= ((CType(bonus, Single) / 100) * base_difficulty) * max_impact
            If modifier_dict.ContainsKey("Weapon bonus") = False Then
                modifier_dict.Add("Weapon bonus", Nothing)
            End If
            modifier_dict("Weapon bonus") = bonus.ToString & " (" & difficulty.ToString() & ")"
        End Sub

        Public Sub AddCustomModifier(ByVal modifier_name As String, ByVal value As Single)
            ' A value below 1 makes the task easier and a value above 1 makes it harder. A value
            ' of 0.5 halves the current difficulty.
            difficulty = value * difficulty
            If modifier_dict.ContainsKey(modifier_name) = False Then
                modifier_dict.Add(modifier_name, Nothing)
            End If
            modifier_dict(modifier_name) = value.ToString & " (" & difficulty.ToString & ")"
        End Sub

        Private Function OutputChallengeResult(Optional ByVal rollValue As Integer = -1) As String
            Dim list As New List(Of String)
            list.Add("Task: " & _t.Name)
            ' Reads _t.Location.Name, so debug output needs the task to have a location.
            list.Add("Location: " & _t.Location.Name)
            list.Add("Base difficulty: " & base_difficulty)
            For Each kh As KeyValuePair(Of String, String) In modifier_dict
                list.Add(kh.Key & ": " & kh.Value)
            Next
            list.Add("Difficulty: " & difficulty.ToString)
            If rollValue >= 0 Then
                list.Add("Roll: " & rollValue.ToString)
            End If
            Dim str = vbLf
            For Each s As String In list
                str += s & vbLf
            Next
            DebugManager.Log.Write(str, False)
            Return str
        End Function

        Public Function GetFinalBonuses() As Single
            ' The result is the share of base difficulty removed, read from the value the last
            ' Roll used. A base of 90 and a final of 54 give 0.4. Before any Roll,
            ' final_difficulty is 0, so this returns 1.
            Return 1.0F - (final_difficulty / base_difficulty)
        End Function

    End Class

End Class
