' Holds the records and helpers that turn a stored battle result into facts for the battle
' narrative and scale numbers during combat. BattleNarrativeParser reads its BattleResult to
' report barricade damage, zombies let through and damage grouped per survivor, and it defines
' records for a survivor's death and for the blow that killed a zombie. The three element classes
' sort by descending score for ranking rooms, zombies and survivors. BattleRelationshipHelper
' scales values by the average relationship score of a chosen group of survivors, which it works
' out once on first use. BattleStatisticsHelper stores a survivor's four stats, both whole and as
' tenths, and applies them to values, bonuses and grit rolls.
Imports Tortevik.LocationManager.Location
Imports Tortevik.ItemManager
Imports Tortevik.ZombieManager
Imports Tortevik.SurvivorManager
Imports Tortevik.GameManager.Collections
Partial Public Class BattleManager

    Partial Public Class BattleNarrativeParser
        ''' <summary>
        ''' The battle outcome that every query in this class reads; entrance queries index its
        ''' BarricadeResults and the damage groupings index its SurvivorBattleResults by survivor.
        ''' </summary>
        Private _br As BattleResult

        ''' <summary>
        ''' Immutable record of how one survivor died; all fields are set only through the
        ''' constructor.
        ''' </summary>
        Public Class SurvivorDeath
            Private _weaponUsed As Item = Nothing
            Private _killingInjury As Injury = Nothing
            Private _diedInRoom As Room = Nothing
            ''' <summary>
            ''' Held as Object because the killer can be of more than one type; callers check
            ''' TypeOfKiller and then read it through GetKiller.
            ''' </summary>
            Private _killer As Object = Nothing
            Private _survivor As Survivor

            Public ReadOnly Property WeaponUsed() As Item
                Get
                    Return _weaponUsed
                End Get
            End Property

            Public ReadOnly Property KillingInjury() As Injury
                Get
                    Return _killingInjury
                End Get
            End Property

            Public ReadOnly Property DiedInRoom() As Room
                Get
                    Return _diedInRoom
                End Get
            End Property

            Public Function GetKiller(Of T)() As T
                ' CType converts the stored killer to T at run time, so asking for a type the
                ' killer is not fails with a cast exception rather than returning Nothing.
                Return CType(_killer, T)
            End Function
            Public ReadOnly Property TypeOfKiller() As Type
                Get
                    ' Calls GetType on the stored killer, so it throws if the death was recorded
                    ' with Nothing as the killer.
                    Return _killer.GetType
                End Get
            End Property

            Public ReadOnly Property Survivor() As Survivor
                Get
                    Return _survivor
                End Get
            End Property

            Public Sub New(ByVal w As Item, ByVal inj As Injury, ByVal r As Room, ByVal k As Object, ByVal s As Survivor)
                _weaponUsed = w
                _killingInjury = inj
                _diedInRoom = r
                _killer = k
                _survivor = s
            End Sub
        End Class

        ''' <summary>
        ''' Immutable record of the hit that killed a zombie: which survivor, weapon and limb, and
        ''' how severe the limb damage was.
        ''' </summary>
        Public Class KillingBlow
            Private _killedZombie As Zombie
            Private _DealtBySurvivor As Survivor
            Private _weaponUsed As Item = Nothing
            Private _limbHit As Zombie.Limb = Nothing
            Private _damageMagnitude As BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude
            Public ReadOnly Property KilledZombie() As Zombie
                Get
                    Return _killedZombie
                End Get
            End Property

            Public ReadOnly Property DealtBySurvivor() As Survivor
                Get
                    Return _DealtBySurvivor
                End Get
            End Property

            Public ReadOnly Property WeaponUsed() As Item
                Get
                    Return _weaponUsed
                End Get
            End Property

            Public ReadOnly Property LimbHit() As Zombie.Limb
                Get
                    Return _limbHit
                End Get
            End Property

            Public ReadOnly Property DamageMagnitude() As BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude
                Get
                    Return _damageMagnitude
                End Get
            End Property

            Public Sub New(ByVal w As Item, ByVal l As Zombie.Limb, ByVal dm As BattleManager.DamageResult.LimbDamageResult.LimbDamageMagnitude, ByVal z As Zombie, ByVal s As Survivor)
                _weaponUsed = w
                _limbHit = l
                _damageMagnitude = dm
                _killedZombie = z
                _DealtBySurvivor = s
            End Sub
            ''' <summary>
            ''' Leaves every field at its default (Nothing, or the enum's zero value) for the
            ''' derived class.
            ''' </summary>
            Public Sub New()
                'this constructor is for derived Detachment blow class
            End Sub
        End Class

        ''' <summary>
        ''' Adds no members, so an instance carries only KillingBlow's default-initialised fields.
        ''' </summary>
        Public Class DetachmentBlow
            Inherits KillingBlow
            Public Sub New()
            End Sub
        End Class

        Public Function FindEntranceMostDamaged() As Entrance
            ' The ranked collection is read here only to test its count; the first entry is then
            ' taken from a second call, and Nothing is returned when no entrance is ranked.
            Dim e As ScoreCollection(Of Entrance) = Me.ListEntrancesByMostDamaged
            If e.Count > 0 Then Return Me.ListEntrancesByMostDamaged(0)
            Return Nothing
        End Function
        Public Function GetEntranceBarricadeStrengthDamage(ByVal entrance As Entrance) As Integer
            ' Damage is starting strength minus ending strength, so a barricade that went from 80
            ' to 55 reports 25; a barricade that ended stronger gives a negative number.
            Dim b As BarricadeResult = Me._br.BarricadeResults(entrance)
            Return b.StartingBarricadeStrength - b.EndingBarricadeStrength
        End Function
        Public Function GetEntranceZombiesPassedThrough(ByVal entrance As Entrance) As Integer
            Dim b As BarricadeResult = Me._br.BarricadeResults(entrance)
            Return b.ZombiesPassedThrough
        End Function
        Public Function GetTotalZombiesPassedThroughEntrances() As Integer
            Dim n As Integer = 0
            ' Adds ZombiesPassedThrough across all entrances; with no barricade results the total
            ' is 0.
            For Each b As BarricadeResult In Me._br.BarricadeResults.Values
                n += b.ZombiesPassedThrough
            Next
            Return n
        End Function
        ''' <summary>
        ''' Gathers the damage results recorded against this survivor's entry from both survivor and
        ''' zombie attackers into one list, survivor attacks first; the original collections are not
        ''' changed.
        ''' </summary>
        Private Function GroupDamageResultsFrom(ByVal s As Survivor) As List(Of DamageResult)
            Dim drs As New List(Of DamageResult)
            Dim sbr As BattleManager.SurvivorBattleResult = Me._br.SurvivorBattleResults(s)
            For Each dr As Survivor.DamageResult In sbr.AttacksFromSurvivorResults
                drs.Add(dr)
            Next
            For Each dr As Survivor.DamageResult In sbr.AttacksFromZombiesResults
                drs.Add(dr)
            Next
            Return drs
        End Function
        ''' <summary>
        ''' Gathers the results of this survivor's own attacks, on survivors first and then on
        ''' zombies; the list is typed as DamageResult so that both kinds fit in it.
        ''' </summary>
        Private Function GroupDamageResultsAgainst(ByVal s As Survivor) As List(Of DamageResult)
            Dim drs As New List(Of DamageResult)
            Dim sbr As BattleManager.SurvivorBattleResult = Me._br.SurvivorBattleResults(s)
            For Each dr As Survivor.DamageResult In sbr.AttacksAgainstSurvivorResults
                drs.Add(dr)
            Next
            For Each dr As Zombie.DamageResult In sbr.AttacksAgainstZombiesResults
                drs.Add(dr)
            Next
            Return drs
        End Function
    End Class

    Enum DefensePreferenceWeights
        None
        Ranged
        Melee
    End Enum

    Private Enum ValidRoomSearchType
        Survivors
        Zombies
    End Enum

    Private Enum ValidRoomSearchDirection
        Harder
        Easier
    End Enum

    Enum EnemyWeaponQualities
        Poor
        Average
        Good
        Excellent
    End Enum

    Public Enum ZombieBreachMagnitudes
        None
        Low
        Medium
        High
    End Enum

    ''' <summary>
    ''' Sort key for ranking candidate rooms; a new element starts at score 0 until the caller sets
    ''' it.
    ''' </summary>
    Public Class BestRoomElement
        Implements System.IComparable(Of BestRoomElement)

        Private _Room As Room
        Public Sub New()
            Score = 0
        End Sub

        Public Property Room() As Room
            Get
                Return _Room
            End Get
            Set(ByVal value As Room)
                _Room = value
            End Set
        End Property
        Private _Score As Integer
        Public Property Score() As Integer
            Get
                Return _Score
            End Get
            Set(ByVal value As Integer)
                _Score = value
            End Set
        End Property

        Public Function CompareTo(ByVal other As BestRoomElement) As Integer Implements System.IComparable(Of BestRoomElement).CompareTo
            ' The arguments are swapped so that a sort puts the highest score first: with scores 3
            ' and 7, the element with 7 comes before the one with 3.
            Return other.Score.CompareTo(Me.Score)
        End Function
    End Class

    Public Class ZombieElement
        Implements IComparable(Of ZombieElement)

        Public Sub New(ByVal z As Zombie, ByVal sc As Integer)
            Me.Score = sc
            Me.Zombie = z
        End Sub

        Private _Score As Integer
        Public Property Score() As Integer
            Get
                Return _Score
            End Get
            Set(ByVal value As Integer)
                _Score = value
            End Set
        End Property

        Private _Zombie As Zombie
        Public Property Zombie() As Zombie
            Get
                Return _Zombie
            End Get
            Set(ByVal value As Zombie)
                _Zombie = value
            End Set
        End Property

        Public Function CompareTo(ByVal other As ZombieElement) As Integer Implements System.IComparable(Of ZombieElement).CompareTo
            ' Reversed in the same way as BestRoomElement, so a sorted list of zombies runs from
            ' highest to lowest score.
            Return other.Score.CompareTo(Me.Score)
        End Function
    End Class

    Public Class SurvivorElement
        Implements System.IComparable(Of SurvivorElement)

        Public Sub New(ByVal s As Survivor, ByVal sc As Integer)
            Score = sc
            Survivor = s
        End Sub

        Private _Score As Integer
        Public Property Score() As Integer
            Get
                Return _Score
            End Get
            Set(ByVal value As Integer)
                _Score = value
            End Set
        End Property

        Private _Survivor As Survivor
        Public Property Survivor() As Survivor
            Get
                Return _Survivor
            End Get
            Set(ByVal value As Survivor)
                _Survivor = value
            End Set
        End Property

        Public Function CompareTo(ByVal other As SurvivorElement) As Integer Implements System.IComparable(Of SurvivorElement).CompareTo
            ' Reversed comparison, so sorting survivors puts the highest score first.
            Return other.Score.CompareTo(Me.Score)
        End Function
    End Class

    Public Class BattleRelationshipHelper

        ''' <summary>
        ''' The survivors whose relationships set the scaling; the constructor fills it once and
        ''' nothing in this class changes it afterwards.
        ''' </summary>
        Private involvedSurvivors As New SurvivorCollection
        Private minimumScaling As Single = 0.5F
        Private maximumScaling As Single = 1.0F

        ''' <summary>
        ''' NaN marks a score that has not been worked out yet; CalculateRelationshipScore replaces
        ''' it on first use and keeps that value for every later call.
        ''' </summary>
        Private relationshipScore As Single = Single.NaN

        Public Sub New(ByVal r As Room, ByVal l As Location, ByVal battleResult As BattleResult, ByVal survivors As SurvivorCollection, Optional ByVal min As Single = 0.5F, Optional ByVal max As Single = 1.0F)
            ' Only the first source that is not Nothing is used, in this order: the explicit
            ' collection, the room's survivors, the location's survivors, then the survivors still
            ' alive in the battle result; if all four are Nothing the group stays empty.
            If survivors IsNot Nothing Then
                involvedSurvivors.AddRange(survivors)
            ElseIf r IsNot Nothing Then
                involvedSurvivors.AddRange(r.Survivors)
            ElseIf l IsNot Nothing Then
                involvedSurvivors.AddRange(l.Survivors)
            ElseIf battleResult IsNot Nothing Then
                For Each s As Survivor In battleResult.SurvivorBattleResults.Keys
                    If s.Dead = False Then
                        involvedSurvivors.Add(s)
                    End If
                Next
            End If
            Me.SetScaling(min, max)
        End Sub

        Public Sub SetScaling(ByVal min As Single, ByVal max As Single)
            minimumScaling = min
            maximumScaling = max
        End Sub

        Private Sub CalculateRelationshipScore()
            If Single.IsNaN(relationshipScore) = True Then
                ' A lone survivor has no one to relate to, so it gets the full score of 1 and the
                ' average is skipped.
                If involvedSurvivors.Count = 1 Then relationshipScore = 1.0F : Exit Sub
                ' The average is divided by 10 to make the interpolation factor, so an average of
                ' 6 gives 0.6.
                Me.relationshipScore = involvedSurvivors.GetAverageRelationshipScore / 10F
            End If
        End Sub

        Public Sub Modify(ByRef value As Single)
            ' Writes the scaled result back into the caller's variable through ByRef.
            value = Me.CalculateModifier(value)
        End Sub

        Public Function CalculateModifier(ByVal value As Single) As Single
            Me.CalculateRelationshipScore()
            'scaled relationship will range from min to max
            Dim scaledRelationship As Single = Lerp(value * minimumScaling, value * maximumScaling, relationshipScore)
            Return scaledRelationship
        End Function

        Public Function CreateBonus(ByVal minBonus As Single, ByVal maxBonus As Single) As Single
            Me.CalculateRelationshipScore()
            ' The same score factor picks a point between the two bonuses, so 2 to 12 with a score
            ' of 0.5 gives 7.
            Dim bonus As Single = Lerp(minBonus, maxBonus, Me.relationshipScore)
            Return bonus
        End Function

    End Class

    Public Class BattleStatisticsHelper

        Enum Stats
            Vigour
            Acumen
            Wits
            Grit
        End Enum

        Enum Modifiers
            Add
            Multiply
            Subtract
        End Enum

        Private survivor As Survivor
        ''' <summary>
        ''' Both arrays are indexed by the Stats enum, so slot 0 is Vigour, 1 Acumen, 2 Wits and 3
        ''' Grit; statModifiers holds each stat divided by 10 and statsFull the whole value.
        ''' </summary>
        Private statModifiers(3) As Single
        Private statsFull(3) As Integer

        Public Sub New(ByVal s As Survivor)
            ' In breach mode, an occupation with a Breach override replaces each stat's base value
            ' with a skill level derived from that override.
            If s.BreachingCombatMode = True And s.Occupation.TaskOverrides.ContainsKey("Breach") = True Then
                'get extra skill level for breach job
                Dim skill As Integer = CInt(Lerp(1.0, 10.0, s.Occupation.TaskOverrides("Breach") / 5))

                Dim vig As Integer = s.Statistics.Vigour.Full - s.Statistics.Vigour.BaseValue + skill
                Dim acu As Integer = s.Statistics.Acumen.Full - s.Statistics.Acumen.BaseValue + skill
                Dim wit As Integer = s.Statistics.Wits.Full - s.Statistics.Wits.BaseValue + skill
                Dim gri As Integer = s.Statistics.Grit.Full - s.Statistics.Grit.BaseValue + skill

                statModifiers(0) = vig / 10
                statsFull(0) = vig

                statModifiers(1) = acu / 10
                statsFull(1) = acu

                statModifiers(2) = wit / 10
                statsFull(2) = wit

                statModifiers(3) = gri / 10
                statsFull(3) = gri
                survivor = s
            Else
                survivor = s
                ' Takes the stats in collection order, so Statistics must list exactly the four
                ' stats in the same order as the Stats enum to fit the four-slot arrays.
                For i As Integer = 0 To s.Statistics.Count - 1
                    statModifiers(i) = s.Statistics(i).Full / 10
                    statsFull(i) = s.Statistics(i).Full
                Next
            End If
        End Sub

        ''' <summary>
        ''' Uses the four values given instead of reading the survivor's statistics; the survivor is
        ''' kept only for reference.
        ''' </summary>
        Public Sub New(ByVal s As Survivor, ByVal v As Integer, ByVal a As Integer, ByVal w As Integer, ByVal g As Integer)

            statModifiers(0) = v / 10
            statsFull(0) = v

            statModifiers(1) = a / 10
            statsFull(1) = a

            statModifiers(2) = w / 10
            statsFull(2) = w

            statModifiers(3) = g / 10
            statsFull(3) = g

            survivor = s

        End Sub

        Public Sub Modify(ByRef value As Single, ByVal stat As Stats, Optional ByVal weight As Single = 1, Optional ByVal modifier As Modifiers = Modifiers.Multiply)
            Select Case modifier
                Case Modifiers.Add
                    'survivor stat times weight
                    'if stat is 5 and weight 2 then +10
                    'if stat is 3 and weight 5 then +15
                    value += (statsFull(stat) * weight)
                Case Modifiers.Subtract
                    'survivor stat times weight, taken away from the value
                    value -= (statsFull(stat) * weight)
                Case Modifiers.Multiply
                    ' Multiplies by a tenth of the stat: value 20, stat 7 and weight 1 give 14, so
                    ' a stat below 10 shrinks the value and one above 10 raises it.
                    value *= (statModifiers(stat) * weight)
            End Select
        End Sub

        Public Function CreateBonus(ByVal minBonus As Single, ByVal maxBonus As Single, ByVal stat As Stats) As Object
            ' Returns the interpolated Single boxed as Object, so callers must convert it back; a
            ' stat of 5 gives the midpoint of the two bonuses.
            Return Lerp(minBonus, maxBonus, statModifiers(stat))
        End Function

        Public Sub ModifyBonus(ByRef value As Single, ByVal stat As Stats, ByVal minimum As Single)
            ' The penalty grows with the stat: value 10, minimum 0.5 and stat 4 give a penalty of
            ' 2, which leaves 8.
            Dim penalty As Single = (value * minimum * statModifiers(stat))
            value -= penalty
        End Sub

        Public Function GritRoll() As Boolean
            ' Passes when the roll is at most Grit times 2.5, so Grit 8 passes on any roll up to
            ' 20.
            Return (RND.Next(1, 100) <= (statsFull(Stats.Grit) * 2.5))
        End Function
    End Class
End Class
