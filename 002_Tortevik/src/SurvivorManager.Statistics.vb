' Computes survivors' four core statistics (vigour, acumen, wits and grit) and skill levels, and
' holds collections of relationships and survivors. Each Stat starts from a base value, adds its
' named flat modifiers, and then, if its statistics object has an owning survivor, scales the
' total by a factor that enabled injury effects on that survivor reduce. A skill reads the ratings
' of up to three stats, weights them by its split mode and maps the weighted total to a level,
' capped at Competent unless the skill is trained. RelationshipCollection looks up pairs in either
' order, and SurvivorCollection can be bound to a task so that removing survivors also clears
' their task items and temporary task values.
Option Explicit On

Partial Public Class SurvivorManager

#Region "SUBCLASSES"

	Partial Public Class Survivor : Inherits BattleManager.Entity
        ''' <summary>
        ''' Three states that separate an infection the survivor is unaware of from one that has
        ''' been noticed.
        ''' </summary>
        Public Enum InfectionNoticedStates
            None
            UnnoticedInfection
            NoticedInfection
        End Enum

        ''' <summary>
        ''' Severity scale that runs from None up to Fatal in declaration order, so the underlying
        ''' values rise with severity.
        ''' </summary>
        Public Enum ZombieInfectionLevels
            None
            VeryLow
            Low
            Medium
            High
            VeryHigh
            Fatal
        End Enum

        Partial Public Class SurvivorSkills
            Partial Public Class Skill
                ''' <summary>
                ''' The digits give the percentage weight of the first, second and third stat. The
                ''' first three modes apply only to two-stat skills and the rest only to three-stat
                ''' skills, because BaseLevel reads each group in a separate branch.
                ''' </summary>
                Public Enum SplitModes
                    Split_75_25
                    Split_50_50
                    Split_60_40
                    Split_60_30_10
                    Split_70_15_15
                    Split_50_25_25
                    Split_40_40_20
                    Split_34_33_33
                End Enum
                ''' <summary>
                ''' Starts at 1, so Unskilled is 1 and Expert is 6.
                ''' </summary>
                Public Enum SkillLevel
                    Unskilled = 1
                    Novice
                    Competent
                    Skilled
                    Proficent
                    Expert
                End Enum

                ''' <summary>
                ''' Derives the level from the weighted ratings of the skill's stats. Only the case
                ''' with stat 1 set and no later stat missing before a set one is handled: with stat
                ''' 1 missing, or stat 2 missing while stat 3 is set, no branch matches, t stays 0
                ''' and the result is Unskilled.
                ''' </summary>
                Public ReadOnly Property BaseLevel As SkillLevel
                    Get
                        Dim s As SkillLevel
                        Dim t As Integer = 0
                        ' A one-stat skill uses the full rating with no weighting.
                        If _stat1 IsNot Nothing And _stat2 Is Nothing And _stat3 Is Nothing Then
                            t = Me.GetRatingForStat(_stat1.Full)
                        ElseIf _stat1 IsNot Nothing And _stat2 IsNot Nothing And _stat3 Is Nothing Then
                            ' These values are the fallback weights for two stats when SplitMode
                            ' names a three-stat mode, because no Case below matches it.
                            Dim stat1Modifier As Single = 0.75F 'how much relative weight each stat has (1.0 = 100%, 0.5 = 50%)
                            Dim stat2Modifier As Single = 0.25F
                            Select Case SplitMode
                                Case SplitModes.Split_75_25
                                    stat1Modifier = 0.75F
                                    stat2Modifier = 0.25F
                                Case SplitModes.Split_60_40
                                    stat1Modifier = 0.6F
                                    stat2Modifier = 0.4F
                                Case SplitModes.Split_50_50
                                    stat1Modifier = 0.5F
                                    stat2Modifier = 0.5F
                            End Select
                            ' CInt rounds to the nearest integer, with halves going to the even
                            ' number, after each weighted product. For Split_60_40 with ratings 70
                            ' and 50 this gives 42 + 20 = 62, which is Skilled.
                            Dim rs1 = CInt(GetRatingForStat(_stat1.Full) * stat1Modifier)
                            Dim rs2 = CInt(GetRatingForStat(_stat2.Full) * stat2Modifier)
                            t = rs1 + rs2
                        ElseIf _stat1 IsNot Nothing And _stat2 IsNot Nothing And _stat3 IsNot Nothing Then
                            ' Any two-stat mode falls through the Select below and leaves these
                            ' 50/25/25 defaults in place.
                            Dim stat1Modifier As Single = 0.5F 'how much relative weight each stat has (1.0 = 100%, 0.5 = 50%)
                            Dim stat2Modifier As Single = 0.25F
                            Dim stat3Modifier As Single = 0.25F
                            Select Case SplitMode
                                Case SplitModes.Split_50_25_25
                                    stat1Modifier = 0.5F
                                    stat2Modifier = 0.25F
                                    stat3Modifier = 0.25F
                                Case SplitModes.Split_70_15_15
                                    stat1Modifier = 0.7F
                                    stat2Modifier = 0.15F
                                    stat3Modifier = 0.15F
                                Case SplitModes.Split_60_30_10
                                    stat1Modifier = 0.6F
                                    stat2Modifier = 0.3F
                                    stat3Modifier = 0.1F
                                Case SplitModes.Split_40_40_20
                                    stat1Modifier = 0.4F
                                    stat2Modifier = 0.4F
                                    stat3Modifier = 0.2F
                                Case SplitModes.Split_34_33_33
                                    stat1Modifier = 0.34F
                                    stat2Modifier = 0.33F
                                    stat3Modifier = 0.33F
                            End Select
                            ' Example with Split_70_15_15 and ratings 80, 60 and 40: 56 + 9 + 6 =
                            ' 71, which maps to Skilled.
                            Dim rs1 = CInt(GetRatingForStat(_stat1.Full) * stat1Modifier)
                            Dim rs2 = CInt(GetRatingForStat(_stat2.Full) * stat2Modifier)
                            Dim rs3 = CInt(GetRatingForStat(_stat3.Full) * stat3Modifier)
                            t = rs1 + rs2 + rs3
                        End If
                        ' Bands: 90 and up is Expert, 80–89 Proficent, 60–79 Skilled, 40–59
                        ' Competent, 20–39 Novice, and anything below 20, including a negative
                        ' total, is Unskilled.
                        Select Case t
                            Case Is >= 90
                                s = SkillLevel.Expert
                            Case Is >= 80
                                s = SkillLevel.Proficent
                            Case Is >= 60
                                s = SkillLevel.Skilled
                            Case Is >= 40
                                s = SkillLevel.Competent
                            Case Is >= 20
                                s = SkillLevel.Novice
                            Case Else
                                s = SkillLevel.Unskilled
                        End Select
                        ' An untrained skill is capped at Competent whatever its rating. The 62
                        ' from the two-stat example would drop to Competent here.
                        If Not _trained Then
                            Select Case s
                                Case SkillLevel.Skilled, SkillLevel.Proficent, SkillLevel.Expert
                                    s = SkillLevel.Competent
                            End Select
                        End If
                        Return s
                    End Get
                End Property

                ''' <summary>
                ''' Returns the same value as BaseLevel. No other adjustment is applied.
                ''' </summary>
                Public ReadOnly Property Full As SkillLevel
                    Get
                        Return Me.BaseLevel
                    End Get
                End Property

            End Class

        End Class
        ''' <summary>
        ''' Enumeration, the indexer and GetStatNameForIndex all use the same order: 0 vigour, 1
        ''' acumen, 2 wits, 3 grit.
        ''' </summary>
        Public Class SurvivorStatistics : Implements IEnumerable(Of Survivor.SurvivorStatistics.Stat)
            ''' <summary>
            ''' Stats consult this owner for injuries and pain suppression. While it is Nothing,
            ''' every stat is just base plus flat modifiers, floored at 1.
            ''' </summary>
            Public OwnerSurvivor As Survivor = Nothing
            ''' <summary>
            ''' Each Stat keeps a reference back to this object and an id string. GetStatWithMods
            ''' matches injury effects on that id, so the id must stay one of these four lowercase
            ''' names.
            ''' </summary>
            Private _vigour As New SurvivorStatistics.Stat(Me, "vigour")
            Private _wits As New SurvivorStatistics.Stat(Me, "wits")
            Private _grit As New SurvivorStatistics.Stat(Me, "grit")
            Private _acumen As New SurvivorStatistics.Stat(Me, "acumen")

            ''' <summary>
            ''' Shows the modified (Full) values, not the base values.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return "V: " & _vigour.Full.ToString() & " | A: " & _acumen.Full.ToString() & " | W: " & _wits.Full.ToString() & " | G: " & _grit.Full.ToString()
            End Function
            ''' <summary>
            ''' Writes only the base values, in the order vigour, acumen, wits, grit, which is the
            ''' order FromXML passes to the constructor. Modifiers and the owner are not written.
            ''' </summary>
            Public Function ToXML() As String
                Return _vigour.BaseValue & "," & _acumen.BaseValue & "," & _wits.BaseValue & "," & _grit.BaseValue
            End Function

            ''' <summary>
            ''' The result is returned through the ByRef parameter, with no owner set, so the caller
            ''' must assign OwnerSurvivor before injuries can affect it. Fewer than four fields, or
            ''' a field that is not numeric, throws.
            ''' </summary>
            Public Shared Sub FromXML(ByVal state As String, ByRef gameObject As Object)
                Dim s() As String
                s = state.Split(","c)
                gameObject = New SurvivorStatistics(CInt(s(0)), CInt(s(1)), CInt(s(2)), CInt(s(3)))
            End Sub


#Region "ENUMERABLE IMPLEMENTATION"

            ' Returns a typesafe enumerator for this class.
            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of SurvivorStatistics.Stat) Implements System.Collections.Generic.IEnumerable(Of SurvivorStatistics.Stat).GetEnumerator
                ' Each call returns a fresh enumerator positioned before the first stat.
                Return New VAWGEnumerator(Me)
            End Function

            ' Legacy IEnumerable implementation.
            Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return New VAWGEnumerator(Me)
            End Function

            ' Enumerators are nested classes that have intimate knowledge of the
            ' underlying object structure. This typically gives better performance
            ' than methods that work via public members
            Public Class VAWGEnumerator : Implements IEnumerator(Of SurvivorStatistics.Stat)
                Private _stats As SurvivorStatistics
                ''' <summary>
                ''' -1 means before the first element. MoveNext advances it before Current is read.
                ''' </summary>
                Private position As Integer = -1
                Private disposedValue As Boolean

                Sub New(ByVal s As SurvivorStatistics)
                    _stats = s
                End Sub

                ''' <summary>
                ''' The position keeps increasing after the end, so every call after the fourth
                ''' returns False until Reset.
                ''' </summary>
                Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                    position += 1
                    Return (position < 4)
                End Function

                Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                    position = -1
                End Sub

                Public ReadOnly Property Current() As SurvivorStatistics.Stat Implements System.Collections.Generic.IEnumerator(Of SurvivorStatistics.Stat).Current
                    Get
                        ' Reads through the public properties at the moment of access, so a stat
                        ' replaced during enumeration is the one returned.
                        Select Case position
                            Case 0
                                Return _stats.Vigour
                            Case 1
                                Return _stats.Acumen
                            Case 2
                                Return _stats.Wits
                            Case 3
                                Return _stats.Grit
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    End Get
                End Property

                ' Legacy IEnumerator implementation.
                Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                    Get
                        Select Case position
                            Case 0
                                Return _stats.Vigour
                            Case 1
                                Return _stats.Acumen
                            Case 2
                                Return _stats.Wits
                            Case 3
                                Return _stats.Grit
                            Case Else
                                Throw New InvalidOperationException
                        End Select
                    End Get
                End Property

                ' IDisposable Support
                Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                    ' Nothing is held that needs releasing. Only the disposed flag changes.
                    If Not Me.disposedValue Then
                        If disposing Then
                        End If
                    End If
                    Me.disposedValue = True
                End Sub

#Region " IDisposable Support "
                ' Do not change or add Overridable to these methods.
                ' Put cleanup code in Dispose(ByVal disposing As Boolean).
                Public Sub Dispose() Implements System.IDisposable.Dispose
                    Dispose(True)
                    GC.SuppressFinalize(Me)
                End Sub
#End Region

            End Class
#End Region

            ''' <summary>
            ''' Uses the same index order as the indexer, but throws a plain Exception rather than
            ''' InvalidOperationException for indexes outside 0–3.
            ''' </summary>
            Public Shared Function GetStatNameForIndex(ByVal index As Integer) As String
                Select Case index
                    Case 0
                        Return "Vigour"
                    Case 1
                        Return "Acumen"
                    Case 2
                        Return "Wits"
                    Case 3
                        Return "Grit"
                    Case Else
                        Dim ex As New Exception("Invalid stat index (0-3 only).")
                        Throw ex
                End Select
            End Function

            ''' <summary>
            ''' Fixed at four, which matches the enumerator's stop condition and the indexer's valid
            ''' range.
            ''' </summary>
            Public ReadOnly Property Count() As Integer
                Get
                    Return 4
                End Get
            End Property

            ''' <summary>
            ''' Setting a slot stores the given Stat object as it is. The new Stat keeps its own
            ''' parent and id, so an id that does not match the slot changes which injury effects it
            ''' picks up.
            ''' </summary>
            Default Public Property Item(ByVal index As Integer) As SurvivorManager.Survivor.SurvivorStatistics.Stat
                Get
                    Select Case index
                        Case 0
                            Return _vigour
                        Case 1
                            Return _acumen
                        Case 2
                            Return _wits
                        Case 3
                            Return _grit
                        Case Else
                            Throw New InvalidOperationException()
                    End Select
                End Get
                Set(ByVal value As SurvivorManager.Survivor.SurvivorStatistics.Stat)
                    Select Case index
                        Case 0
                            _vigour = value
                        Case 1
                            _acumen = value
                        Case 2
                            _wits = value
                        Case 3
                            _grit = value
                        Case Else
                            Throw New InvalidOperationException()
                    End Select
                End Set
            End Property

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Arguments come in the order vigour, acumen, wits, grit, which matches ToXML and
            ''' FromXML. The Stat fields already exist from their initializers, so only their base
            ''' values are set here.
            ''' </summary>
            Public Sub New(ByVal vigour As Integer, ByVal acumen As Integer, ByVal wits As Integer, ByVal grit As Integer, Optional ByVal s As Survivor = Nothing)
                _grit.BaseValue = grit
                _acumen.BaseValue = acumen
                _wits.BaseValue = wits
                _vigour.BaseValue = vigour
                OwnerSurvivor = s
            End Sub

            ''' <summary>
            ''' Scales every base value by modifier and rounds down. For example, grit 15 with
            ''' modifier 0.7 gives Floor(10.5) = 10. This overload does not set OwnerSurvivor.
            ''' </summary>
            Public Sub New(ByVal vigour As Integer, ByVal acumen As Integer, ByVal wits As Integer, ByVal grit As Integer, ByVal modifier As Single)
                ' A zero modifier is treated as 1 so that zero does not wipe out every stat.
                ' Negative or other values are used as given.
                If modifier = 0 Then modifier = 1
                ' Math.Floor returns a Double whose value is already whole, and it is converted
                ' implicitly to the Integer base value.
                _grit.BaseValue = Math.Floor(grit * modifier)
                _acumen.BaseValue = Math.Floor(acumen * modifier)
                _wits.BaseValue = Math.Floor(wits * modifier)
                _vigour.BaseValue = Math.Floor(vigour * modifier)
            End Sub

            Public Property Vigour As Stat
                Get
                    Return _vigour
                End Get
                Set(ByVal value As Stat)
                    _vigour = value
                End Set
            End Property
            Public Property Wits As Stat
                Get
                    Return _wits
                End Get
                Set(ByVal value As Stat)
                    _wits = value
                End Set
            End Property
            Public Property Acumen As Stat
                Get
                    Return _acumen
                End Get
                Set(ByVal value As Stat)
                    _acumen = value
                End Set
            End Property
            Public Property Grit As Stat
                Get
                    Return _grit
                End Get
                Set(ByVal value As Stat)
                    _grit = value
                End Set
            End Property


            Public Class Stat
                ''' <summary>
                ''' The unmodified base value. GetStatWithMods adds flat modifiers to it and applies
                ''' injury scaling.
                ''' </summary>
                Private _value As Integer = 0

                ''' <summary>
                ''' Keyed by modifier name, so each name holds at most one modifier and enumeration
                ''' follows the sorted key order.
                ''' </summary>
                Private _modifiers As New SortedList(Of String, StatModifier)

                ''' <summary>
                ''' A named flat adjustment. Only Modifier is used in the stat calculation shown
                ''' here.
                ''' </summary>
                Public Class StatModifier
#Region "MAKE OBSOLETE"
                    Private _Name As String
                    Private _Duration As Integer
                    Private _Modifier As Integer

                    Public Sub New(ByVal modName As String, ByVal modDuration As Integer, ByVal statMod As Integer)
                        With Me
                            .Name = modName
                            .Duration = modDuration
                            .Modifier = statMod
                        End With
                    End Sub


                    Property Name As String
                        Get
                            Return _Name
                        End Get
                        Set(ByVal value As String)
                            _Name = value
                        End Set
                    End Property

                    Property Duration As Integer
                        Get
                            Return _Duration
                        End Get
                        Set(ByVal value As Integer)
                            _Duration = value
                        End Set
                    End Property

                    Property Modifier As Integer
                        Get
                            Return _Modifier
                        End Get
                        Set(ByVal value As Integer)
                            _Modifier = value
                        End Set
                    End Property
#End Region
                End Class

                ''' <summary>
                ''' Gives access to OwnerSurvivor when injury effects are applied. It must not be
                ''' Nothing when Full is read, because GetStatWithMods reads _parent.OwnerSurvivor
                ''' without a check.
                ''' </summary>
                Private _parent As Survivor.SurvivorStatistics = Nothing
                ''' <summary>
                ''' Compared against the lowercase names "vigour", "acumen", "wits" and "grit" to
                ''' choose which injury effect type applies to this stat.
                ''' </summary>
                Private _id As String = ""

                Public Sub New(ByVal parent As Survivor.SurvivorStatistics, ByVal id As String)
                    _parent = parent
                    _id = id
                End Sub

                ''' <summary>
                ''' Re-adding an existing name replaces it, so modifiers with the same name do not
                ''' stack. Removing first avoids the duplicate-key exception that SortedList.Add
                ''' raises.
                ''' </summary>
                Public Sub AddModifier(ByVal name As String, ByVal duration As Integer, ByVal statMod As Integer)
                    If _modifiers.ContainsKey(name) Then _modifiers.Remove(name)
                    _modifiers.Add(name, New StatModifier(name, duration, statMod))
                End Sub

                ''' <summary>
                ''' Removing a name that is not present does nothing and raises no error.
                ''' </summary>
                Public Sub RemoveModifier(ByVal name As String)
                    _modifiers.Remove(name)
                End Sub
                ''' <summary>
                ''' Exposes the live list, so changes made through it affect Full straight away.
                ''' Assigning a new list replaces all modifiers at once.
                ''' </summary>
                Public Property Modifiers As SortedList(Of String, StatModifier)
                    Get
                        Return _modifiers
                    End Get
                    Set(ByVal value As SortedList(Of String, StatModifier))
                        _modifiers = value
                    End Set
                End Property

                Public Property BaseValue As Integer
                    Get
                        Return _value
                    End Get
                    Set(ByVal value As Integer)
                        _value = value
                    End Set
                End Property

                ''' <summary>
                ''' GetStatWithMods already returns an Integer, so this gives the same value as
                ''' Full.
                ''' </summary>
                Public ReadOnly Property ToInteger As Integer
                    Get
                        Return Convert.ToInt32(GetStatWithMods())
                    End Get
                End Property

                ''' <summary>
                ''' Recomputed on every read from the current modifiers and injuries. Nothing is
                ''' cached.
                ''' </summary>
                Public ReadOnly Property Full As Integer
                    Get
                        Return GetStatWithMods()
                    End Get
                End Property
                ''' <summary>
                ''' Result = Max(1, CInt((base + sum of flat modifiers) × condition factor)).
                ''' Example: base 50, modifiers +10, and one enabled vigour effect of 0.3 with pain
                ''' suppression magnitude 0.5 give a factor of 1 − 0.15 = 0.85, so CInt(60 × 0.85) =
                ''' 51.
                ''' </summary>
                Private Function GetStatWithMods() As Integer
                    Dim modifier As Integer = 0
                    Dim conditionModifiers As Single = 1.0F

                    ' Flat modifiers are summed before scaling, so the injury factor also shrinks
                    ' positive bonuses.
                    For Each sm In _modifiers.Values
                        modifier += sm.Modifier
                    Next

                    ' Without an owner the factor stays 1.0 and only the flat modifiers apply.
                    If Not _parent.OwnerSurvivor Is Nothing Then
                        Dim painMod As Single = 1.0F
                        ' While pain suppression is active, each injury penalty is multiplied by
                        ' the suppression magnitude instead of 1.
                        If _parent.OwnerSurvivor.PainSuppressedTime > 0 Then
                            painMod = _parent.OwnerSurvivor.PainSuppressedMagnitude
                        End If
                        ' Penalties from all enabled matching effects across all injuries add up.
                        ' A disabled effect contributes nothing.
                        For Each i_l As Injury In _parent.OwnerSurvivor.Injuries
                            For Each i_e In i_l.InjuryEffects
                                If i_e.Enabled Then
                                    ' Only the effect type that matches this stat's id is applied,
                                    ' so for example a VigourModifier effect reduces only the
                                    ' vigour stat.
                                    If i_e.InjuryEffect = Injury.InjuryEffect.InjuryEffectTypes.VigourModifier And _id = "vigour" Then
                                        conditionModifiers -= (i_e.GetModifier * painMod)
                                    ElseIf i_e.InjuryEffect = Injury.InjuryEffect.InjuryEffectTypes.AcumenModifier And _id = "acumen" Then
                                        conditionModifiers -= (i_e.GetModifier * painMod)
                                    ElseIf i_e.InjuryEffect = Injury.InjuryEffect.InjuryEffectTypes.WitsModifier And _id = "wits" Then
                                        conditionModifiers -= (i_e.GetModifier * painMod)
                                    ElseIf i_e.InjuryEffect = Injury.InjuryEffect.InjuryEffectTypes.GritModifier And _id = "grit" Then
                                        conditionModifiers -= (i_e.GetModifier * painMod)
                                    End If
                                End If
                            Next
                        Next
                        'cap it between 0 and 100% - ensures there is always a trickle (so can never be completely useless)
                        conditionModifiers = HelperFunctions.Clamp(conditionModifiers, 1.0, 0.0)
                    End If
                    ' CInt rounds to the nearest integer, with halves going to the even number,
                    ' rather than truncating.
                    Dim f As Integer = CInt((_value + modifier) * conditionModifiers)
                    ' The result is at least 1, even when the flat modifiers push the total to
                    ' zero or below.
                    Return Math.Max(1, f)
                End Function

                Public Overrides Function ToString() As String
                    Return Me.Full.ToString()
                End Function

                ''' <summary>
                ''' Starts at 1, unlike StatisticsLevels below, which starts at 0.
                ''' </summary>
                Public Enum StatLevel
                    Abysmal = 1
                    Poor
                    Mediocre
                    Average
                    Good
                    Great
                    Excellent
                    Heroic
                End Enum
                ''' <summary>
                ''' Eleven levels with implicit values from 0 (Hopeless) to 10 (Superhuman).
                ''' </summary>
                Public Enum StatisticsLevels
                    Hopeless
                    Abysmal
                    Poor
                    Mediocre
                    Average
                    Decent
                    Good
                    Great
                    Excellent
                    Heroic
                    Superhuman
                End Enum

            End Class

        End Class


        ''' <summary>
        ''' Adds no members to the battle damage result. It only gives the type a survivor-specific
        ''' name.
        ''' </summary>
        Public Class DamageResult : Inherits BattleManager.DamageResult

        End Class
        Public Enum DeathCauses
            None
            ZombieAttack
            ZombieInfection
            Injuries
            Starvation
            Concussion
        End Enum
        ''' <summary>
        ''' Explicit values 0–5, so the levels can be compared or used as numbers in order.
        ''' </summary>
        Public Enum ExertionLevels
            None = 0
            Tiny = 1
            Small = 2
            Moderate = 3
            Large = 4
            Extreme = 5
        End Enum

        Public Enum BreachingStates
            None
            JustBreached
            BreachedLastTurn
        End Enum
    End Class
#End Region

#Region "SOCIAL"
    ''' <summary>
    ''' Relationships are unordered pairs: lookups match a pair whichever survivor is given first.
    ''' Add does not check for an existing pair, so duplicates are possible and lookups return the
    ''' earliest one.
    ''' </summary>
    Public Class RelationshipCollection
        Private _internalList As New List(Of Relationship)
        Public Sub Add(ByVal item As Relationship)
            _internalList.Add(item)
        End Sub

        Public Sub Clear()
            _internalList.Clear()
        End Sub

        Public Function Contains(ByVal item As Relationship) As Boolean
            Return _internalList.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As Relationship, ByVal arrayIndex As Integer)
            _internalList.CopyTo(array, arrayIndex)
        End Sub

        ' The number of elements contained in the collection.
        Public ReadOnly Property Count() As Integer
            Get
                Return _internalList.Count
            End Get
        End Property

        Public Function Remove(ByVal item As Relationship) As Boolean
            Return _internalList.Remove(item)
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Relationship)
            Return _internalList.GetEnumerator()
        End Function

        Public Function IndexOf(ByVal item As Relationship) As Integer
            Return _internalList.IndexOf(item)
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal item As Relationship)
            _internalList.Insert(index, item)
        End Sub

        ''' <summary>
        ''' Getting returns Nothing when the pair is absent. Setting replaces the pair's existing
        ''' entry in place or appends the new value when there is none.
        ''' </summary>
        Public Default Property Item(ByVal survivor1 As Survivor, ByVal survivor2 As Survivor) As Relationship
            Get
                Return Me.GetRelationship(survivor1, survivor2)
            End Get
            Set(ByVal value As Relationship)
                Dim oldRS As Relationship
                Dim rsIndex As Integer
                oldRS = Me.GetRelationship(survivor1, survivor2)
                rsIndex = Me._internalList.IndexOf(oldRS)
                ' IndexOf(Nothing) is -1 when there is no stored relationship for the pair, so
                ' this branch appends.
                If rsIndex < 0 Then
                    Me._internalList.Add(value)
                Else
                    Me._internalList(rsIndex) = value
                End If
            End Set
        End Property

        Public Sub RemoveAt(ByVal index As Integer)
            _internalList.RemoveAt(index)
        End Sub

        Public Function GetEnumerator1() As System.Collections.IEnumerator
            Return _internalList.GetEnumerator()
        End Function

        Public Function ContainsRelationship(ByVal survivor1 As Survivor, ByVal survivor2 As Survivor) As Boolean
            Return Me.GetRelationship(survivor1, survivor2) IsNot Nothing
        End Function

        ''' <summary>
        ''' Linear scan that compares survivors by reference. It returns the first relationship
        ''' linking the two survivors in either direction, or Nothing.
        ''' </summary>
        Public Function GetRelationship(ByVal survivor1 As Survivor, ByVal survivor2 As Survivor) As Relationship
            For Each rs In _internalList
                Dim _a As Survivor
                Dim _b As Survivor
                _a = rs.FirstSurvivor
                _b = rs.SecondSurvivor
                If (_a Is survivor1 And _b Is survivor2) Or (_a Is survivor2 And _b Is survivor1) Then
                    Return rs
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Lists each distinct survivor that appears in any relationship, in the order first seen.
        ''' </summary>
        Public Function ToList() As List(Of Survivor)
            Dim l As New List(Of Survivor)
            For Each rs In _internalList
                If Not l.Contains(rs.FirstSurvivor) Then l.Add(rs.FirstSurvivor)
                If Not l.Contains(rs.SecondSurvivor) Then l.Add(rs.SecondSurvivor)
            Next
            Return l
        End Function

    End Class

#End Region

    Partial Public Class SurvivorCollection : Implements IList(Of Survivor)
        ''' <summary>
        ''' Order matters for the pronoun helpers, which read the first element, and for SortBy,
        ''' which returns its result as a new collection.
        ''' </summary>
        Private _internalList As List(Of Survivor)

        'Allows safe "RemoveTaskItems" on the container task, after they are cleared.
        Private _containerTask As TaskManager.Task = Nothing
        Public Sub New()
            _internalList = New List(Of Survivor)()
        End Sub

        ''' <summary>
        ''' Copies the given survivors without binding a container task, so removals from this
        ''' collection do no task cleanup.
        ''' </summary>
        Public Sub New(ByVal Survivors As IEnumerable(Of Survivor))
            _internalList = New List(Of Survivor)(Survivors)
        End Sub

        ''' <summary>
        ''' Binds the collection to a task, so Clear, Remove and RemoveAt strip that task's items
        ''' and temporary values from each survivor they remove.
        ''' </summary>
        Public Sub New(ByVal containerTask As TaskManager.Task)
            _internalList = New List(Of Survivor)()
            _containerTask = containerTask
        End Sub

        ''' <summary>
        ''' An empty collection counts as all dead.
        ''' </summary>
        Public ReadOnly Property AllDead() As Boolean
            Get
                For Each s In _internalList
                    If s.Dead = False Then Return False
                Next
                Return True
            End Get
        End Property

#Region "Internal List"
        Public Sub Add(ByVal item As Survivor) Implements ICollection(Of Survivor).Add
            _internalList.Add(item)
        End Sub

        Public Sub AddRange(ByVal collection As IEnumerable(Of Survivor))
            _internalList.AddRange(collection)
        End Sub

        ''' <summary>
        ''' Cleanup must run before the list is emptied, because it walks the current members.
        ''' </summary>
        Public Sub Clear() Implements ICollection(Of Survivor).Clear
            If Me._containerTask IsNot Nothing Then
                For Each s In _internalList
                    s.Items.RemoveTaskItems()
                    s.ClearTemporaryTaskValues(Me._containerTask)
                Next
            End If
            _internalList.Clear()
        End Sub

        Public Function Remove(ByVal item As Survivor) As Boolean Implements ICollection(Of Survivor).Remove
            ' The cleanup runs before the removal, so it is applied to the item even if it turns
            ' out not to be in the list.
            If Me._containerTask IsNot Nothing Then
                item.Items.RemoveTaskItems()
                item.ClearTemporaryTaskValues(Me._containerTask)
            End If
            Return _internalList.Remove(item)
        End Function

        ''' <summary>
        ''' The survivor is looked up by index for cleanup before the removal shifts the indexes.
        ''' </summary>
        Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of Survivor).RemoveAt
            If Me._containerTask IsNot Nothing Then
                Me._internalList(index).Items.RemoveTaskItems()
                Me._internalList(index).ClearTemporaryTaskValues(_containerTask)
            End If
            _internalList.RemoveAt(index)
        End Sub

        Public Function Contains(ByVal item As Survivor) As Boolean Implements ICollection(Of Survivor).Contains
            Return _internalList.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As Survivor, ByVal arrayIndex As Integer) Implements ICollection(Of Survivor).CopyTo
            _internalList.CopyTo(array, arrayIndex)
        End Sub

        ' The number of elements contained in the ICollection.
        Public ReadOnly Property Count() As Integer Implements ICollection(Of Survivor).Count
            Get
                Return _internalList.Count
            End Get
        End Property

        ' A ICollection is never readonly in generic, so we return
        ' false.
        Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of Survivor).IsReadOnly
            Get
                Return False
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Sum of each member's maximum carrying capacity, which is 0 for an empty collection.
        ''' </summary>
        Public Function GetMaximumCarryingWeight() As Single
            Dim weight As Single = 0
            For Each s In Me._internalList
                weight += s.MaximumCarryingCapacity
            Next
            Return weight
        End Function

        ''' <summary>
        ''' The pronoun helpers return an empty string for no members, the plural form for two or
        ''' more, and for one member the male form only when Gender is Male and the female form
        ''' otherwise.
        ''' </summary>
        Public Function HeSheThey() As String
            Select Case _internalList.Count
                Case 0
                    Return ""
                Case 1
                    If _internalList(0).Gender = Gender.Male Then
                        Return "He"
                    Else
                        Return "She"
                    End If
                Case Else
                    Return "They"
            End Select
        End Function


        Public Function HisHerTheir() As String
            Select Case _internalList.Count
                Case 0
                    Return ""
                Case 1
                    If _internalList(0).Gender = Gender.Male Then
                        Return "His"
                    Else
                        Return "Her"
                    End If
                Case Else
                    Return "Their"
            End Select
        End Function


        Public Function HimHerThem() As String
            Select Case _internalList.Count
                Case 0
                    Return ""
                Case 1
                    If _internalList(0).Gender = Gender.Male Then
                        Return "Him"
                    Else
                        Return "Her"
                    End If
                Case Else
                    Return "Them"
            End Select
        End Function


        ''' <summary>
        ''' useContraction switches each form to its contracted version, for example "They are"
        ''' becomes "They're".
        ''' </summary>
        Public Function HeIsSheIsTheyAre(Optional ByVal useContraction As Boolean = False) As String
            Select Case _internalList.Count
                Case 0
                    Return ""
                Case 1
                    If _internalList(0).Gender = Gender.Male Then
                        If useContraction Then
                            Return "He's"
                        Else
                            Return "He is"
                        End If
                    Else
                        If useContraction Then
                            Return "She's"
                        Else
                            Return "She is"
                        End If
                    End If
                Case Else
                    If useContraction Then
                        Return "They're"
                    Else
                        Return "They are"
                    End If
            End Select
        End Function


        ''' <summary>
        ''' Returns a new, sorted collection and leaves this one unchanged. Ascending uses
        ''' NormalComparer and Descending uses ReverseComparer, and both receive the sort method and
        ''' the task t.
        ''' </summary>
        Public Function SortBy(ByVal sortMethod As SortMethods, ByVal t As TaskManager.Task, Optional ByVal sortOrder As SortOrders = SortOrders.Descending) As SurvivorCollection
            ' The copy is bound to the same container task, so clearing or removing from the
            ' sorted result also runs the task cleanup on those survivors.
            Dim sl As New SurvivorCollection(Me._containerTask)
            ' The only case is Case Else, so every sort method goes through the same path and
            ' differs only in what the comparers are given.
            Select Case sortMethod
                Case Else
                    Dim ls As New List(Of Survivor)(Me._internalList)
                    ' A sortOrder other than these two leaves the copy in its original order.
                    Select Case sortOrder
                        Case SortOrders.Ascending
                            ls.Sort(New NormalComparer(sortMethod, t))
                        Case SortOrders.Descending
                            ls.Sort(New ReverseComparer(sortMethod, t))
                    End Select
                    sl.AddRange(ls)
            End Select
            Return sl
        End Function

        ''' <summary>
        ''' Averages the scores of relationships whose two survivors are both in this collection.
        ''' </summary>
        Public Function GetAverageRelationshipScore() As Single
            Dim total As Single = 0
            Dim counter As Integer = 0
            ' A lone survivor gets a fixed score of 10 and no relationship lookup.
            If Me._internalList.Count = 1 Then Return 10
            Dim stored As SurvivorManager.RelationshipCollection
            stored = SurvivorManager.Relationships
            ' In impromptu battle simulation the predictor store's relationships are used instead
            ' of the global ones.
            If BattleManager.ImpromptuBattleSimulationMode Then stored = BattleManager.PredictorStore.Relationships
            For Each r In stored
                ' Both ends must be members. A relationship with someone outside the group is
                ' ignored.
                If _internalList.Contains(r.FirstSurvivor) And _internalList.Contains(r.SecondSurvivor) Then
                    total += r.Score
                    counter += 1
                End If
            Next
            ' Example: pair scores of 4 and 8 inside a three-member group give (4 + 8) / 2 = 6.
            Return total / counter
        End Function

    End Class
End Class
