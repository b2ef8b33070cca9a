' Holds the battle-outcome records and the queries that turn a finished battle into rankings and
' totals. TrapResult, DamageResult and LimbDamageResult record single outcomes, and
' BattleNarrativeParser reads them back from a BattleResult to rank survivors, weapons and
' entrances. PredictorStore is a shared sandbox: Reset builds a fresh location with one dummy
' room, then CopySurvivors and CopyZombies fill it with copies marked Simulated. Reset must run
' before copying, because the copies are added to whatever collections the store holds at that
' moment. ImpromptuResults keeps running totals over many fights until Finalise turns the sums
' into averages.
Partial Public Class BattleManager

    Partial Public Class BattleResult

        Public Class TrapResult

            ''' <summary>
            ''' Name of the trap that was used
            ''' </summary>
            Public Property Name As String = ""

            ''' <summary>
            ''' The room the trap was placed in
            ''' </summary>
            Public Property Room As LocationManager.Location.Room

            ''' <summary>
            ''' Collection of Zombies the trap murdered
            ''' </summary>
            Public Property TargetsHit As New ZombieManager.ZombieCollection

            ''' <summary>
            ''' How many uses were left in the trap
            ''' </summary>
            Public Property UsesLeft As Integer = 0

            ''' <summary>
            ''' What slow effect this trap inflicts
            ''' </summary>
            Public Property SlowEffect As LocationManager.Location.Room.Trap.TrapImmobilisationMagnitude

            ''' <summary>
            ''' What damage effect this trap inflicts
            ''' </summary>
            Public Property DamageEffect As LocationManager.Location.Room.Trap.TrapDamageMagnitude

            ''' <summary>
            ''' Per-zombie damage outcomes produced by this trap, one DamageResult per hit.
            ''' </summary>
            Public Property ZombieDamageResults As New List(Of BattleManager.DamageResult)

            Public Property Trap As LocationManager.Location.Room.Trap = Nothing

        End Class

    End Class

    ''' <summary>
    ''' Shared counters for a batch of fights. The two Average fields hold running sums until
    ''' Finalise divides them.
    ''' </summary>
    Public Class ImpromptuResults

        Public Shared AverageSurvivorsKilled As Single

        Public Shared AverageEnemiesKilled As Single

        Public Shared Victories As Integer

        Public Shared TotalFights As Integer

        Public Shared Sub Reset()
            AverageEnemiesKilled = 0
            AverageSurvivorsKilled = 0
            TotalFights = 0
            Victories = 0
        End Sub

        ''' <summary>
        ''' Call this once, after the last fight has been added. A second call divides again. If
        ''' TotalFights is 0, Single division gives NaN (0/0) or infinity instead of throwing.
        ''' Example: 12 enemies killed over 4 fights becomes an average of 3.
        ''' </summary>
        Public Shared Sub Finalise()
            AverageSurvivorsKilled /= TotalFights
            AverageEnemiesKilled /= TotalFights
        End Sub

    End Class

    ''' <summary>
    ''' A sortable entry in a turn order. Dead lets an entry stay in the list after its survivor
    ''' falls.
    ''' </summary>
    Public Class SurvivorInitiativeElement

        Implements IComparable(Of SurvivorInitiativeElement)

        Public Initiative As Integer
        Public Survivor As SurvivorManager.Survivor
        Public Dead As Boolean = False

        Public Function CompareTo(ByVal other As SurvivorInitiativeElement) As Integer Implements IComparable(Of SurvivorInitiativeElement).CompareTo
            ' The comparison is reversed so higher initiative sorts first. With this = 7 and other
            ' = 3, 3.CompareTo(7) returns -1, so 7 is placed before 3. A Nothing argument throws.
            Return other.Initiative.CompareTo(Initiative)
        End Function

        Public Overrides Function ToString() As String
            If Not Survivor Is Nothing Then
                ' The Boolean IsNPC is concatenated as "True" or "False".
                Return Survivor.Name & " | " & Survivor.IsNPC
            Else
                Return "Empty"
            End If
        End Function

    End Class

    ''' <summary>
    ''' Static sandbox shared by all callers. Every member is replaced by Reset, so any references
    ''' held from before a Reset point to the old collections.
    ''' </summary>
    Public Class PredictorStore

        Public Shared Survivors As New SurvivorManager.SurvivorCollection

        Public Shared AvailableItems As New ItemManager.ItemCollection

        Public Shared Relationships As New SurvivorManager.RelationshipCollection

        Public Shared Zombies As New ZombieManager.ZombieCollection

        Public Shared Location As New LocationManager.Location

        ''' <summary>
        ''' The dummy room's Items is the same collection object as AvailableItems. Items that
        ''' CopyItems adds later therefore show up in that room as well.
        ''' </summary>
        Public Shared Sub Reset()
            Survivors = New SurvivorManager.SurvivorCollection
            AvailableItems = New ItemManager.ItemCollection
            Relationships = New SurvivorManager.RelationshipCollection
            Location = New LocationManager.Location

            Zombies = New ZombieManager.ZombieCollection

            ' The location gets a single large, easy-access public room, so every copied survivor
            ' and item lives in one place.
            Dim R As New LocationManager.Location.Room
            R.Items = AvailableItems
            R.Accessibility = LocationManager.Location.Room.RoomAccessibilities.Easy
            R.Name = "Dummy room"
            R.PrivacyLevel = LocationManager.Location.Room.PrivacyLevels.PublicRoom
            R.Purpose = LocationManager.Location.Room.Purposes.Work
            R.RoomSize = LocationManager.Location.Room.RoomSizes.Large
            Location.Rooms.Add(R)
        End Sub

        ''' <summary>
        ''' Copies each survivor into the store and then rebuilds the relationships among the
        ''' copies. cache maps each original to its copy so that relationships can be re-pointed. A
        ''' survivor that appears twice in sc makes cache.Add throw.
        ''' </summary>
        Public Shared Sub CopySurvivors(ByVal sc As SurvivorManager.SurvivorCollection, ByVal relations As SurvivorManager.RelationshipCollection)
            Dim cache As New Dictionary(Of SurvivorManager.Survivor, SurvivorManager.Survivor)

            For Each s As SurvivorManager.Survivor In sc
                Dim nS As New SurvivorManager.Survivor
                cache.Add(s, nS)

                nS.Simulated = True
                ' Every copy shares the store's one Relationships collection, which is filled at
                ' the end of this method.
                nS.SimulatedRelationships = Relationships

                nS.FirstName = s.FirstName
                nS.LastName = s.LastName
                nS.Age = s.Age
                nS.Ancestry = s.Ancestry
                nS.Wealth = s.Wealth

                nS.UniqueKey = s.UniqueKey

                nS.ZombieInfectionTimeStamp = s.ZombieInfectionTimeStamp

                nS.BreachingCombatMode = s.BreachingCombatMode
                nS.BreachingState = s.BreachingState

                nS.ZombieInfectionProgression = s.ZombieInfectionProgression
                nS.ZombieInfectionSuppressedTime = s.ZombieInfectionSuppressedTime
                nS.ZombieInfectionBoostedImmunity = s.ZombieInfectionBoostedImmunity

                nS.PainSuppressedMagnitude = s.PainSuppressedMagnitude
                nS.PainSuppressedTime = s.PainSuppressedTime

                nS.Hunger = s.Hunger

                ' Statistics are rebuilt from each stat's Full value, with no owning survivor
                ' passed in.
                nS.Statistics = New SurvivorManager.Survivor.SurvivorStatistics(s.Statistics.Vigour.Full, s.Statistics.Acumen.Full, s.Statistics.Wits.Full, s.Statistics.Grit.Full, CType(Nothing, SurvivorManager.Survivor))
                nS.Personality = New SurvivorManager.SurvivorPersonality(s.Personality.Realistic, s.Personality.Investigative, s.Personality.Artistic, s.Personality.Social, s.Personality.Enterprising, s.Personality.Conventional)

                ' Injuries are cloned one by one so the copy does not share injury objects with
                ' the original.
                For Each dI In s.Injuries
                    nS.Injuries.Add(dI.Clone)
                Next

                nS.Stamina = s.Stamina
                nS.MaxStamina = s.MaxStamina

                nS.Occupation = s.Occupation

                nS.UniqueKey = s.UniqueKey

                ' The survivor's items go into the shared AvailableItems pool (the dummy room's
                ' items), not onto the copy itself.
                CopyItems(s.Items)

                Survivors.Add(nS)
                Location.Survivors.Add(nS)

                ' Called only after the copy has been added to Location.Survivors, so it runs
                ' against the sandbox location.
                nS.RefreshLocationCache()

            Next

            ' A relationship is copied only when both of its survivors were in sc. The score
            ' carries over, but the endpoints are the copies taken from cache.
            For Each r As SurvivorManager.Relationship In relations
                If sc.Contains(r.FirstSurvivor) AndAlso sc.Contains(r.SecondSurvivor) Then
                    Dim nR As New SurvivorManager.Relationship(cache(r.FirstSurvivor), cache(r.SecondSurvivor))
                    nR.Score = r.Score
                    Relationships.Add(nR)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds a clone of each item, made with Clone(False), to the pool. Nothing is removed, so
        ''' calling this repeatedly keeps adding to the pool.
        ''' </summary>
        Public Shared Sub CopyItems(ByVal ic As ItemManager.ItemCollection)
            For Each item In ic
                AvailableItems.Add(item.Clone(False))
            Next
        End Sub

        ''' <summary>
        ''' Each zombie clone is marked Simulated and added to the store. GameObjectsWaitingPostLoad
        ''' is cleared after the loop, even when zc is empty.
        ''' </summary>
        Public Shared Sub CopyZombies(ByVal zc As ZombieManager.ZombieCollection)
            For Each Zombie In zc
                Dim nZ As ZombieManager.Zombie = Zombie.Clone
                nZ.Simulated = True
                Zombies.Add(nZ)
            Next
            DataManager.GameObjectsWaitingPostLoad.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' Base type whose ApplyDamage returns Nothing for every call.
    ''' </summary>
    Public MustInherit Class Entity

        Public Function ApplyDamage() As DamageResult
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' One attack outcome. The attacker is recorded as either AttackingSurvivor or AttackingZombie,
    ''' and the target as either Zombie or Survivor.
    ''' </summary>
    Public MustInherit Class DamageResult

        ''' <summary>
        ''' Outcome for one limb hit by an attack.
        ''' </summary>
        Public Class LimbDamageResult

            Public Property DamagedLimb As ZombieManager.Zombie.Limb

            Public Property Detached As Boolean

            Public Property Destroyed As Boolean

            Public Enum LimbDamageMagnitude
                None
                Small
                Moderate
                Large
            End Enum

            Public Property DamageMagnitude As LimbDamageMagnitude

            Public Sub New(ByVal affectedLimb As ZombieManager.Zombie.Limb)
                DamagedLimb = affectedLimb
            End Sub

        End Class

        Public Property ZombieKilled As Boolean

        ''' <summary>
        ''' The parser reads only entry 0 when building killing and detachment blows, so a result
        ''' marked as a kill or detachment needs at least one limb here.
        ''' </summary>
        Public Property AffectedLimbs As New List(Of LimbDamageResult)

        Public Property Zombie As ZombieManager.Zombie = Nothing

        Public Property WeaponUsed As ItemManager.Item = Nothing

        Public Property TimeStamp As DateTime

        Public Property RawDamage As Integer

        Public Property RawAccuracy As Integer

        Public Property Survivor As SurvivorManager.Survivor

        Public Property AttackingSurvivor As SurvivorManager.Survivor

        Public Property AttackingZombie As ZombieManager.Zombie

        ''' <summary>
        ''' When SurvivorKilled is set, ListSurvivorsWhoDied takes Injuries(0) as the fatal injury.
        ''' </summary>
        Public Property Injuries As New List(Of SurvivorManager.Injury)

        Public Property SurvivorKilled As Boolean = False

        ''' <summary>
        ''' Missed is checked before AffectedLimbs(0) in detachment queries.
        ''' </summary>
        Public Property Missed As Boolean = False
        Public Property NearMiss As Boolean = False

        Public Property SurvivorInfected As Boolean = False

    End Class

    Partial Public Class BattleNarrativeParser

        ''' <summary>
        ''' Location passed in at construction. Every query below reads the stored BattleResult _br.
        ''' </summary>
        Private _location As LocationManager.Location = Nothing

        Public Sub New(ByVal result As BattleResult, ByVal location As LocationManager.Location)
            _br = result
            _location = location
        End Sub

        ''' <summary>
        ''' ListSurvivorsByDamageDealt sets Descending sort mode, so index 0 is the top damage
        ''' dealer. Returns Nothing when there are no survivor results.
        ''' </summary>
        Public Function FindSurvivorWhoDealtMostDamage() As SurvivorManager.Survivor
            Dim sD As GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor) = ListSurvivorsByDamageDealt()

            If sD.Count > 0 Then Return sD(0)
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the same pattern over injury magnitude. Dead survivors cannot be chosen, because
        ''' that list skips them.
        ''' </summary>
        Public Function FindSurvivorWhoSustainedMostInjuries() As SurvivorManager.Survivor
            Dim sD As GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor) = ListSurvivorsByInjuriesSustained()

            If sD.Count > 0 Then Return sD(0)
            Return Nothing
        End Function

        Public Function GetSurvivorGroupStrings() As List(Of String)
            Return _br.SurvivorCombatGroupStrings
        End Function

        ''' <summary>
        ''' Dead survivors are left out, so only living survivors are ranked by how badly they were
        ''' hurt.
        ''' </summary>
        Public Function ListSurvivorsByInjuriesSustained() As GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
            Dim sD As New GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
            sD.SortMode = GameManager.Collections.SortModes.Descending

            For Each s As SurvivorManager.Survivor In _br.SurvivorBattleResults.Keys
                If Not s.Dead Then

                    Dim sR As SurvivorBattleResult = _br.SurvivorBattleResults(s)
                    Dim magn As Integer = GetSurvivorMagnitudeOfSustainedInjuries(s)
                    sD.Add(s, magn)

                End If
            Next

            Return sD
        End Function

        ''' <summary>
        ''' Unlike the injury ranking, this keeps dead survivors, since damage they dealt before
        ''' dying still counts.
        ''' </summary>
        Public Function ListSurvivorsByDamageDealt() As GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
            Dim sD As New GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
            sD.SortMode = GameManager.Collections.SortModes.Descending

            For Each s As SurvivorManager.Survivor In _br.SurvivorBattleResults.Keys

                Dim sR As SurvivorBattleResult = _br.SurvivorBattleResults(s)
                Dim damageDone As Integer = GetSurvivorTotalDamageDealt(s)
                sD.Add(s, damageDone)

            Next

            Return sD
        End Function

        ''' <summary>
        ''' A survivor with no entry in SurvivorBattleResults gets an empty list. Each blow takes
        ''' its limb and magnitude from the first affected limb.
        ''' </summary>
        Public Function ListKillingZombieBlowsBySurvivor(ByVal s As SurvivorManager.Survivor) As List(Of KillingBlow)
            ListKillingZombieBlowsBySurvivor = New List(Of KillingBlow)
            If _br.SurvivorBattleResults.ContainsKey(s) Then
                Dim sBR As SurvivorBattleResult = _br.SurvivorBattleResults(s)
                For Each dR In sBR.AttacksAgainstZombiesResults
                    If dR.ZombieKilled Then
                        Dim K As New KillingBlow(dR.WeaponUsed, dR.AffectedLimbs(0).DamagedLimb, dR.AffectedLimbs(0).DamageMagnitude, dR.Zombie, s)
                        ListKillingZombieBlowsBySurvivor.Add(K)
                    End If
                Next
            End If
        End Function

        ''' <summary>
        ''' s must be a key of SurvivorBattleResults, because it is looked up without a ContainsKey
        ''' check. Misses are filtered out before AffectedLimbs(0) is read.
        ''' </summary>
        Public Function ListDetachmentZombieBlowsBySurvivors(ByVal s As SurvivorManager.Survivor) As List(Of DetachmentBlow)
            ListDetachmentZombieBlowsBySurvivors = New List(Of DetachmentBlow)
            Dim sBR As SurvivorBattleResult = _br.SurvivorBattleResults(s)

            For Each dR In sBR.AttacksAgainstZombiesResults
                If Not dR.Missed AndAlso dR.AffectedLimbs(0).Detached Then
                    Dim K As New KillingBlow(dR.WeaponUsed, dR.AffectedLimbs(0).DamagedLimb, dR.AffectedLimbs(0).DamageMagnitude, dR.Zombie, s)
                    ListDetachmentZombieBlowsBySurvivors.Add(K)
                End If
            Next
        End Function

        ''' <summary>
        ''' For each killed survivor, the killer is taken from the result flagged SurvivorKilled. An
        ''' attacking survivor takes priority; otherwise the attacking zombie is used, which may be
        ''' Nothing. Dictionary.Add rejects a second killing result for the same survivor.
        ''' </summary>
        Public Function ListSurvivorsWhoDied() As Dictionary(Of SurvivorManager.Survivor, SurvivorDeath)
            ListSurvivorsWhoDied = New Dictionary(Of SurvivorManager.Survivor, SurvivorDeath)
            For Each s As SurvivorManager.Survivor In _br.SurvivorsKilled
                Dim dR As List(Of DamageResult) = GroupDamageResultsFrom(s)

                For Each dmg In dR
                    If dmg.SurvivorKilled Then

                        Dim r As LocationManager.Location.Room = Nothing
                        Dim k As Object = Nothing

                        If Not dmg.AttackingSurvivor Is Nothing Then
                            k = dmg.AttackingSurvivor
                        Else : k = dmg.AttackingZombie : End If

                        ' The death room stays Nothing when none was recorded for this survivor.
                        If _br.SurvivorDeathRoom.ContainsKey(s) Then
                            r = _br.SurvivorDeathRoom(s)
                        End If

                        Dim dB As New SurvivorDeath(dmg.WeaponUsed, dmg.Injuries(0), r, k, s)

                        ListSurvivorsWhoDied.Add(s, dB)

                    End If
                Next

            Next
        End Function

        ''' <summary>
        ''' Sums InjuryMagnitude over every injury in the survivor's grouped damage results. For
        ''' example, two injuries of magnitude 2 and 3 give 5.
        ''' </summary>
        Public Function GetSurvivorMagnitudeOfSustainedInjuries(ByVal s As SurvivorManager.Survivor) As Integer
            Dim total As Integer = 0

            Dim results As List(Of DamageResult) = GroupDamageResultsFrom(s)

            For Each dmg In results
                For Each i In dmg.Injuries
                    total += i.InjuryMagnitude
                Next
            Next

            Return total
        End Function

        ''' <summary>
        ''' True as soon as any ranked survivor has a score above 0. Dead survivors never count,
        ''' because the ranking skips them.
        ''' </summary>
        Public Function WereSurvivorsInjured() As Boolean
            Dim v As GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor) = ListSurvivorsByInjuriesSustained()

            For n As Integer = 0 To v.Count - 1
                If v.GetScoreAtIndex(n) > 0 Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Adds RawDamage from attacks on survivors and from attacks on zombies. For example, hits
        ''' of 4 and 6 on a survivor plus 5 on a zombie give 15.
        ''' </summary>
        Public Function GetSurvivorTotalDamageDealt(ByVal s As SurvivorManager.Survivor) As Integer
            Dim damage As Integer = 0

            Dim sr As SurvivorBattleResult = _br.SurvivorBattleResults(s)

            For Each aSr In sr.AttacksAgainstSurvivorResults
                damage += aSr.RawDamage
            Next

            For Each aZr In sr.AttacksAgainstZombiesResults
                damage += aZr.RawDamage
            Next

            Return damage

        End Function

        ''' <summary>
        ''' Counts attack results that killed their zombie. Like the other per-survivor totals, it
        ''' needs s to be a key.
        ''' </summary>
        Public Function GetSurvivorTotalZombiesKilled(ByVal s As SurvivorManager.Survivor) As Integer
            Dim zK As Integer = 0

            Dim sR As SurvivorBattleResult = _br.SurvivorBattleResults(s)

            For Each aZr In sR.AttacksAgainstZombiesResults
                If aZr.ZombieKilled Then zK += 1
            Next

            Return zK

        End Function

        Public Function GetSurvivorTotalNPCsKilled(ByVal s As SurvivorManager.Survivor) As Integer
            Dim nK As Integer = 0

            Dim sR As SurvivorBattleResult = _br.SurvivorBattleResults(s)

            For Each aSr In sR.AttacksAgainstSurvivorResults
                If aSr.SurvivorKilled Then nK += 1
            Next

            Return nK

        End Function

        ''' <summary>
        ''' Combined kill count: zombie kills plus survivor kills, each counted from this survivor's
        ''' own attack lists.
        ''' </summary>
        Public Function GetSurvivorTotalKills(ByVal s As SurvivorManager.Survivor) As Integer
            Return GetSurvivorTotalZombiesKilled(s) + GetSurvivorTotalNPCsKilled(s)
        End Function

        ''' <summary>
        ''' Counts how often each weapon appears in GroupDamageResultsAgainst(s), skipping results
        ''' with no weapon. Sort mode is not set here, so which weapon sits at index 0 depends on
        ''' ScoreCollection's default ordering.
        ''' </summary>
        Public Function GetSurvivorMostPopularWeapon(ByVal s As SurvivorManager.Survivor) As ItemManager.Item
            Dim v As New GameManager.Collections.ScoreCollection(Of ItemManager.Item)
            Dim dmgRs As List(Of DamageResult) = GroupDamageResultsAgainst(s)
            For Each dR In dmgRs
                If Not dR.WeaponUsed Is Nothing Then
                    If Not v.Contains(dR.WeaponUsed) Then v.Add(dR.WeaponUsed, 1) Else v(dR.WeaponUsed) += 1
                End If
            Next
            Return v(0)
        End Function

        Public Function GetTotalZombiesInvolved() As Integer
            Return _br.ZombiesInvolved.Count
        End Function

        ''' <summary>
        ''' Sums the zombie kills of every survivor in the results, dead or alive.
        ''' </summary>
        Public Function GetTotalZombiesKilled() As Integer
            Dim totalKilled As Integer = 0
            For Each s In _br.SurvivorBattleResults.Keys
                totalKilled += GetSurvivorTotalZombiesKilled(s)
            Next
            Return totalKilled
        End Function

        ''' <summary>
        ''' Scores each barricaded entrance by the number of zombies that got through it. No sort
        ''' mode is set here.
        ''' </summary>
        Public Function ListEntrancesByMostZombiesPassedThrough() As GameManager.Collections.ScoreCollection(Of LocationManager.Location.Entrance)
            Dim sC As New GameManager.Collections.ScoreCollection(Of LocationManager.Location.Entrance)
            For Each bR In _br.BarricadeResults.Values
                Dim score As Integer = bR.ZombiesPassedThrough
                sC.Add(bR.Entrance, score)
            Next
            Return sC
        End Function

        Public Function ListEntrancesByMostDamaged() As GameManager.Collections.ScoreCollection(Of LocationManager.Location.Entrance)
            Dim sC As New GameManager.Collections.ScoreCollection(Of LocationManager.Location.Entrance)
            For Each bR In _br.BarricadeResults.Values
                ' Damage is the loss in strength plus the loss in quality. For example, strength
                ' 10 to 6 and quality 5 to 3 gives 4 + 2 = 6. A repair during battle can make the
                ' score negative.
                Dim score As Integer = bR.StartingBarricadeStrength - bR.EndingBarricadeStrength + (bR.StartingBarricadeQuality - bR.EndingBarricadeQuality)
                sC.Add(bR.Entrance, score)
            Next
            Return sC
        End Function

    End Class

End Class
