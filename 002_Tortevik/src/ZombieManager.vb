''' <summary>
''' Manages zombies in game.
''' </summary>
''' <remarks></remarks>
Public Class ZombieManager

    ''' <summary>
    ''' Shared tuning values read by the zombie code. Each Min/Max pair is passed to RND.Next in
    ''' SetupZombie as a range for a new zombie's base stat.
    ''' </summary>
    Public Class Tweakables

        ''' <summary>
        ''' Bounds of the strength roll. The result is multiplied by the strength modifier and has
        ''' no upper cap, unlike accuracy and speed.
        ''' </summary>
        Public Shared MinimumZombieStrength As Integer = 6
        Public Shared MaximumZombieStrength As Integer = 10
        Public Shared MinimumZombieAccuracy As Integer = 35
        Public Shared MaximumZombieAccuracy As Integer = 55
        Public Shared MinimumZombieSpeed As Integer = 80
        Public Shared MaximumZombieSpeed As Integer = 95
        ''' <summary>
        ''' Scale for every limb's health and for damage. A VeryStrong limb starts at this value,
        ''' and ApplyDamage takes a percentage of it as the damage dealt to a limb.
        ''' </summary>
        Public Shared MaximumZombieLimbHealth As Integer = 30
        Public Shared MinimumZombieAttacksBeforeCriticalInjuries As Integer = 2
        Public Shared DampenNoiseSecuredBonus As Single = 0.05
        Public Shared DampenNoiseFortifiedBonus As Single = 0.2
        Public Shared HungerLossPerHour As Single = 3
        Public Shared StaminaLossPerHour As Single = 0
        Public Shared FilthGainPerHour As Single = 1
        Public Shared StartingSurvivors As Integer = 5
        Public Shared SoleSurvivorMinSurvivorPoolCount As Integer = 9
        Public Shared SoleSurvivorMaxSurvivorPoolCount As Integer = 9
        Public Shared ZombieSeedModifierForSurviveGameModeBase As Single = 0.5
        Public Shared ZombieSeedModifierForSurviveGameModeByLocationType As New Dictionary(Of LocationManager.LocationTypes, Single)

        Public Shared Sub SetupTweakables()

        End Sub

    End Class

    ''' <summary>
    ''' A single zombie. Its strength, accuracy and speed come from a tree of limbs weighted by
    ''' their remaining health. It takes hits through ApplyDamage, dies through Kill, and is saved
    ''' and restored through SaveState, LoadState and PostLoadState.
    ''' </summary>
    Public Class Zombie
        Inherits BattleManager.Entity

        ''' <summary>
        ''' When True, ApplyDamage records no scores, and Kill only marks the zombie dead and frees
        ''' a grabbed survivor. The world collections, corpse counts and records are left alone.
        ''' </summary>
        Public Property Simulated As Boolean = False

        ''' <summary>
        ''' Indicates that this zombie was previously a survivor.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property FormerSurvivor As SurvivorManager.Survivor = Nothing

        ''' <summary>
        ''' Ranges from 0 to 100. It rises by 25 per hit taken, rises near noise or survivors in
        ''' AttemptBreakInZombies, and falls by 1 per DoZombieUpkeep call. It sets the break-in
        ''' roll.
        ''' </summary>
        <Save()> Public Property Aggression As Integer

        <Save()> Public Property EnteredLocationState As ZombieEnterLocationStates = ZombieEnterLocationStates.None

        ''' <summary>
        ''' Per-turn flag; DoZombieUpkeep sets it back to False.
        ''' </summary>
        Public Property HasAttackedEntry As Boolean

        ''' <summary>
        ''' Battle-only state such as a grabbed survivor. Kill reads it to release the survivor.
        ''' </summary>
        Public Property BattleProperties As New ZombieBattleProperties

        ''' <summary>
        ''' Holds limb table.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Limbs As New Dictionary(Of String, Limb)

        ''' <summary>
        ''' Records if the zombie was "spotted" by a survivor
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Private Property wasSpotted As Boolean = False

        ''' <summary>
        ''' Defines the maximum limit for spot decay.
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MaximumSpotDecay As Integer = 4

        ''' <summary>
        ''' Holds current spot decay.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Public Property SpotDecay As Integer = 0

        ''' <summary>
        ''' Holds maximum derived strength.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Private _maxstrength As Integer = 0

        ''' <summary>
        ''' Holds maximum derived accuracy.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Private _maxaccuracy As Integer = 0

        ''' <summary>
        ''' Holds maximum derived speed.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Private _maxspeed As Integer = 0

        ''' <summary>
        ''' Gets maximum derived strength.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MaxStrength As Integer
            Get
                Return _maxstrength
            End Get
        End Property

        ''' <summary>
        ''' Gets maximum derived accuracy.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MaxAccuracy As Integer
            Get
                Return _maxaccuracy
            End Get
        End Property

        ''' <summary>
        ''' Gets maximum derived speed.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MaxSpeed As Integer
            Get
                Return _maxspeed
            End Get
        End Property

        ''' <summary>
        ''' Holds cached strength value.
        ''' </summary>
        ''' <remarks></remarks>
        Private _cachedStrength As Integer = -1

        ''' <summary>
        ''' Holds cached accuracy value.
        ''' </summary>
        ''' <remarks></remarks>
        Private _cachedAccuracy As Integer = -1

        ''' <summary>
        ''' Holds cached speed value.
        ''' </summary>
        ''' <remarks></remarks>
        Private _cachedSpeed As Integer = -1

        ''' <summary>
        ''' Holds a global flag for if a zombie has acted or not.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property HasActed As Boolean

        ''' <summary>
        ''' Holds accuracy penalties applied to the zombie via surrounding survivors, etc.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Public Property AccuracyPenalty As Single = 0

        ''' <summary>
        ''' Walks the limb tree depth first and appends one LimbSet per limb, sub-limbs included.
        ''' Each LimbSet holds that limb's contribution level for the requested stat and its health
        ''' as a fraction of its maximum.
        ''' </summary>
        Private Sub GetLimbValues(ByVal limbCollection As Dictionary(Of String, Limb), ByVal limbvalue As LimbValueTypes, ByRef limbList As List(Of LimbSet))
            ' The list is passed ByRef so recursive calls all append to the one list built by the
            ' top-level caller.
            If limbList Is Nothing Then limbList = New List(Of LimbSet)

            For Each limb As Limb In limbCollection.Values
                Dim c As Limb.LimbStatContributionLevel

                Select Case limbvalue
                    Case LimbValueTypes.Strength
                        c = limb.Strength
                    Case LimbValueTypes.Speed
                        c = limb.Speed
                    Case LimbValueTypes.Accuracy
                        c = limb.Accuracy
                End Select

                ' Health and MaxHealth are Integers, but "/" divides in floating point, so a limb
                ' at 7 of 15 health gives 0.4667 rather than 0.
                limbList.Add(New LimbSet(c, limb.Health / limb.MaxHealth))
                ' Recurses into sub-limbs after the parent, so a hand is counted as well as its
                ' arm.
                GetLimbValues(limb.SubLimbs, limbvalue, limbList)
            Next
        End Sub

        ''' <summary>
        ''' Turns limb health into a stat. Each limb adds its contribution weight (VerySmall 1 to
        ''' Large 4) times its health fraction, and the sum is divided by the sum of the full
        ''' weights. For example, a full-health default zombie has 24 strength weight. Destroying
        ''' the left arm also destroys its hand, losing 4+3, so the result is 17/24 of MaxStrength:
        ''' 8 becomes 5.67, stored as 6.
        ''' </summary>
        Private Function GetHealthAdjustedZombieStat(ByVal valueType As LimbValueTypes) As Single
            Dim limbList As New List(Of LimbSet)
            GetLimbValues(Limbs, valueType, limbList)

            Dim numLimbs As Integer
            Dim totalDerivedStat As Single = 0.0
            Dim totalMaxDerivedStat As Single = 0.0
            numLimbs = 0
            For Each ls As LimbSet In limbList
                Dim c As Limb.LimbStatContributionLevel = ls.Contribution
                Dim hp As Single = ls.HealthPercentage
                numLimbs += 1

                Dim derivedStat As Single = 0.0
                Dim maxDerivedStat As Single = 0.0
                ' Destroyed limbs stay in both totals with a health fraction of 0, so losing them
                ' lowers the ratio.
                Select Case c
                    Case Limb.LimbStatContributionLevel.None
                        ' Limbs that do not feed this stat are skipped entirely and add nothing to
                        ' either total.
                        numLimbs -= 1
                        Continue For
                    Case Limb.LimbStatContributionLevel.VerySmall
                        derivedStat = 1 * hp
                        maxDerivedStat = 1
                    Case Limb.LimbStatContributionLevel.Small
                        derivedStat = 2 * hp
                        maxDerivedStat = 2
                    Case Limb.LimbStatContributionLevel.Medium
                        derivedStat = 3 * hp
                        maxDerivedStat = 3
                    Case Limb.LimbStatContributionLevel.Large
                        derivedStat = 4 * hp
                        maxDerivedStat = 4
                End Select

                totalDerivedStat += derivedStat
                totalMaxDerivedStat += maxDerivedStat
            Next

            Dim maxStat As Single = 0.0

            Select Case valueType
                Case LimbValueTypes.Strength
                    maxStat = MaxStrength
                Case LimbValueTypes.Speed
                    maxStat = MaxSpeed
                Case LimbValueTypes.Accuracy
                    maxStat = MaxAccuracy
            End Select

            ' The Single result is rounded when the callers store it in their Integer caches.
            Return maxStat * (totalDerivedStat / totalMaxDerivedStat)
        End Function

        ''' <summary>
        ''' Sets every cache back to the -1 sentinel so the next read of Strength, Accuracy or Speed
        ''' recomputes from limb health. ApplyDamage calls this after each hit that lands on a limb.
        ''' </summary>
        Public Sub ResetCachedStats()
            _cachedStrength = -1
            _cachedSpeed = -1
            _cachedAccuracy = -1
        End Sub

        ''' <summary>
        ''' Gets the current derived strength of the zombie.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Strength() As Integer
            Get
                ' -1 means "not computed". The cache fields carry no Save attribute, so a loaded
                ' or newly built zombie computes its stats on first read.
                If _cachedStrength = -1 Then
                    _cachedStrength = GetHealthAdjustedZombieStat(LimbValueTypes.Strength)
                End If
                Return _cachedStrength
            End Get
        End Property

        ''' <summary>
        ''' Gets the current derived accuracy of the zombie.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Accuracy() As Integer
            Get
                If _cachedAccuracy = -1 Then
                    _cachedAccuracy = GetHealthAdjustedZombieStat(LimbValueTypes.Accuracy)
                End If
                ' The penalty is applied on every read and is not cached, so changing
                ' AccuracyPenalty takes effect at once. For example, a cached 40 with a penalty of
                ' 0.25 returns 30.
                Return _cachedAccuracy * (1.0 - AccuracyPenalty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the current derived speed of the zombie.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Speed() As Integer
            Get
                If _cachedSpeed = -1 Then
                    _cachedSpeed = GetHealthAdjustedZombieStat(LimbValueTypes.Speed)
                End If
                Return _cachedSpeed
            End Get
        End Property

        ''' <summary>
        ''' Set only by Kill. ApplyDamage returns Nothing without doing anything once this is True.
        ''' </summary>
        <Save()> Private _dead As Boolean = False

        Public ReadOnly Property IsDead() As Boolean
            Get
                Return _dead
            End Get
        End Property

        ''' <summary>
        ''' The bit the zombie came from. MoveZombies passes it to the adjacent-bit lookups when
        ''' choosing the next bit.
        ''' </summary>
        Public Property LastTownBitOccupied As MapManager.TownBit
        Public Property HasMoved As Boolean
        ''' <summary>
        ''' Counts AttemptBreakInZombies passes spent beside NearBuilding. MoveZombies sets it to 0
        ''' on every move, and a walk-in needs at least 5.
        ''' </summary>
        <Save()> Public Property TimeSpentNearLocation As Integer

        ''' <summary>
        ''' Holds a count of how many times this zombie has failed a breaking attempt.
        ''' </summary>
        ''' <remarks></remarks>
        <Save()> Public Property FailedBreakInAttempts As Integer

        ''' <summary>
        ''' Nothing while the zombie is inside a location or dead. MoveZombies skips zombies whose
        ''' value is Nothing.
        ''' </summary>
        Public Property CurrentTownBit As MapManager.TownBit

        Public Property NearBuilding As MapManager.Building
        Public Property AttackingEntrance As LocationManager.Location.Entrance
        Public Property AttackingEntry As LocationManager.Location.Entry

        Public Property HasAttackedEntrance As Boolean

        ''' <summary>
        ''' ApplyDamage appends every result, hits and misses alike, in call order.
        ''' </summary>
        Public Property PastDamageResults As New List(Of DamageResult)

        ''' <summary>
        ''' Returns the most recent entry, or Nothing if the zombie has never been attacked.
        ''' </summary>
        Public Function GetLatestDamageResult() As DamageResult
            If PastDamageResults.Count > 0 Then
                Return PastDamageResults.Item(PastDamageResults.Count - 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Renames a destroyed "Eye" limb in place. The key in the head's SubLimbs stays "Eye",
        ''' while later saves write the new Name. ApplyDamage calls this before recording the
        ''' killing blow, so that record uses the new name.
        ''' </summary>
        Private Sub FixEyeName(ByRef hitLimb As Limb)
            ' Fix for eye names.
            If hitLimb.Name = "Eye" Then
                Select Case RND.Next(0, 3)
                    Case 0 : hitLimb.Name = "Neck"
                    Case 1 : hitLimb.Name = "Skull"
                    Case 2 : hitLimb.Name = "Head"
                    Case 3 : hitLimb.Name = "Throat"
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Applies damage to the zombie.
        ''' </summary>
        ''' <param name="damage"></param>
        ''' <param name="accuracy"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ApplyDamage(ByVal damage As Integer, ByVal accuracy As Integer, Optional ByVal dealingSurvivor As SurvivorManager.Survivor = Nothing, Optional ByVal attackingWeapon As ItemManager.Item = Nothing) As DamageResult
            ' The zombie cannot be damaged if he's already dead.
            If Me._dead Then Return Nothing

            ' The result is stamped with the attacker, weapon, raw numbers and game date before
            ' the hit is resolved, so misses carry the same context.
            Dim result As New DamageResult
            Dim limb As Limb

            Dim wasAlive As Boolean = Not Me.IsDead

            result.Zombie = Me
            result.Survivor = dealingSurvivor
            result.TimeStamp = GameManager.CurrentDate
            result.RawDamage = damage
            result.RawAccuracy = accuracy
            result.WeaponUsed = attackingWeapon

            ' Statistics are kept only for real zombies hit with a weapon. Unarmed or simulated
            ' attacks leave the records untouched.
            If attackingWeapon IsNot Nothing And Not Simulated Then
                GameManager.RecordKeeper.AddScore("AttacksWithWeapon", attackingWeapon.Name, 1.0F)
                GameManager.RecordKeeper.AddToAverageValue("AverageAttackAccuracy", accuracy)
            End If

            ' Returns a limb chosen by weighted lottery, or Nothing on a miss; see GetHitLimb.
            limb = GetHitLimb(Limbs, accuracy)

            ' Adjust damage levels based on the resistance of the limb hit.
            If limb IsNot Nothing Then
                ' Damage is a percentage of MaximumZombieLimbHealth, and a weapon halves it. For
                ' example, damage 50 gives 15 unarmed and 7.5 with a weapon, which rounds to 8.
                ' Math.Max keeps it at least 1, even when damage is 0.
                Dim limbDamage As Integer = 0
                If attackingWeapon Is Nothing Then
                    limbDamage = Math.Max(1, Tweakables.MaximumZombieLimbHealth * (damage / 100))
                Else
                    limbDamage = Math.Max(1, Tweakables.MaximumZombieLimbHealth * (damage / 100) * 0.5)
                End If
                limb.Health -= limbDamage

                ' Any attack against the zombie makes it quite... aggressive.
                Aggression = Math.Min(100, Aggression + 25)

                ' Only one limb is affected per hit, so later steps address it as
                ' AffectedLimbs(0).
                result.AffectedLimbs.Add(New DamageResult.LimbDamageResult(limb))

                ' The magnitude is graded from the raw damage against the limb's maximum, not from
                ' limbDamage. Cases are checked top-down. For a 15-health arm, damage 8 or more is
                ' Large, 4 to 7 is Moderate, 0 is None, and anything else is Small.
                Select Case damage
                    Case Is >= limb.MaxHealth * 0.5
                        result.AffectedLimbs.Item(0).DamageMagnitude = DamageResult.LimbDamageResult.LimbDamageMagnitude.Large
                    Case Is >= limb.MaxHealth * 0.25
                        result.AffectedLimbs.Item(0).DamageMagnitude = DamageResult.LimbDamageResult.LimbDamageMagnitude.Moderate
                    Case 0
                        result.AffectedLimbs.Item(0).DamageMagnitude = DamageResult.LimbDamageResult.LimbDamageMagnitude.None
                    Case Else
                        result.AffectedLimbs.Item(0).DamageMagnitude = DamageResult.LimbDamageResult.LimbDamageMagnitude.Small
                End Select

                ' Health can go below zero here; Destroy then sets it to exactly 0, which is what
                ' IsDestroyed tests. Destroying a critical limb (head, eye or torso in the default
                ' body) kills the zombie.
                If limb.Health <= 0 Then
                    limb.Destroy()
                    FixEyeName(limb)
                    result.AffectedLimbs.Item(0).Destroyed = True
                    If limb.IsCritical Then result.ZombieKilled = True
                ElseIf limbDamage >= limb.MaxHealth * 0.5 And limb.Detachable Then
                    If RND.Next(1, 100) <= 25 Then
                        limb.Destroy()
                        FixEyeName(limb)
                        result.AffectedLimbs.Item(0).Detached = True
                        result.AffectedLimbs.Item(0).Destroyed = True
                        If limb.IsCritical Then result.ZombieKilled = True
                    End If
                End If
                ' Limb health has changed, so the derived stats must be recomputed on their next
                ' read.
                ResetCachedStats()
            Else
                ' A miss changes no limb and no aggression, but it is still appended to
                ' PastDamageResults.
                result.Missed = True
            End If

            ' Limb health depletion may kill the zombie if he has a critical
            ' limb brought below the zero health mark, therefore we must check.
            If result.ZombieKilled Then
                ' Kill runs before the scores are recorded. The killing-blow record uses the name
                ' of the limb that was hit, which is non-Nothing whenever ZombieKilled is set.
                Kill()
                If Not Simulated Then GameManager.RecordKeeper.AddScore("ZombieKillingBlows", limb.Name, 1.0F)
                If dealingSurvivor IsNot Nothing And Not Simulated Then GameManager.RecordKeeper.AddScore("SurvivorZombieKills", dealingSurvivor.FirstName & " " & dealingSurvivor.LastName, 1.0F)
            End If

            Me.PastDamageResults.Add(result)
            Return result
        End Function

        ''' <summary>
        ''' Picks the limb hit by an attack of the given accuracy. Returns Nothing on a miss.
        ''' </summary>
        ''' <param name="limbList"></param>
        ''' <param name="accuracy"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetHitLimb(ByVal limbList As Dictionary(Of String, Limb), ByVal accuracy As Integer) As Limb
            ' Picks a hit limb by lottery. Each intact limb is entered as many times as the weight
            ' of its Difficulty. The pool is then padded with Nothing entries, one for each miss,
            ' scaled by how far accuracy is below 100, and one entry is drawn.
            Dim hitLimb As Limb
            Dim candidates As New List(Of Limb)
            Dim baseWeight As Integer = 50
            Dim missCount As Integer
            Dim weights As Dictionary(Of Limb.LimbImportance, Integer)
            Dim overflow As Integer = 0

            ' Accuracy above 100 is capped for the weight formulas, and the excess is kept to
            ' boost VeryHigh limbs.
            If accuracy > 100 Then
                overflow = accuracy - 100
                accuracy = 100
            End If

            weights = New Dictionary(Of Limb.LimbImportance, Integer)
            ' Weights with baseWeight 50 and accuracy a: VeryLow = 50(1-a/100), Low =
            ' (VeryLow+25)/2, Average = 25, High = 50-Low, VeryHigh = 50-VeryLow. At a=40 this
            ' gives 30, 27.5 (stored as 28), 25, 22 and 20. Better accuracy moves weight toward
            ' the harder limbs.
            weights.Add(Limb.LimbImportance.VeryLow, baseWeight * (1 - accuracy / 100))
            weights.Add(Limb.LimbImportance.Low, (weights(Limb.LimbImportance.VeryLow) + baseWeight * 0.5) * 0.5)
            weights.Add(Limb.LimbImportance.Average, baseWeight * 0.5)
            ' High and VeryHigh read the already-rounded Integer values of Low and VeryLow, so
            ' they must be added after them.
            weights.Add(Limb.LimbImportance.High, baseWeight - weights(Limb.LimbImportance.Low))
            weights.Add(Limb.LimbImportance.VeryHigh, baseWeight - weights(Limb.LimbImportance.VeryLow))

            ' Accuracy above 100 favours the hardest limbs.
            If overflow > 0 Then
                weights(Limb.LimbImportance.VeryHigh) += overflow * 0.5
            End If

            For Each candidate As Limb In limbList.Values
                If Not candidate.IsDestroyed Then
                    ' Destroyed limbs get no entries, so they can never be hit again.
                    Dim weight As Integer = weights(candidate.Difficulty)
                    If weight > 0 Then
                        ' The same limb object is added weight times, so its chance is its weight
                        ' over the pool size.
                        For i As Integer = 1 To weight
                            candidates.Add(candidate)
                        Next
                    End If
                End If
            Next

            ' Pad the pool with misses based on accuracy.
            missCount = candidates.Count
            ' For a full-health default zombie at accuracy 40, the top-level entries total
            ' 20+22+25+25+28+28 = 148, and 148 × 0.6 = 88.8 is stored as 89.
            missCount = missCount * ((100 - accuracy) / 100)
            ' The loop runs from 0 inclusive, so it adds missCount+1 Nothing entries. Even at
            ' accuracy 100, one miss entry is present.
            For i As Integer = 0 To missCount
                candidates.Add(Nothing)
            Next

            ' Shuffles the pool in place before a single index is drawn.
            GameManager.Functions.ShuffleList(Of Limb)(candidates)

            hitLimb = Nothing
            If candidates.Count > 0 Then
                ' An empty pool leaves hitLimb as Nothing, which callers treat as a miss.
                hitLimb = candidates(RND.Next(0, candidates.Count - 1))
            End If

            If hitLimb IsNot Nothing Then
                ' A limb with an intact sub-limb passes the hit down when RND.Next(1, 100) is at
                ' least the accuracy, so low accuracy lands on hands, feet or the eye more often.
                ' The recursive draw can also miss.
                If hitLimb.CanHitSubLimbs And RND.Next(1, 100) >= accuracy Then
                    Return GetHitLimb(hitLimb.SubLimbs, accuracy)
                End If
                Return hitLimb
            End If

            Return hitLimb
        End Function

        ''' <summary>
        ''' Holds battle state for the zombie.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class ZombieBattleProperties

            ''' <summary>
            ''' The survivor this zombie holds. Kill clears it on both sides.
            ''' </summary>
            Public Property GrabbedSurvivor As SurvivorManager.Survivor = Nothing

            ''' <summary>
            ''' Each entry is a two-element list holding the from-room and the to-room, in that
            ''' order; AddMovement builds them.
            ''' </summary>
            Public Property Movements As New List(Of List(Of LocationManager.Location.Room))

            ''' <summary>
            ''' Appends one step; the order of Movements is the order the steps were added.
            ''' </summary>
            Public Sub AddMovement(ByVal fromRoom As LocationManager.Location.Room, ByVal toRoom As LocationManager.Location.Room)
                Movements.Add(New List(Of LocationManager.Location.Room))
                Movements(Movements.Count - 1).Add(fromRoom)
                Movements(Movements.Count - 1).Add(toRoom)
            End Sub

            Public Property DiedInRoom As LocationManager.Location.Room = Nothing

        End Class

        ''' <summary>
        ''' Represents a limb a zombie possess. Can have further sublimbs associated to it.
        ''' </summary>
        ''' <remarks></remarks>
        Public Class Limb

            ''' <summary>
            ''' Weight of a limb in a derived stat. GetHealthAdjustedZombieStat maps VerySmall to
            ''' Large onto 1 to 4 and skips None.
            ''' </summary>
            Public Enum LimbStatContributionLevel
                None
                VerySmall
                Small
                Medium
                Large
            End Enum

            ''' <summary>
            ''' Starting health tier. The limb constructor scales MaximumZombieLimbHealth by 0.13,
            ''' 0.23, 0.5 or 0.73, or uses it in full for VeryStrong.
            ''' </summary>
            Public Enum LimbHealth
                VeryWeak
                Weak
                Average
                Strong
                VeryStrong
            End Enum

            ''' <summary>
            ''' Used as the hit difficulty of a limb. Its value selects the limb's lottery weight in
            ''' GetHitLimb.
            ''' </summary>
            Public Enum LimbImportance
                VeryLow
                Low
                Average
                High
                VeryHigh
            End Enum

            ''' <summary>
            ''' Mapped by the limb constructor to Resistance fractions of 0, 0.05, 0.1 and 0.2.
            ''' </summary>
            Public Enum LimbDamageResistance
                None
                Light
                Moderate
                Heavy
            End Enum

            ''' <summary>
            ''' Indicates if the zombie can hit sub limbs.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property CanHitSubLimbs As Boolean
                Get
                    ' True only if some sub-limb is intact. With no sub-limbs the getter reaches
                    ' its end without a Return, which yields the Boolean default, False.
                    If _subLimbs.Count > 0 Then
                        For Each limb As Limb In _subLimbs.Values
                            If Not limb.IsDestroyed Then Return True
                        Next
                        Return False
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Gets the limb name.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Name As String

            ''' <summary>
            ''' Creates an empty limb.
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' Creates a base zombie limb.
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New(ByVal limbName As String, ByVal limbHealth As LimbHealth, _
                           ByVal difficultyToHit As LimbImportance, ByVal damageResistance As LimbDamageResistance, _
                           ByVal strengthContribution As LimbStatContributionLevel, ByVal accuracyContribution As LimbStatContributionLevel, ByVal speedContribution As LimbStatContributionLevel, _
                           ByVal detachable As Boolean, ByVal critical As Boolean, Optional ByVal healthModifier As Single = 1.0)
                ' Builds a limb from tiers. With MaximumZombieLimbHealth 30, the Integer health is
                ' about 4, 7, 15, 22 or 30 for VeryWeak to VeryStrong. Each is then scaled by
                ' healthModifier; for example, 15 × 1.5 = 22.5 is stored as 22.
                Me.Name = limbName
                Select Case limbHealth
                    Case Limb.LimbHealth.VeryWeak
                        _health = Tweakables.MaximumZombieLimbHealth * 0.13
                    Case Limb.LimbHealth.Weak
                        _health = Tweakables.MaximumZombieLimbHealth * 0.23
                    Case Limb.LimbHealth.Average
                        _health = Tweakables.MaximumZombieLimbHealth * 0.5
                    Case Limb.LimbHealth.Strong
                        _health = Tweakables.MaximumZombieLimbHealth * 0.73
                    Case Limb.LimbHealth.VeryStrong
                        _health = Tweakables.MaximumZombieLimbHealth
                End Select
                _health *= healthModifier
                ' Maximum health is fixed after the modifier is applied, so a fresh limb always
                ' starts at a health fraction of 1.
                _maxHealth = _health

                _difficulty = difficultyToHit
                ' Resistance is stored as a fraction; Average and Light in SetupZombie both map to
                ' Light, which is 0.05.
                Select Case damageResistance
                    Case LimbDamageResistance.None
                        _resistance = 0
                    Case LimbDamageResistance.Light
                        _resistance = 0.05
                    Case LimbDamageResistance.Moderate
                        _resistance = 0.1
                    Case LimbDamageResistance.Heavy
                        _resistance = 0.2
                End Select

                _strength = strengthContribution
                _accuracy = accuracyContribution
                _speed = speedContribution

                _detachable = detachable
                _critical = critical
            End Sub

            ''' <summary>
            ''' Losing a critical limb kills the zombie in ApplyDamage.
            ''' </summary>
            Dim _critical As Boolean
            Public Property IsCritical As Boolean
                Get
                    Return _critical
                End Get
                Set(ByVal value As Boolean)
                    _critical = value
                End Set
            End Property

            Dim _detachable As Boolean
            Public Property Detachable As Boolean
                Get
                    Return _detachable
                End Get
                Set(ByVal value As Boolean)
                    _detachable = value
                End Set
            End Property

            ''' <summary>
            ''' Zero means destroyed, see IsDestroyed. It may briefly go negative in ApplyDamage
            ''' before Destroy resets it to 0.
            ''' </summary>
            Dim _health As Integer

            Private _maxHealth As Integer = -1

            Public Property Health As Integer
                Get
                    Return _health
                End Get
                Set(ByVal value As Integer)
                    ' The first assignment also sets MaxHealth, which stays fixed afterwards.
                    ' LimbFromXML relies on this by assigning the maximum first and the current
                    ' health second. The parameterized constructor sets the maximum directly.
                    If _maxHealth = -1 Then _maxHealth = value
                    _health = value
                End Set
            End Property

            ''' <summary>
            ''' Stays -1 on a limb made with the empty constructor until Health is first assigned.
            ''' </summary>
            Public ReadOnly Property MaxHealth As Integer
                Get
                    Return _maxHealth
                End Get
            End Property

            Dim _difficulty As LimbImportance
            Public Property Difficulty As LimbImportance
                Get
                    Return _difficulty
                End Get
                Set(ByVal value As LimbImportance)
                    _difficulty = value
                End Set
            End Property

            Dim _resistance As Single
            ''' <summary>
            ''' Gets damage resistance percentage.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Resistance As Single
                Get
                    Return _resistance
                End Get
                Set(ByVal value As Single)
                    _resistance = value
                End Set
            End Property

            Dim _strength As LimbStatContributionLevel
            Public Property Strength As LimbStatContributionLevel
                Get
                    Return _strength
                End Get
                Set(ByVal value As LimbStatContributionLevel)
                    _strength = value
                End Set
            End Property

            Dim _accuracy As LimbStatContributionLevel
            Public Property Accuracy As LimbStatContributionLevel
                Get
                    Return _accuracy
                End Get
                Set(ByVal value As LimbStatContributionLevel)
                    _accuracy = value
                End Set
            End Property

            Dim _speed As LimbStatContributionLevel
            Public Property Speed As LimbStatContributionLevel
                Get
                    Return _speed
                End Get
                Set(ByVal value As LimbStatContributionLevel)
                    _speed = value
                End Set
            End Property

            Dim _subLimbs As New Dictionary(Of String, Limb)

            ''' <summary>
            ''' Keyed by limb name. LoadState adds restored sub-limbs under their saved Name.
            ''' </summary>
            Public Property SubLimbs As Dictionary(Of String, Limb)
                Get
                    Return _subLimbs
                End Get
                Set(ByVal value As Dictionary(Of String, Limb))
                    _subLimbs = value
                End Set
            End Property

            ''' <summary>
            ''' Destroys the limb, and NO MERCY is given, as many sub limbs as necessary will be destroyed.
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub Destroy()
                ' Sets health to 0 and recurses, so destroying an arm also destroys its hand, and
                ' both then count as zero in the stat totals.
                _health = 0
                For Each sublimb As Limb In Me.SubLimbs.Values
                    sublimb.Destroy()
                Next
            End Sub

            ''' <summary>
            ''' Returns TRUE if the limb is destroyed.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property IsDestroyed As Boolean
                Get
                    ' Only an exact 0 counts. ApplyDamage always calls Destroy once health reaches
                    ' 0 or less, so depleted limbs end at 0.
                    Return _health = 0
                End Get
            End Property

            ''' <summary>
            ''' Returns the string value of the limb.
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Overrides Function ToString() As String
                Return Me.Name
            End Function

        End Class

        ''' <summary>
        ''' Flattened pair of a contribution level and a health fraction, built by GetLimbValues for
        ''' the stat calculation.
        ''' </summary>
        Private Class LimbSet

            Public Property Contribution As Limb.LimbStatContributionLevel
            Public Property HealthPercentage As Single

            Public Sub New()
            End Sub

            Public Sub New(ByVal c As Limb.LimbStatContributionLevel, ByVal hp As Single)
                Contribution = c
                HealthPercentage = hp
            End Sub

        End Class

        Public Class DamageResult
            Inherits BattleManager.DamageResult

        End Class

        ''' <summary>
        ''' Selects which contribution a stat calculation reads from each limb.
        ''' </summary>
        Private Enum LimbValueTypes
            Strength
            Accuracy
            Speed
        End Enum

        ''' <summary>
        ''' Represents a zombie entering a location.
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum ZombieEnterLocationStates
            None
            JustEntered
            EnteredLastTurn
        End Enum

        ''' <summary>
        ''' Rebuilds one limb from a comma-separated record in LimbToXML's field order: parent,
        ''' name, accuracy, strength, speed, health, max health, difficulty, critical, detachable,
        ''' resistance. The parent name is returned through parentName, and is empty for a top-level
        ''' limb.
        ''' </summary>
        Private Shared Sub LimbFromXML(ByVal state As String, ByRef parentName As String, ByRef newLimb As Limb)
            Dim stateStr As String = state
            Dim stateItems() As String = stateStr.Split(",")
            Dim limbName As String
            Dim contributionAccuracy As Limb.LimbStatContributionLevel
            Dim contributionStrength As Limb.LimbStatContributionLevel
            Dim contributionSpeed As Limb.LimbStatContributionLevel
            Dim limbHealth As Integer
            Dim limbMaxHealth As Integer
            Dim limbResistance As Single
            Dim limbDifficultyToHit As Limb.LimbImportance
            Dim limbDetachable As Boolean
            Dim limbCritical As Boolean
            ' Index 0 is the parent name, read last; the fields from index 1 follow LimbToXML's
            ' order.
            limbName = stateItems(1)
            ' LimbToXML writes enums as their Integer values, and Enum.Parse accepts numeric
            ' strings, so the two formats match.
            contributionAccuracy = [Enum].Parse(GetType(Limb.LimbStatContributionLevel), stateItems(2))
            contributionStrength = [Enum].Parse(GetType(Limb.LimbStatContributionLevel), stateItems(3))
            contributionSpeed = [Enum].Parse(GetType(Limb.LimbStatContributionLevel), stateItems(4))

            ' Numbers and the "True"/"False" text are turned back into Integer, Boolean and Single
            ' by implicit string conversion.
            limbHealth = stateItems(5)
            limbMaxHealth = stateItems(6)
            limbDifficultyToHit = [Enum].Parse(GetType(Limb.LimbImportance), stateItems(7))
            limbCritical = stateItems(8)
            limbDetachable = stateItems(9)
            limbResistance = stateItems(10)

            newLimb = New Limb()
            newLimb.Name = limbName
            newLimb.Accuracy = contributionAccuracy
            newLimb.Strength = contributionStrength
            newLimb.Speed = contributionSpeed
            ' The first assignment fixes the maximum health.
            newLimb.Health = limbMaxHealth
            newLimb.Health = limbHealth
            newLimb.Difficulty = limbDifficultyToHit
            newLimb.IsCritical = limbCritical
            newLimb.Detachable = limbDetachable
            newLimb.Resistance = limbResistance

            parentName = stateItems(0)
        End Sub

        ''' <summary>
        ''' Writes a limb as comma-separated fields, starting with the parent's name, or an empty
        ''' string for a top-level limb. LimbFromXML reads the fields by the same positions, so the
        ''' order here must stay in step with it.
        ''' </summary>
        Private Function LimbToXML(ByVal parent As Limb, ByVal l As Limb) As String
            Dim finalStr As Text.StringBuilder
            Dim parentNode As String = ""

            If parent IsNot Nothing Then parentNode = parent.Name

            Dim limbOut As New List(Of String)
            With limbOut
                ' An empty parent field is how LoadState recognises a top-level limb.
                .Add(parentNode)
                .Add(l.Name)
                .Add(CInt(l.Accuracy))
                .Add(CInt(l.Strength))
                .Add(CInt(l.Speed))
                .Add(l.Health)
                .Add(l.MaxHealth)
                .Add(CInt(l.Difficulty))
                .Add(l.IsCritical)
                .Add(l.Detachable)
                .Add(l.Resistance)
            End With

            finalStr = New Text.StringBuilder
            ' A comma follows every field, so the record ends with a comma. LimbFromXML reads only
            ' indices 0 to 10.
            For i As Integer = 0 To limbOut.Count - 1
                finalStr.Append(limbOut(i))
                If i < limbOut.Count Then finalStr.Append(",")
            Next

            Return finalStr.ToString
        End Function

        ''' <summary>
        ''' Writes each sub-limb right after its parent and then recurses, so parents always come
        ''' before their children in the saved list.
        ''' </summary>
        Private Sub StoreLimbData(ByVal l As Limb, ByRef saver As DataManager.ObjectSaver)
            Dim currentLimb As Limb
            For Each currentLimb In l.SubLimbs.Values
                saver.AddToList(LimbToXML(l, currentLimb))
                StoreLimbData(currentLimb, saver)
            Next
        End Sub

        ''' <summary>
        ''' Writes the limb list, then the NearBuilding position as an index in the map's building
        ''' list (or -1), and the current cell as text. The other members are handled by the saver's
        ''' own Save-attribute handling.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)
            'save the current limb list
            saver.StartList("Limbs")
            Dim l As Limb
            For Each l In Limbs.Values
                saver.AddToList(LimbToXML(Nothing, l))
                StoreLimbData(l, saver)
            Next
            saver.EndList()

            ' The building object is saved as its index; PostLoadState turns the index back into a
            ' reference.
            If Me.NearBuilding IsNot Nothing Then
                saver.Save("NearBuilding", MapManager.GameMap.Buildings.IndexOf(NearBuilding))
            Else
                saver.Save("NearBuilding", "-1")
            End If

            ' A zombie inside a location or dead has no CurrentTownBit, so Nothing is saved and
            ' LoadState leaves ValidCellPoint False.
            If Me.CurrentTownBit IsNot Nothing Then
                saver.Save("CurrentCell", Me.CurrentTownBit.Location.ToString)
            Else
                saver.Save("CurrentCell", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Holds building index pointer for saving.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property NearBuildingIndex As Integer = -1

        ''' <summary>
        ''' Holds cell point pointer for saving.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property ValidCellPoint As Boolean = False

        ''' <summary>
        ''' Holds cell point pointer for saving.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property CurrentCellPoint As New Point

        ''' <summary>
        ''' First stage of loading. It stores the building index and cell point as plain values and
        ''' rebuilds the limb tree. PostLoadState must run afterwards, once MapManager.GameMap is
        ''' available, to turn those values into object references.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Zombie))
            loader.GameObject.NearBuildingIndex = loader.Load(Of Integer)("NearBuilding")

            Dim str As String = loader.Load(Of String)("CurrentCell")
            ' Only a non-empty cell string marks the point as valid; otherwise the zombie stays
            ' off the town map.
            If str <> Nothing Then
                loader.GameObject.ValidCellPoint = True
                loader.GameObject.CurrentCellPoint = Utility.ToPoint(str)
            End If

            ' Records come in saved order, with parents first. A sub-limb is looked up by its
            ' parent's name among the top-level Limbs, so that parent must already have been
            ' added.
            For Each limbXML As String In loader.GetList("Limbs")
                Dim parentName As String = ""
                Dim limbObj As Limb = Nothing
                LimbFromXML(limbXML, parentName, limbObj)

                ' A non-empty parent field means a sub-limb; an empty one means a top-level limb.
                If parentName.Length > 0 Then
                    loader.GameObject.Limbs(parentName).SubLimbs.Add(limbObj.Name, limbObj)
                Else
                    loader.GameObject.Limbs.Add(limbObj.Name, limbObj)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Second stage of loading. It resolves NearBuildingIndex into the map's Buildings list and
        ''' CurrentCellPoint into GridInformation, so it depends on the map having been loaded.
        ''' </summary>
        Public Shared Sub PostLoadState(ByRef gameObject As Object)
            Dim zombie As Zombie
            zombie = CType(gameObject, Zombie)

            ' -1 is the value SaveState writes for "no building".
            If zombie.NearBuildingIndex <> -1 Then
                zombie.NearBuilding = MapManager.GameMap.Buildings(zombie.NearBuildingIndex)
            End If

            If zombie.ValidCellPoint Then
                zombie.CurrentTownBit = MapManager.GameMap.GridInformation(zombie.CurrentCellPoint.X, zombie.CurrentCellPoint.Y)
            End If
        End Sub

        ''' <summary>
        ''' Leaves the zombie with no limbs and zero maximum stats; the loader fills them in.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' New(True) builds a standard zombie with every modifier at 1.0; New(False) matches the
        ''' empty constructor.
        ''' </summary>
        Public Sub New(ByVal Create As Boolean)
            MyBase.New()
            If Create Then SetupZombie(1.0F, 1.0F, 1.0F, 1.0F)
        End Sub

        ''' <summary>
        ''' Creates a custom zombie.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal HealthModifier As Single, ByVal StrengthModifier As Single, ByVal AccuracyModifier As Single, ByVal SpeedModifier As Single)
            MyBase.New()
            SetupZombie(HealthModifier, StrengthModifier, AccuracyModifier, SpeedModifier)
        End Sub

        ''' <summary>
        ''' Rolls the maximum stats and builds the default body. The body has a head with an eye,
        ''' two arms with hands, two legs with feet, and a torso, and each key matches its limb's
        ''' Name. Strength is scaled without a cap; accuracy and speed are capped at 100 after
        ''' scaling.
        ''' </summary>
        Private Sub SetupZombie(ByVal HealthModifier As Single, ByVal StrengthModifier As Single, ByVal AccuracyModifier As Single, ByVal SpeedModifier As Single)
            Me._maxstrength = RND.Next(Tweakables.MinimumZombieStrength, Tweakables.MaximumZombieStrength) * StrengthModifier
            ' Math.Min caps the scaled value at 100, so a modifier of 2.0 on a roll of 55 still
            ' gives 100.
            Me._maxaccuracy = Math.Min(100.0F, RND.Next(Tweakables.MinimumZombieAccuracy, Tweakables.MaximumZombieAccuracy) * AccuracyModifier)
            Me._maxspeed = Math.Min(100.0F, RND.Next(Tweakables.MinimumZombieSpeed, Tweakables.MaximumZombieSpeed) * SpeedModifier)

            ' Give the zombie basic limbs.
            Dim DifficultyWeakest As Limb.LimbImportance = Limb.LimbImportance.VeryLow
            Dim DifficultyWeak As Limb.LimbImportance = Limb.LimbImportance.Low
            Dim DifficultyAverage As Limb.LimbImportance = Limb.LimbImportance.Average
            Dim DifficultyStrong As Limb.LimbImportance = Limb.LimbImportance.High
            Dim DifficultyStrongest As Limb.LimbImportance = Limb.LimbImportance.VeryHigh

            Dim DamageResistanceWeakest As Limb.LimbDamageResistance = Limb.LimbDamageResistance.None
            Dim DamageResistanceWeak As Limb.LimbDamageResistance = Limb.LimbDamageResistance.Light
            Dim DamageResistanceAverage As Limb.LimbDamageResistance = Limb.LimbDamageResistance.Light
            Dim DamageResistanceStrong As Limb.LimbDamageResistance = Limb.LimbDamageResistance.Moderate
            Dim DamageResistanceStrongest As Limb.LimbDamageResistance = Limb.LimbDamageResistance.Heavy

            ' The head contributes to no stat but is critical and detachable, so severing it kills
            ' the zombie. Its VeryHigh difficulty gives it the smallest hit weight at low
            ' accuracy.
            Dim head As New Limb("Head", Limb.LimbHealth.VeryWeak, DifficultyStrongest, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.None, True, True, HealthModifier)
            Dim eyes As New Limb("Eye", Limb.LimbHealth.VeryWeak, DifficultyStrongest, DamageResistanceWeakest, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.VerySmall, False, True, HealthModifier)

            ' The eye is reached only through the head: GetHitLimb recurses into the head's
            ' sub-limbs on a failed accuracy roll.
            head.SubLimbs.Add("Eye", eyes)

            Dim armleft As New Limb("Left arm", Limb.LimbHealth.Average, DifficultyAverage, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Small, True, False, HealthModifier)
            Dim handleft As New Limb("Left hand", Limb.LimbHealth.Weak, DifficultyWeak, DamageResistanceWeakest, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.None, True, False, HealthModifier)
            armleft.SubLimbs.Add("Left hand", handleft)

            Dim armright As New Limb("Right arm", Limb.LimbHealth.Average, DifficultyAverage, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Small, True, False, HealthModifier)
            Dim handright As New Limb("Right hand", Limb.LimbHealth.Weak, DifficultyWeak, DamageResistanceWeakest, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.None, True, False, HealthModifier)
            armright.SubLimbs.Add("Right hand", handright)

            Dim legleft As New Limb("Left leg", Limb.LimbHealth.Strong, DifficultyWeak, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Small, Limb.LimbStatContributionLevel.Large, True, False, HealthModifier)
            Dim footleft As New Limb("Left foot", Limb.LimbHealth.Weak, DifficultyWeakest, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.Medium, True, False, HealthModifier)
            legleft.SubLimbs.Add("Left foot", footleft)

            Dim legright As New Limb("Right leg", Limb.LimbHealth.Strong, DifficultyWeak, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.Medium, Limb.LimbStatContributionLevel.Small, Limb.LimbStatContributionLevel.Large, True, False, HealthModifier)
            Dim footright As New Limb("Right foot", Limb.LimbHealth.Weak, DifficultyWeakest, Limb.LimbDamageResistance.Light, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.None, Limb.LimbStatContributionLevel.Medium, True, False, HealthModifier)
            legright.SubLimbs.Add("Right foot", footright)

            Dim torso As New Limb("Torso", Limb.LimbHealth.VeryStrong, DifficultyStrong, Limb.LimbDamageResistance.Moderate, Limb.LimbStatContributionLevel.Large, Limb.LimbStatContributionLevel.Small, Limb.LimbStatContributionLevel.None, False, True, HealthModifier)

            ' The top-level keys here are the parent names LoadState looks up when restoring
            ' sub-limbs.
            Me.Limbs.Add("Head", head)
            Me.Limbs.Add("Torso", torso)
            Me.Limbs.Add("Left arm", armleft)
            Me.Limbs.Add("Right arm", armright)
            Me.Limbs.Add("Left leg", legleft)
            Me.Limbs.Add("Right leg", legright)
        End Sub

        'Zombies are too dumb to "spot" people.

        Public Property Spotted As Boolean
            Get
                ' The saved flag behind Spotted. Only the setter below changes it.
                Return wasSpotted
            End Get
            Set(ByVal Value As Boolean)
                wasSpotted = Value
                ' Spotting resets SpotDecay to MaximumSpotDecay (4). Unspotting leaves SpotDecay
                ' unchanged.
                If Value = True Then
                    SpotDecay = MaximumSpotDecay
                End If
            End Set
        End Property

        Public Sub Spot()
            Me.Spotted = True
        End Sub

        Public Sub Unspot()
            Me.Spotted = False
        End Sub

        ''' <summary>
        ''' Mark for death.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Kill()
            ' Marks the zombie dead. Then, except for simulated zombies, it removes the zombie
            ' from the world. It turns the zombie into a corpse in the room that held it, or, if
            ' no room held it, on its town bit. Last it clears its position and counts the kill.
            _dead = True
            ' The grab is released on both sides, so the survivor's GrabbedByZombies list no
            ' longer holds a dead zombie.
            If BattleProperties.GrabbedSurvivor IsNot Nothing Then
                BattleProperties.GrabbedSurvivor.BattleProperties.GrabbedByZombies.Remove(Me)
                BattleProperties.GrabbedSurvivor = Nothing
            End If

            ' Simulated zombies skip the world updates below.
            If Simulated = False Then
                Zombies.Remove(Me)

                Dim foundCorpseLocation As Boolean = False
                ' Searches every room of every location. The first room that actually held the
                ' zombie gets the corpse, and that room is recorded as DiedInRoom.
                For Each s As LocationManager.Location In LocationManager.Locations
                    For Each r As LocationManager.Location.Room In s.Rooms
                        If r.Zombies.Remove(Me) Then
                            foundCorpseLocation = True
                            r.Corpses += 1
                            BattleProperties.DiedInRoom = r
                            Exit For
                        End If
                    Next
                    If foundCorpseLocation Then Exit For
                Next

                ' Fallback for a zombie on the town map: the corpse goes to its current bit
                ' instead. If there is no bit either, no corpse is added anywhere.
                If foundCorpseLocation = False Then
                    DebugManager.Log.Write("Error: Zombie wasn't found at location! (Corpses: " & BattleManager.DebugZombieCorpsesAdded.ToString & ")", False)
                    If CurrentTownBit IsNot Nothing Then
                        CurrentTownBit.Zombies.Remove(Me)
                        CurrentTownBit.Corpses += 1
                    End If
                End If

                'Set him to nothing to hide him from view.
                CurrentTownBit = Nothing
                NearBuilding = Nothing

                ' Counted only for non-simulated zombies, since it sits inside the Simulated
                ' check.
                GameManager.RecordKeeper.IncrementValue("ZombiesKilled")
            End If
        End Sub

        ''' <summary>
        ''' Returns the string value of the zombie.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' Shows the current derived stats against their maximums. Reading them fills the stat
            ' caches as a side effect.
            Dim result As String = "Alive | "
            If _dead Then result = "Dead | "

            result &= "Str: " & Me.Strength & "/" & Me.MaxStrength & " | Acc: " & Me.Accuracy & "/" & Me.MaxAccuracy & " | Spd: " & Me.Speed & "/" & Me.MaxSpeed
            Return result
        End Function

        ''' <summary>
        ''' Creates a duplicate of the zombie object.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Clone() As Zombie
            ' Builds the copy by running SaveState into a new ObjectSaver and constructing an
            ' ObjectLoader from the saver's node; the returned object is the one that loader
            ' produces.
            Dim l As DataManager.ObjectLoader(Of Zombie)
            Dim s As DataManager.ObjectSaver
            Dim root As New Xml.XmlDocument
            Dim zombieXML As Xml.XmlElement = root.CreateElement("zombie")

            s = New DataManager.ObjectSaver(Me)

            Me.SaveState(s)
            l = New DataManager.ObjectLoader(Of Zombie)(s.GetSaveNode)

            Return l.GameObject
        End Function

    End Class

    ''' <summary>
    ''' List of zombies implementing IList by passing every call to an inner List. It adds helpers
    ''' for total strength, spotted and unspotted filters, and average spot decay.
    ''' </summary>
    Public Class ZombieCollection
        Implements IList(Of Zombie)

        Private _internalList As New List(Of Zombie)

        ''' <summary>
        ''' Adds an item to the collection.
        ''' </summary>
        ''' <param name="item"></param>
        ''' <remarks></remarks>
        Public Sub Add(item As Zombie) Implements ICollection(Of Zombie).Add
            _internalList.Add(item)
        End Sub


        Public Sub AddRange(ByVal collection As IEnumerable(Of Zombie))
            _internalList.AddRange(collection)
        End Sub

        Public Sub Clear() Implements ICollection(Of Zombie).Clear
            _internalList.Clear()
        End Sub

        Public Function Contains(item As Zombie) As Boolean Implements ICollection(Of Zombie).Contains
            Return _internalList.Contains(item)
        End Function


        Public Sub CopyTo(array() As Zombie, arrayIndex As Integer) Implements ICollection(Of Zombie).CopyTo
            _internalList.CopyTo(array, arrayIndex)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of Zombie).Count
            Get
                Return _internalList.Count
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of Zombie).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function Remove(item As Zombie) As Boolean Implements ICollection(Of Zombie).Remove
            Return _internalList.Remove(item)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Zombie) Implements IEnumerable(Of Zombie).GetEnumerator
            Return _internalList.GetEnumerator
        End Function


        Public Function IndexOf(item As Zombie) As Integer Implements IList(Of Zombie).IndexOf
            Return _internalList.IndexOf(item)
        End Function

        Public Sub Insert(index As Integer, item As Zombie) Implements IList(Of Zombie).Insert
            _internalList.Insert(index, item)
        End Sub


        Default Public Property Item(index As Integer) As Zombie Implements IList(Of Zombie).Item
            Get
                Return _internalList.Item(index)
            End Get
            Set(value As Zombie)
                _internalList.Item(index) = value
            End Set
        End Property

        Public Sub RemoveAt(index As Integer) Implements IList(Of Zombie).RemoveAt
            _internalList.RemoveAt(index)
        End Sub

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _internalList.GetEnumerator
        End Function

        ''' <summary>
        ''' Returns a copy of the internal zombie list.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToList() As List(Of Zombie)
            ' Returns a new list, so callers can change the collection while walking the copy;
            ' AttemptBreakInZombies relies on this.
            Return New List(Of Zombie)(_internalList)
        End Function

        ''' <summary>
        ''' Sums each zombie's Strength, which fills the stat cache of any zombie not yet computed.
        ''' </summary>
        Public Function GetTotalZombieStrength() As Integer
            Dim totalStr As Integer = 0
            For Each z As Zombie In _internalList
                totalStr += z.Strength
            Next
            Return totalStr
        End Function

        Public Function GetSpottedZombies() As ZombieCollection
            Dim result As New ZombieCollection
            For Each z As Zombie In _internalList
                ' With the SpotAllZombies debug option set, every zombie is included.
                If z.Spotted Or DebugManager.TownMapDebugOptions.SpotAllZombies Then result.Add(z)
            Next
            Return result
        End Function

        Public Function GetUnspottedZombies() As ZombieCollection
            Dim result As New ZombieCollection
            For Each z As Zombie In _internalList
                ' With the SpotAllZombies debug option set, every zombie is also included here, so
                ' both filters return the whole collection.
                If z.Spotted = False Or DebugManager.TownMapDebugOptions.SpotAllZombies Then result.Add(z)
            Next
            Return result
        End Function

        Public Function GetAverageSpotDecay() As Single
            Dim totalDecay As Single = 0
            For Each z As Zombie In _internalList
                ' With the debug option set, this also resets each zombie's SpotDecay to the
                ' maximum as a side effect, so the average comes out as 4. An empty collection
                ' divides by zero in floating point.
                If DebugManager.TownMapDebugOptions.SpotAllZombies Then z.SpotDecay = Zombie.MaximumSpotDecay
                totalDecay += z.SpotDecay
            Next
            Return totalDecay / _internalList.Count
        End Function

    End Class

#Region "Properties"

    Public Shared ZombieInfectionRate As Single = 0.05
    Public Shared ZombieMassIndex As Single = 1.0
    Public Shared ZombieHideCap As Single = 3.5
    Public Shared ZombieMassIndexMaximum As Single = 100.0

    ''' <summary>
    ''' Kept as a percentage-style integer; nothing in this class changes it.
    ''' </summary>
    Public Shared Property ZombieNaturalUnspotChance As Integer = 0

    ''' <summary>
    ''' The zombie count above which AddNewZombiesToTown adds no more. It starts at 600 and is
    ''' scaled once on the first call.
    ''' </summary>
    Private Shared GlobalZombieLimit As Integer = 600

    ''' <summary>
    ''' Master collection of every live, non-simulated zombie, whether on the map or in rooms. Kill
    ''' removes a zombie from it, and the seeding methods add to it.
    ''' </summary>
    Private Shared _zombies As New ZombieCollection

    Public Shared Property Zombies() As ZombieCollection
        Get
            Return _zombies
        End Get
        Set(ByVal value As ZombieCollection)
            _zombies = value
        End Set
    End Property

    ''' <summary>
    ''' Shared counter with no reads or writes elsewhere in this class.
    ''' </summary>
    Public Shared TimeSinceLastAttackAgainstSafehouse As Integer = 0

#End Region

#Region "Zombie Handling"

    Public Shared Sub InflictZombieAttackInjury(ByRef survivor As SurvivorManager.Survivor)
    End Sub

    ''' <summary>
    ''' Moves zombies around the map.
    ''' </summary>
    ''' <param name="map"></param>
    ''' <remarks></remarks>
    Public Shared Sub MoveZombies(ByRef map As MapManager.TownMap)
        'Now we'll move the zombies.
        For Each z As Zombie In _zombies
            ' Zombies inside locations or dead have no town bit and do not take part in map
            ' movement.
            If z.CurrentTownBit Is Nothing Then Continue For
            ' A zombie moves at most once between ResetZombieMovedFlag calls. It must also pass a
            ' roll against its current Speed, so injured legs lower the chance of moving.
            If z.HasMoved = False AndAlso GameManager.Functions.Roll(z.Speed) Then
                z.HasMoved = True

                Dim currentBit As MapManager.TownBit = z.CurrentTownBit
                ' Noise draws zombies: the loudest adjacent bit is chosen, and the previously
                ' occupied bit is passed to the lookup.
                Dim tb As MapManager.TownBit = currentBit.GetLoudestAdjacentBit(z.LastTownBitOccupied)

                Dim newBit As MapManager.TownBit = Nothing

                'Zombie wanders about aimlessly.
                If tb.Noise = 0 Then
                    ' A silent neighbourhood gives a random adjacent bit instead.
                    newBit = currentBit.GetRandomAdjacentBit(z.LastTownBitOccupied)
                Else
                    newBit = tb
                End If

                ' No move happens if the choice is the current bit or none; HasMoved stays True,
                ' so the zombie still uses up its move.
                If currentBit Is newBit OrElse newBit Is Nothing Then Continue For

                'Time to move the zombie.
                currentBit.Zombies.Remove(z)
                ' Both bits' zombie lists and the zombie's own references are updated together, so
                ' the map and the zombie agree.
                z.LastTownBitOccupied = currentBit
                newBit.Zombies.Add(z)
                z.CurrentTownBit = newBit

                ' A zombie with no building takes the new bit's building, which may be Nothing. If
                ' the new bit has no building, the zombie keeps its previous NearBuilding;
                ' otherwise it switches. Every branch sets TimeSpentNearLocation back to 0.
                If z.NearBuilding Is Nothing Then
                    z.NearBuilding = newBit.AdjacentBuilding
                    z.TimeSpentNearLocation = 0
                ElseIf newBit.AdjacentBuilding Is Nothing Then
                    z.TimeSpentNearLocation = 0
                Else
                    z.NearBuilding = newBit.AdjacentBuilding
                    z.TimeSpentNearLocation = 0
                End If

            End If
        Next

        'Now lastly, if a location has no survivors in it, ALL ZOMBIES WANDER INSIDE!!!
        For Each l As LocationManager.Location In GameState.Locations.AllLocations
            ' Locations with no survivors inside have their zombies shuffled between rooms.
            If l.Survivors.Count = 0 Then
                'Manifest all of the zombies in the entering party into a clone so the iteration doesn't blow up.
                Dim zombies As New Dictionary(Of Zombie, LocationManager.Location.Room)

                ' movingZombies holds the zombies that move, shuffled so their order is random. The
                ' zombies dictionary maps each of them to its starting room.
                Dim movingZombies As New ZombieCollection

                ' Only zombies that pass a speed roll move. Each is stored with its starting room,
                ' because the move loop needs that room after the zombie lists change.
                For Each room As LocationManager.Location.Room In l.Rooms
                    For Each z As Zombie In room.Zombies
                        If GameManager.Functions.Roll(z.Speed) Then
                            zombies.Add(z, room)
                            movingZombies.Add(z)
                        End If
                    Next
                Next

                Dim rooms As New List(Of LocationManager.Location.Room)

                'First get all of the rooms that aren't at maximum capacity.
                For Each room As LocationManager.Location.Room In l.Rooms
                    ' Candidate destinations are the rooms with spare capacity. The list is
                    ' updated after each move.
                    If room.AtMaximumCapacity(0) = False Then rooms.Add(room)
                Next

                Try
                    ' Any exception from shuffling is swallowed, and the zombies then move in room
                    ' order.
                    GameManager.Functions.ShuffleList(movingZombies)
                Catch
                End Try

                'Now GO! Get zombies moving.
                For Each z As Zombie In movingZombies
                    ' Once every room is full, the rest of the zombies stay where they are.
                    If rooms.Count = 0 Then Exit For 'No rooms available.
                    Dim oldroom As LocationManager.Location.Room = zombies(z)

                    If rooms.Count > 0 Then
                        Dim newroom As LocationManager.Location.Room = Nothing
                        Try
                            ' A random room is picked; if the index lookup throws, the first room
                            ' is used. The destination can be the zombie's own room.
                            newroom = rooms(RND.Next(0, rooms.Count - 1))
                        Catch
                            newroom = rooms(0)
                        End Try

                        ' The zombie is removed from its old room and added to its new one before
                        ' traps run, so traps see it in the new room.
                        oldroom.Zombies.Remove(z)
                        newroom.Zombies.Add(z)

                        ' Each zombie that moves runs the destination room's traps, with a
                        ' throwaway BattleResult.
                        BattleManager.DoTraps(l, newroom, z, New BattleManager.BattleResult, True)

                        'Check to see if the room is at capacity - if it is remove it!
                        If newroom.AtMaximumCapacity(0) Then rooms.Remove(newroom)
                        'Check old room to see if it's still in order - if it is, add it back.
                        If oldroom.AtMaximumCapacity(0) = False AndAlso rooms.Contains(oldroom) = False Then rooms.Add(oldroom)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Represents how many zombies have entered locations this turn.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property ZombiesEnteredLocationsThisTurn As Integer = 0

#End Region

    ''' <summary>
    ''' Per-location caches filled on first use in AttemptBreakInZombies. A cached value stays until
    ''' the dictionary is cleared, so later lookups reuse the first count or fortification level.
    ''' </summary>
    Public Shared CacheZombieCountForLocation As New Dictionary(Of LocationManager.Location, Integer)
    Public Shared CacheLocationFortifications As New Dictionary(Of LocationManager.Location, LocationManager.Location.FortificationLevels)
    Public Shared CacheInternalZombieCountForLocation As New Dictionary(Of LocationManager.Location, Integer)

#Region "Zombie attacks on Locations"

    ''' <summary>
    ''' Makes a zombie attempt to break into a location.
    ''' </summary>
    ''' <param name="map"></param>
    ''' <remarks></remarks>
    Public Shared Sub AttemptBreakInZombies(ByVal map As MapManager.TownMap)
        'Each entrance may be attacked by more than one zombie. We need to bunch up all of the zombies that can and want to
        'attack a certain location's entrance so they may all hit it at the same time.
        Dim entrances As New Dictionary(Of LocationManager.Location.Entrance, ZombieCollection)

        ' Kill removes zombies from the global collection, so the loop walks a snapshot copy; the
        ' enumeration stays valid even if a call made during the pass kills one.
        For Each z As Zombie In _zombies.ToList
            'First determine if the zombie can even attack the location.
            'He must be near it and the location shouldn't be - at maximum capacity.
            Dim enterLocation As Boolean = False

            'Check to see if zombie has enough momentum to break a barricade
            If z.NearBuilding IsNot Nothing And z.AttackingEntrance Is Nothing Then
                'Hey we need survivors to actually attack!
                If z.NearBuilding.Location.Survivors.Count > 0 AndAlso z.NearBuilding.Location.HasFence = False Then
                    ' Break-in chance is a quarter of Aggression. Noise and survivors raise
                    ' Aggression first. For example, aggression 60 gives 15, and at 100 it gives
                    ' 25+5 = 30, tested against RND.Next(1, 100).
                    Dim breakRoll As Integer = 0

                    'Zombies should notice the NOISE!
                    If z.CurrentTownBit.IsLouder = True Then
                        'The louder the bit is, the more aggressive the zombie gets.
                        z.Aggression = Math.Min(100, (z.Aggression + Math.Floor(z.CurrentTownBit.Noise * 0.2)))
                    End If

                    'Aggression is determined by survivor presence.
                    If z.NearBuilding.Location.Survivors.Count > 0 Then
                        ' There is a 2% chance per survivor inside of a passive rise equal to half
                        ' that percentage, at least 1. For example, 4 survivors give an 8% chance
                        ' of +4 aggression.
                        Dim passiveAggression As Integer = z.NearBuilding.Location.Survivors.Count * 2
                        If RND.Next(1, 100) <= passiveAggression Then
                            Dim agincrease As Integer = Math.Max(1, passiveAggression * 0.5)
                            z.Aggression = Math.Min(100, z.Aggression + agincrease)
                            DebugManager.Log.Write("Passive zombie aggression increase: " & (z.Aggression - agincrease).ToString & " -> " & z.Aggression, False)
                        End If
                    End If

                    breakRoll = z.Aggression * 0.25

                    If z.Aggression = 100 Then breakRoll += 5 'Aggro always gets a little bonus break in ability.
                    If RND.Next(1, 100) <= breakRoll Then enterLocation = True
                End If
            End If

            'Check to make sure if the zombie is inside that he CAN stay inside.
            If z.NearBuilding IsNot Nothing Then
                ' Counts passes spent next to the building; a walk-in needs 5 or more.
                z.TimeSpentNearLocation += 1

                ' The location's zombie count is taken once per location and then reused for every
                ' zombie near it, even after walk-ins.
                If CacheInternalZombieCountForLocation.ContainsKey(z.NearBuilding.Location) = False Then
                    CacheInternalZombieCountForLocation.Add(z.NearBuilding.Location, z.NearBuilding.Location.GetZombieCount)
                End If

                Dim interncount As Integer = CacheInternalZombieCountForLocation(z.NearBuilding.Location)
                Dim maxcapacity As Integer = z.NearBuilding.Location.GetMaximumCapacity

                ' Walk-in branch, for empty, already-entered locations. At most three walk-ins
                ' happen per turn across all locations, counted by
                ' ZombiesEnteredLocationsThisTurn.
                If ZombiesEnteredLocationsThisTurn < 3 AndAlso z.NearBuilding.Location.Survivors.Count = 0 AndAlso z.NearBuilding.Location.Entered = True Then
                    Dim calccap As Integer = z.NearBuilding.Location.DerivedZombieWalkInCapacityCap

                    Dim walkinChance As Integer = 15

                    ' A location already holding at least its walk-in cap gets a chance of 0, so
                    ' no more zombies walk in.
                    If interncount >= calccap Then walkinChance = 0

                    ' A walk-in needs all of these: 5 or more passes nearby, a 15-point roll, and
                    ' a location that is not secured.
                    If walkinChance > 0 AndAlso z.TimeSpentNearLocation >= 5 AndAlso GameManager.Functions.Roll(walkinChance) AndAlso z.NearBuilding.Location.IsSecured = False Then
                        'Determine where in the building the zombies should spawn, based on entrances.
                        Dim preferredRooms As New GameManager.Collections.ScoreCollection(Of LocationManager.Location.Room)
                        ' Rooms behind entrances that are not fully barricaded and have free space
                        ' are scored. The score is 5 plus barricade strength plus ten times
                        ' barricade quality, scaled by 1, 1.25 or 1.5 for easy, moderate or hard
                        ' access. Item(0) of the sorted collection becomes the entry room.
                        preferredRooms.Sort(GameManager.Collections.SortModes.Ascending)
                        For Each e As LocationManager.Location.Entrance In z.NearBuilding.Location.Entrances
                            If e.LeadsToRoom.AtMaximumCapacity(0) = False And e.IsFullyBarricaded = False Then
                                Dim score As Single = 5
                                score += e.BarricadeStrength
                                score += e.BarricadeQuality * 10
                                Select Case e.Accessibility
                                    Case LocationManager.Location.Entry.EntryAccessibilities.Easy, LocationManager.Location.Entry.EntryAccessibilities.VeryEasy
                                        score *= 1.0
                                    Case LocationManager.Location.Entry.EntryAccessibilities.Moderate
                                        score *= 1.25
                                    Case LocationManager.Location.Entry.EntryAccessibilities.Hard
                                        score *= 1.5
                                End Select
                                preferredRooms.Add(e.LeadsToRoom, score)
                            End If
                        Next

                        If preferredRooms.Count > 0 Then
                            ZombiesEnteredLocationsThisTurn += 1
                            enterLocation = False
                            ' The zombie leaves the map for the room: it is added to the room,
                            ' removed from its town bit, runs the room's traps, and loses its map
                            ' position and building.
                            preferredRooms.Item(0).Zombies.Add(z)
                            z.CurrentTownBit.Zombies.Remove(z)
                            BattleManager.DoTraps(z.NearBuilding.Location, preferredRooms.Item(0), z, New BattleManager.BattleResult, True)

                            z.AttackingEntrance = Nothing
                            z.NearBuilding = Nothing
                            z.CurrentTownBit = Nothing
                        End If
                    Else : enterLocation = False
                        ' Whenever a walk-in does not happen in this branch, the zombie has no
                        ' break-in and no target entrance.
                        z.AttackingEntrance = Nothing
                    End If
                Else
                    ' A location with no entrances or no rooms cannot be broken into.
                    If z.NearBuilding.Location.Entrances.Count = 0 Or z.NearBuilding.Location.Rooms.Count = 0 Then
                        enterLocation = False
                    End If

                    'Make zombies leave under specific circumstances.
                    If z.NearBuilding IsNot Nothing Then
                        ' The count of zombies in adjacent cells and the fortification level are
                        ' cached per location for the rest of the pass.
                        If CacheZombieCountForLocation.ContainsKey(z.NearBuilding.Location) = False Then
                            CacheZombieCountForLocation.Add(z.NearBuilding.Location, z.NearBuilding.Location.GetZombiesInAdjacentCells(LocationManager.Location.ZombieFilters.All).Count)
                        End If
                        Dim adjCount As Integer = CacheZombieCountForLocation(z.NearBuilding.Location)
                        ' The count threshold depends on fortification: 5 for unsecured, 8 for
                        ' secured, 12 for fortified.
                        Dim roll As Integer = 12

                        If CacheLocationFortifications.ContainsKey(z.NearBuilding.Location) = False Then
                            CacheLocationFortifications.Add(z.NearBuilding.Location, z.NearBuilding.Location.GetFortificationLevel)
                        End If

                        Dim fortif As LocationManager.Location.FortificationLevels = CacheLocationFortifications(z.NearBuilding.Location)

                        Select Case fortif
                            Case LocationManager.Location.FortificationLevels.Unsecured
                                roll = 5
                            Case LocationManager.Location.FortificationLevels.Secured
                                roll = 8
                            Case LocationManager.Location.FortificationLevels.Fortified
                                roll = 12
                        End Select

                        If adjCount <= roll Then
                            ' Small crowds usually hold back. With 3 adjacent zombies at or below
                            ' the threshold and survivors inside, the break-in is cancelled when
                            ' RND.Next(1, 100) gives 97 or less.
                            If z.NearBuilding.Location.Survivors.Count > 0 And RND.Next(1, 100) <= 100 - adjCount Then
                                enterLocation = False
                            End If
                        End If
                    End If
                End If
            End If

            ' Skips zombies killed during this pass.
            If z.IsDead Then Continue For

            'Since we've already determined breaking in into the location via roll, we just need to check and add the zombie in if it has an entrance.
            If z.NearBuilding IsNot Nothing AndAlso z.NearBuilding.Location.HasFence = False Then
                Dim loc As LocationManager.Location = z.NearBuilding.Location
                ' The leak counter goes up once for each zombie passing here, up to the location's
                ' maximum. While survivors are breaching and the counter is at that maximum, no
                ' zombie starts a new entrance attack.
                Dim isBreaching As Boolean = SurvivorsBreaching(loc)

                loc.BreachingZombieLeakCount = Math.Min(loc.BreachingZombieLeakCount + 1, loc.BreachingZombieLeakCountMax)

                If isBreaching AndAlso loc.BreachingZombieLeakCount = loc.BreachingZombieLeakCountMax Then enterLocation = False

                If enterLocation Then
                    Dim scores As New GameManager.Collections.ScoreCollection(Of LocationManager.Location.Entrance)

                    ' Base entrance scores, indexed by the numeric value of Accessibility, so that
                    ' enum must stay within 0 to 4.
                    Dim bases() As Integer = {10, 20, 40, 60, 85}

                    For Each e As LocationManager.Location.Entrance In loc.Entrances
                        'If we can't enter - don't offer up this entrance as an option.
                        If e.PreventZombieAttackInMinutes = 0 AndAlso e.LeadsToRoom.AtMaximumCapacity(0) = False Then
                            ' Base plus a random swing, lowered by the number of zombies already
                            ' on that entrance (to no less than 5). The result is then scaled down
                            ' for windows and barricades. For example, base 40 with +3 and 2
                            ' attackers gives 41, and a Heavy barricade halves that to 20.5.
                            Dim score As Single = bases(e.Accessibility) + RND.Next(-10, 10)
                            If entrances.ContainsKey(e) Then
                                'MODIFIER: Decrease range based on amount of zombies already attacking.
                                score = Math.Max(5, score - entrances(e).Count)
                            End If
                            'MODIFIER: Windows have a built in bonus.
                            If e.IsWindow Then score *= 0.25
                            Select Case e.BarricadeQuality
                                Case LocationManager.Location.Entry.EntryBarricadeQualities.None, LocationManager.Location.Entry.EntryBarricadeQualities.Weak
                                    score *= 1.0
                                Case LocationManager.Location.Entry.EntryBarricadeQualities.Light, LocationManager.Location.Entry.EntryBarricadeQualities.Moderate
                                    score *= 0.75
                                Case LocationManager.Location.Entry.EntryBarricadeQualities.Heavy, LocationManager.Location.Entry.EntryBarricadeQualities.Reinforced
                                    score *= 0.5
                                Case LocationManager.Location.Entry.EntryBarricadeQualities.Fortified
                                    score *= 0.25
                            End Select
                            scores.Add(e, score)
                        End If
                    Next

                    ' Weighted random choice by score. If the roll returns nothing while
                    ' candidates exist, the first item is used.
                    z.AttackingEntrance = scores.RollForRandomElementBasedOnScores
                    If z.AttackingEntrance Is Nothing And scores.Count > 0 Then z.AttackingEntrance = scores.FirstItem
                    If z.AttackingEntrance IsNot Nothing Then
                        ' Zombies that picked the same entrance are grouped, so each entrance is
                        ' attacked once by its whole group.
                        If entrances.ContainsKey(z.AttackingEntrance) = False Then
                            entrances.Add(z.AttackingEntrance, New ZombieCollection)
                        End If
                        entrances.Item(z.AttackingEntrance).Add(z)
                    End If
                Else : z.AttackingEntrance = Nothing
                End If
            End If
        Next

        ' Attacks run only after every zombie has chosen, so each group's full size is known.
        For Each group As KeyValuePair(Of LocationManager.Location.Entrance, ZombieCollection) In entrances
            Dim ent As LocationManager.Location.Entrance = group.Key
            Dim zc As ZombieCollection = group.Value
            'Do the attack. Wow! Simple. Sweet!
            BattleManager.AttackEntrance(zc, ent)
        Next

    End Sub

    ''' <summary>
    ''' True if any survivor in the location has BreachingCombatMode set.
    ''' </summary>
    Private Shared Function SurvivorsBreaching(ByVal l As LocationManager.Location)
        'Checks to see if survivors are breaching the location.
        For Each s As SurvivorManager.Survivor In l.Survivors
            If s.BreachingCombatMode = True Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Clears the per-turn movement and entrance-attack flags, so MoveZombies can move each zombie
    ''' again.
    ''' </summary>
    Public Shared Sub ResetZombieMovedFlag()
        For Each z As Zombie In _zombies
            z.HasMoved = False
            z.HasAttackedEntrance = False
        Next
    End Sub

    ''' <summary>
    ''' Clears the per-turn action flags and lowers Aggression by 1, to no less than 0, for every
    ''' zombie.
    ''' </summary>
    Public Shared Sub DoZombieUpkeep()
        For Each z As Zombie In _zombies
            z.HasAttackedEntry = False
            z.HasActed = False
            z.Aggression = Math.Max(0, z.Aggression - 1)
        Next
    End Sub

    ''' <summary>
    ''' Fills each building's rooms with new zombies, skipping the starting location. These zombies
    ''' have no town bit, so MoveZombies leaves them out of map movement.
    ''' </summary>
    Public Shared Sub SeedInitialZombies(ByRef map As MapManager.TownMap)
        'Each location gets a random number of zombies based on its type.
        For Each b As MapManager.Building In map.Buildings
            Dim zombieLimit As Integer = 0

            If GameState.Locations.StartingLocation Is b.Location Then Continue For

            ' The count range depends on the location type; types not listed get 0 zombies.
            Select Case b.Location.LocationType
                Case LocationManager.LocationTypes.Hospital : zombieLimit = RND.Next(25, 35)
                Case LocationManager.LocationTypes.PoliceStation : zombieLimit = RND.Next(25, 35)
                Case LocationManager.LocationTypes.Bank : zombieLimit = RND.Next(5, 8)
                Case LocationManager.LocationTypes.Church : zombieLimit = RND.Next(15, 25)
                Case LocationManager.LocationTypes.Factory : zombieLimit = RND.Next(2, 6)
                Case LocationManager.LocationTypes.Hotel : zombieLimit = RND.Next(15, 25)
                Case LocationManager.LocationTypes.House : zombieLimit = RND.Next(0, 2)
                Case LocationManager.LocationTypes.Library : zombieLimit = RND.Next(10, 15)
                Case LocationManager.LocationTypes.School : zombieLimit = RND.Next(15, 25)
                Case LocationManager.LocationTypes.Store : zombieLimit = RND.Next(1, 3)
                Case LocationManager.LocationTypes.University : zombieLimit = RND.Next(15, 25)
                Case LocationManager.LocationTypes.Warehouse : zombieLimit = RND.Next(2, 4)
            End Select

            ' Working copy of the rooms. Full rooms are removed from it, and seeding stops once
            ' none are left.
            Dim rooms As New List(Of LocationManager.Location.Room)
            rooms.AddRange(b.Location.Rooms)

            'Randomly seed zombies.
            For i As Integer = 1 To zombieLimit
                If rooms.Count <= 0 Then Exit For
                Dim z As New Zombie(True)
                Zombies.Add(z)

                ' A random room index is chosen; a room that reaches capacity is dropped, so later
                ' zombies go elsewhere.
                Dim r As Integer = RND.Next(rooms.Count - 1)
                rooms.Item(r).Zombies.Add(z)
                If rooms.Item(r).AtMaximumCapacity(0) Then rooms.RemoveAt(r)
            Next
        Next
    End Sub

    Public Shared Sub DoReanimations()
        ' Walks an array copy because dead survivors are removed from the list inside the loop.
        For Each ds As SurvivorManager.DeadSurvivor In GameState.Survivors.DeadSurvivors.ToArray
            ds.ReanimationDelay -= 1

            ' When the delay runs out, the entry is removed whether or not reanimation happens.
            ' The reanimation event runs only if the location still has a corpse.
            If ds.ReanimationDelay <= 0 Then
                GameState.Survivors.DeadSurvivors.Remove(ds)

                If ds.AtLocation IsNot Nothing Then
                    If ds.AtLocation.GetCorpseCount > 0 Then
                        'Reanimate the survivor, mark him as dead for now.
                        SurvivorManager.DoSurvivorReanimationEvent(ds)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set on the first AddNewZombiesToTown call so the limit and batch sizes are scaled only once;
    ''' ClearGame does not reset it.
    ''' </summary>
    Private Shared ZombieGenerationInitialised As Boolean = False
    Private Shared MinimumZombiesToGenerate As Integer = 4
    Private Shared MaximumZombiesToGenerate As Integer = 6

    ''' <summary>
    ''' Adds new zombies to the town so the game never is empty of them.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AddNewZombiesToTown()
        ' One-time scaling by game mode, then by flow rate. Integer fields multiplied by Single
        ' values are rounded to even. For example, Survive on "low" gives a limit of 300 and
        ' batches of 1 to 2. Another mode on "high" gives 750, with min 4.5 rounded to 4 and max
        ' 7.5 rounded to 8.
        If ZombieGenerationInitialised = False Then
            ZombieGenerationInitialised = True
            'Now we initialise the game mode settings!

            Select Case GameManager.CurrentGameMode
                Case GameManager.GameModes.Survive
                    GlobalZombieLimit *= 1.0F
                    MinimumZombiesToGenerate = 2
                    MaximumZombiesToGenerate = 4
                Case Else
                    GlobalZombieLimit *= 1.0F
                    MinimumZombiesToGenerate = 3
                    MaximumZombiesToGenerate = 5
            End Select

            Select Case GameManager.GameOptions.ZombieFlowRate
                Case "low"
                    GlobalZombieLimit *= 0.5F
                    MinimumZombiesToGenerate *= 0.5F
                    MaximumZombiesToGenerate *= 0.5F
                Case "medium", "default"
                    GlobalZombieLimit *= 1.0F
                    MinimumZombiesToGenerate *= 1.0F
                    MaximumZombiesToGenerate *= 1.0F
                Case "high"
                    GlobalZombieLimit *= 1.25F
                    MinimumZombiesToGenerate *= 1.5F
                    MaximumZombiesToGenerate *= 1.5F
            End Select
        End If

        ' New zombies are added only while the collection is below the limit. A whole batch is
        ' added at once, so the count can end a little over the limit.
        If _zombies.Count < GlobalZombieLimit Then
            Dim newzombies As Integer = RND.Next(MinimumZombiesToGenerate, MaximumZombiesToGenerate)

            For i As Integer = 1 To newzombies
                ' Each new zombie starts on a random outer cell. It is registered on that bit and
                ' in the global collection, which is what MoveZombies and Kill expect.
                Dim tb As MapManager.TownBit = MapManager.GetRandomOuterCell()

                Dim z As New Zombie(True)
                z.CurrentTownBit = tb
                tb.Zombies.Add(z)
                Zombies.Add(z)
            Next
            DebugManager.Log.Write("Warning: Added " & newzombies.ToString & " zombie(s) to the map.", False)
        End If
    End Sub

    ''' <summary>
    ''' Reset the Zombie Manager.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub ClearGame()
        ' Empties the zombie collection only; the limits, caches and flags are left as they are.
        _zombies.Clear()
    End Sub

#End Region

End Class
