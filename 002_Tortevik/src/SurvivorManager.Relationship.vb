' Holds nested SurvivorManager types for how two survivors regard each other and for a survivor's
' personality. A Relationship keeps a score that positive and negative experiences move within 0
' to 10. Each change is logged as a RelationshipEvent and counted in GameManager.RecordKeeper.
' SurvivorPersonality stores six RIASEC scores in a fixed order (0 Realistic to 5 Conventional),
' and the indexer, enumerator, name lookup and comma-separated serialization all share that order.
' Relationships save their survivors as positions in the shared Survivors list, so that list must
' hold the same survivors in the same order when a save is loaded.
Imports Extensions

Partial Public Class SurvivorManager

#Region "Injury Class Public Enumerations"

    Partial Public Class Injury
        Implements IComparable(Of Injury)

        ''' <summary>
        ''' The values are not contiguous: Fatal is 7 rather than 5, so numeric comparisons or casts
        ''' over this enum see a gap after Critical.
        ''' </summary>
        Public Enum InjuryMagnitudes

            Negligible = 0
            Minor = 1
            Moderate = 2
            Serious = 3
            Critical = 4
            Fatal = 7

        End Enum

    End Class

#End Region

#Region "Relationship Class"

    Public Class Relationship

        ''' <summary>
        ''' Order matters: prejudices are always looked up from the first survivor toward the
        ''' second, never the reverse.
        ''' </summary>
        Private _firstSurvivor As Survivor
        Private _secondSurvivor As Survivor

        ''' <summary>
        ''' The experience methods keep this within 0 to 10, but the Score setter and LoadState
        ''' write it without clamping.
        ''' </summary>
        Private _score As Single
        ''' <summary>
        ''' Gets one RelationshipEvent per applied experience. It is emptied only by
        ''' ClearRelationshipChanges, and neither SaveState nor Clone carries it over.
        ''' </summary>
        Private _relationshipChanges As New List(Of RelationshipEvent)
        ''' <summary>
        ''' Required for serialization
        ''' </summary>
        Sub New()

        End Sub

        Public Sub New(ByVal first As Survivor, ByVal second As Survivor)

            _firstSurvivor = first
            _secondSurvivor = second

            ' New relationships start at the maximum of 10, so positive experiences have no effect
            ' until something lowers the score.
            _score = 10

        End Sub

        ''' <summary>
        ''' Writes only the two list positions and the score; the change log is not saved.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            saver.Save("first", Survivors.IndexOf(_firstSurvivor))
            saver.Save("second", Survivors.IndexOf(_secondSurvivor))

            saver.Save("score", _score)

        End Sub

        ''' <summary>
        ''' Survivor positions are resolved against Survivors at load time, so that list must
        ''' already be loaded. Any exception, such as a bad index or a missing key, replaces the
        ''' loaded object with Nothing instead of propagating, and discards whatever was already
        ''' assigned.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Relationship))

            Try

                loader.GameObject.FirstSurvivor = Survivors.Item(loader.Load(Of Integer)("first"))
                loader.GameObject.SecondSurvivor = Survivors.Item(loader.Load(Of Integer)("second"))

                loader.GameObject.Score = loader.Load(Of Single)("score")

            Catch

                loader.GameObject = Nothing

            End Try

        End Sub

        Public Overrides Function ToString() As String
            ' Falls back to the default type name when either survivor has not been set, for
            ' example on an object built for serialization.
            If _firstSurvivor IsNot Nothing And _secondSurvivor IsNot Nothing Then Return _firstSurvivor.Name & " and " & _secondSurvivor.Name Else Return MyBase.ToString()
        End Function

        Public Property Score() As Single
            Get
                Return _score
            End Get
            Set(ByVal value As Single)
                ' A direct set bypasses the 0 to 10 clamp, adds no RelationshipEvent and bumps no
                ' counter.
                _score = value
            End Set
        End Property

        Public Property FirstSurvivor() As Survivor
            Get
                Return _firstSurvivor
            End Get
            Set(ByVal value As Survivor)
                _firstSurvivor = value
            End Set
        End Property

        Public Property SecondSurvivor() As Survivor
            Get
                Return _secondSurvivor
            End Get
            Set(ByVal value As Survivor)
                _secondSurvivor = value
            End Set
        End Property

        Public Sub ClearRelationshipChanges()

            _relationshipChanges.Clear()

        End Sub

        Public ReadOnly Property RelationshipChanges() As List(Of RelationshipEvent)
            Get
                Return _relationshipChanges
            End Get
        End Property

        ''' <summary>
        ''' Dispatches on sign only. A magnitude of exactly zero changes nothing, records no event
        ''' and increments no counter.
        ''' </summary>
        Public Sub ApplyExperience(ByVal magnitude As Single, Optional ByVal source As Object = Nothing)

            ' for legacy support.
            If magnitude > 0 Then
                ApplyPositiveExperience(magnitude, source)
            ElseIf magnitude < 0 Then
                ApplyNegativeExperience(Math.Abs(magnitude), source)
            End If

        End Sub

        Public Sub ApplyNegativeExperience(Optional ByVal magnitude As Single = 1, Optional ByVal source As Object = Nothing)

            ' just for legacy support - already indicates this is a negative experience
            If magnitude < 0 Then magnitude = Math.Abs(magnitude)

            Dim pList = _firstSurvivor.GetPrejudices(_secondSurvivor)
            ' With no prejudices the multiplier is 1; with n prejudices it becomes n + 1. For
            ' example, two prejudices give 3, so a negative magnitude of 1 lowers a score of 10 to
            ' 7.
            Dim multiplier As Integer = Math.Max(1, pList.Count)
            If pList.Count > 0 Then
                multiplier += 1
            End If
            ' The score before the change is captured for the event record.
            Dim bScore As Single = _score
            ' The result is floored at 0. The event stores the clamped score, so its Change can be
            ' smaller than magnitude times multiplier.
            _score = Math.Max(0, _score - (magnitude * multiplier))
            Dim EventRec As New RelationshipEvent(FirstSurvivor, SecondSurvivor, bScore, _score, source)
            RelationshipChanges.Add(EventRec)

            ' Each call increments this counter once, even when the score was already 0 and did
            ' not move.
            GameManager.RecordKeeper.IncrementValue("NegativeExperiences")

        End Sub

        Public Sub ApplyPositiveExperience(Optional ByVal magnitude As Single = 2, Optional ByVal source As Object = Nothing)

            ' Uses the same multiplier as the negative path but divides by it. Prejudice therefore
            ' makes gains smaller and losses larger.
            Dim pList = _firstSurvivor.GetPrejudices(_secondSurvivor)
            Dim multiplier As Integer = Math.Max(1, pList.Count)
            If pList.Count > 0 Then
                multiplier += 1
            End If
            Dim bScore As Single = _score
            ' Example: score 5, magnitude 2, one prejudice gives multiplier 2, so the score
            ' becomes 6. The result is capped at 10.
            _score = Math.Min(10, _score + (magnitude / multiplier))
            Dim EventRec As New RelationshipEvent(FirstSurvivor, SecondSurvivor, bScore, _score, source)
            RelationshipChanges.Add(EventRec)

            GameManager.RecordKeeper.IncrementValue("PositiveExperiences")

        End Sub

        ''' <summary>
        ''' The copy shares the same two Survivor objects, copies the score, and starts with an
        ''' empty change log.
        ''' </summary>
        Public Function Clone() As Relationship

            Clone = New Relationship(FirstSurvivor, SecondSurvivor)

            Clone.Score = _score

        End Function

        ''' <summary>
        ''' Records one score change as a fixed snapshot; later changes to the relationship do not
        ''' alter it.
        ''' </summary>
        Public Class RelationshipEvent

            Public Enum RelationshipChangeOrigins

                Task
                Dilemma
                Battle
                Other

            End Enum

            Public FirstSurvivor As Survivor
            Public SecondSurvivor As Survivor
            Public BeforeScore As Single
            Public AfterScore As Single
            ''' <summary>
            ''' Computed as AfterScore minus BeforeScore, so it is negative for losses. Example: a
            ''' score of 1 hit by magnitude 3 with multiplier 1 clamps to 0, giving a Change of -1,
            ''' not -3.
            ''' </summary>
            Public Change As Single

            ''' <summary>
            ''' Whatever object caused the change, possibly Nothing. It is read only through
            ''' GetTypeOfOrigin and GetOrigin.
            ''' </summary>
            Private Origin As Object

            Public Sub New(ByVal s1 As Survivor, ByVal s2 As Survivor, ByVal bScore As Single, ByVal aScore As Single, ByVal rOrigin As Object)

                With Me

                    .FirstSurvivor = s1
                    .SecondSurvivor = s2

                    .BeforeScore = bScore
                    .AfterScore = aScore
                    .Change = aScore - bScore

                    .Origin = rOrigin

                End With

            End Sub

            ''' <summary>
            ''' The first matching TypeOf case wins. A Nothing origin matches no case and yields
            ''' Other.
            ''' </summary>
            Public Function GetTypeOfOrigin() As RelationshipChangeOrigins

                Select Case True

                    Case TypeOf Origin Is TaskManager.Task

                        Return RelationshipChangeOrigins.Task

                    Case TypeOf Origin Is EventsManager.Dilemma

                        Return RelationshipChangeOrigins.Dilemma

                    Case TypeOf Origin Is BattleManager.BattleResult

                        Return RelationshipChangeOrigins.Battle

                    Case Else

                        Return RelationshipChangeOrigins.Other

                End Select

            End Function

            Public Function GetOrigin(Of T)() As T

                ' Call GetTypeOfOrigin first so that T matches the stored object; a mismatched T
                ' makes the conversion fail.
                Return CType(Origin, T)

            End Function

        End Class

    End Class

#End Region

#Region "Want Class"

    Public Class Want

    End Class

#End Region

#Region "Survivor Personality Class"

    Public Class SurvivorPersonality
        Implements IEnumerable(Of Integer)

        ''' <summary>
        ''' Reads the personality's properties live at each step, so changes made during enumeration
        ''' show up in Current.
        ''' </summary>
        Public Class RIASECEnumerator
            Implements IEnumerator(Of Int32)
            Public _personality As SurvivorPersonality
            ''' <summary>
            ''' Starts at -1, so Current throws until MoveNext has been called once.
            ''' </summary>
            Private position As Int32 = -1
            Private disposedValue As Boolean

            Public Sub New(ByVal p As SurvivorPersonality)

                _personality = p

            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

                position += 1
                ' Returns True for positions 0 to 5. Position keeps growing on later calls, so
                ' only Reset makes the enumerator usable again.
                Return (position < 6)

            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset

                position = -1

            End Sub

            Public ReadOnly Property Current() As Int32 Implements System.Collections.Generic.IEnumerator(Of Int32).Current
                Get
                    Select Case position
                        Case 0
                            Return _personality.Realistic
                        Case 1
                            Return _personality.Investigative
                        Case 2
                            Return _personality.Artistic
                        Case 3
                            Return _personality.Social
                        Case 4
                            Return _personality.Enterprising
                        Case 5
                            Return _personality.Conventional
                        Case Else
                            Throw New InvalidOperationException()
                    End Select
                End Get
            End Property

            ''' <summary>
            ''' Non-generic view that returns the same values as Current, boxed.
            ''' </summary>
            Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Select Case position
                        Case 0
                            Return _personality.Realistic
                        Case 1
                            Return _personality.Investigative
                        Case 2
                            Return _personality.Artistic
                        Case 3
                            Return _personality.Social
                        Case 4
                            Return _personality.Enterprising
                        Case 5
                            Return _personality.Conventional
                        Case Else
                            Throw New InvalidOperationException()
                    End Select
                End Get
            End Property

            ''' <summary>
            ''' Holds no resources; disposing only sets the flag.
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)

                If Not disposedValue Then

                End If

                Me.disposedValue = True

            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose

                Me.Dispose(True)
                GC.SuppressFinalize(Me)

            End Sub
        End Class

        ''' <summary>
        ''' The priority constructor maps these to High 3, Medium 2, Low 1 and None 0.
        ''' </summary>
        Public Enum RIASECPriority

            High
            Medium
            Low
            None

        End Enum

        Private _realistic As Int32
        Private _investigative As Int32
        Private _artistic As Int32
        Private _social As Int32
        Private _enterprising As Int32
        Private _conventional As Int32

        ''' <summary>
        ''' Both limits are 6, but no setter, constructor or FromXML enforces either one.
        ''' </summary>
        Public Const MaxRIASECTotal As Integer = 6
        Public Const MaxRIASECScore As Integer = MaxRIASECTotal

        Public Function ToXML() As String

            ' Despite the name, this produces plain comma-separated integers in index order, such
            ' as "3,0,2,1,0,0", not XML markup.
            Return _realistic.ToString & "," & _investigative.ToString & "," & _artistic.ToString & "," & _social.ToString & "," & _enterprising.ToString & "," & _conventional.ToString

        End Function

        ''' <summary>
        ''' Needs at least six comma-separated integer fields. Fewer fields cause an index error and
        ''' non-numeric text makes CInt throw. The new object is returned through the ByRef
        ''' parameter.
        ''' </summary>
        Public Shared Sub FromXML(ByVal state As String, ByRef gameObject As Object)
            Dim values() As String = state.Split(","c)
            gameObject = New SurvivorPersonality(CInt(values(0)), CInt(values(1)), CInt(values(2)), CInt(values(3)), CInt(values(4)), CInt(values(5)))
        End Sub

        Public Overrides Function ToString() As String

            Return "R: " & _realistic.ToString & " | I: " & _investigative.ToString & " | A: " & _artistic.ToString & " | S: " & _social.ToString & " | E: " & _enterprising.ToString & " | C: " & _conventional.ToString

        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores the values as given, with no range check against MaxRIASECScore.
        ''' </summary>
        Public Sub New(ByVal realistic As Int32, ByVal investigative As Int32, ByVal artistic As Int32, ByVal social As Int32, ByVal enterprising As Int32, ByVal conventional As Int32)

            _realistic = realistic
            _investigative = investigative
            _artistic = artistic
            _social = social
            _enterprising = enterprising
            _conventional = conventional

        End Sub

        Public Sub New(ByVal realistic As RIASECPriority, ByVal investigative As RIASECPriority, ByVal artistic As RIASECPriority, ByVal social As RIASECPriority, ByVal enterprising As RIASECPriority, ByVal conventional As RIASECPriority)

            ' Every RIASECPriority member is mapped here, so the dictionary lookup below cannot
            ' miss.
            Dim ValueLookup As New Generic.Dictionary(Of RIASECPriority, Integer)

            ValueLookup.Add(RIASECPriority.High, 3)
            ValueLookup.Add(RIASECPriority.Medium, 2)
            ValueLookup.Add(RIASECPriority.Low, 1)
            ValueLookup.Add(RIASECPriority.None, 0)

            Dim Priorities As New Generic.List(Of RIASECPriority)

            Priorities.Add(realistic)
            Priorities.Add(investigative)
            Priorities.Add(artistic)
            Priorities.Add(social)
            Priorities.Add(enterprising)
            Priorities.Add(conventional)

            ' Writes through the default Item indexer in order 0 to 5, so the argument order must
            ' match the indexer's order. Example: High, None, Medium, Low, None, None gives
            ' 3,0,2,1,0,0, with a Total of 6.
            For i As Integer = 0 To Count - 1

                Me.Item(i) = ValueLookup.Item(Priorities.Item(i))

            Next

        End Sub

        ''' <summary>
        ''' Names follow the same index order as Item and the enumerator. Out-of-range indexes throw
        ''' a plain Exception here, unlike the InvalidOperationException thrown by Item.
        ''' </summary>
        Public Shared Function GetRIASECNameForIndex(ByVal index As Int32) As String

            Select Case index

                Case 0

                    Return "Realistic"

                Case 1

                    Return "Investigative"

                Case 2

                    Return "Artistic"

                Case 3

                    Return "Social"

                Case 4

                    Return "Enterprising"

                Case 5

                    Return "Conventional"

                Case Else

                    Throw New Exception("Invalid RIASEC index (0-5 only).")

            End Select

        End Function

        Public ReadOnly Property Total() As Int32
            Get
                ' Sums all six scores with no clamping; compare the result against MaxRIASECTotal
                ' where a limit matters.
                Return _realistic + _investigative + _artistic + _social + _enterprising + _conventional
            End Get
        End Property

        Public Property Realistic() As Int32
            Get
                Return _realistic
            End Get
            Set(ByVal value As Int32)
                _realistic = value
            End Set
        End Property

        Public Property Investigative() As Int32
            Get
                Return _investigative
            End Get
            Set(ByVal value As Int32)
                _investigative = value
            End Set
        End Property

        Public Property Artistic() As Int32
            Get
                Return _artistic
            End Get
            Set(ByVal value As Int32)
                _artistic = value
            End Set
        End Property

        Public Property Social() As Int32
            Get
                Return _social
            End Get
            Set(ByVal value As Int32)
                _social = value
            End Set
        End Property

        Public Property Enterprising() As Int32
            Get
                Return _enterprising
            End Get
            Set(ByVal value As Int32)
                _enterprising = value
            End Set
        End Property

        Public Property Conventional() As Int32
            Get
                Return _conventional
            End Get
            Set(ByVal value As Int32)
                _conventional = value
            End Set
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

            ' Each call builds a fresh enumerator, so separate loops over one personality do not
            ' share position.
            Return New RIASECEnumerator(Me)

        End Function

        Public Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of Int32) Implements System.Collections.Generic.IEnumerable(Of Int32).GetEnumerator

            Return New RIASECEnumerator(Me)

        End Function

        Public ReadOnly Property Count() As Int32
            Get
                ' Fixed at six; the priority constructor's loop depends on this.
                Return 6
            End Get
        End Property


        ''' <summary>
        ''' Valid indexes are 0 to 5. Anything else throws InvalidOperationException on both get and
        ''' set.
        ''' </summary>
        Default Public Property Item(ByVal index As Int32) As Int32
            Get
                Select Case index
                    Case 0
                        Return _realistic
                    Case 1
                        Return _investigative
                    Case 2
                        Return _artistic
                    Case 3
                        Return _social
                    Case 4
                        Return _enterprising
                    Case 5
                        Return _conventional
                    Case Else
                        Throw New InvalidOperationException
                End Select
            End Get
            Set(ByVal value As Int32)
                Select Case index
                    Case 0
                        _realistic = value
                    Case 1
                        _investigative = value
                    Case 2
                        _artistic = value
                    Case 3
                        _social = value
                    Case 4
                        _enterprising = value
                    Case 5
                        _conventional = value
                    Case Else
                        Throw New InvalidOperationException
                End Select
            End Set
        End Property

    End Class

#End Region

#Region "Survivor Class"

    ''' <summary>
    ''' Represents a survivor in the game.
    ''' </summary>
    <Core.GameObject()> _
    Partial Public Class Survivor
        Inherits BattleManager.Entity
#Region "Object Variables"

#Region "Primary Survivor Properties"

#End Region

#Region "Personal Details"

#End Region

#Region "Location and Drawing"

#End Region

#Region "Demographic"

#End Region

#Region "Generic Status"

#End Region

#Region "Item Management"

#End Region

#Region "Deprecated"

#End Region


        ' Optimization
        Private _locationCached As Boolean
        ''' <summary>
        ''' Paired with the _locationCached flag declared just above it; neither field is read or
        ''' written by the code here.
        ''' </summary>
        Private _cachedLocation As LocationManager.Location

#End Region

    End Class

#End Region


End Class
