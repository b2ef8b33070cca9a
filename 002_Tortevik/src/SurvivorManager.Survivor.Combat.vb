' Combat support for survivors: a per-battle state holder, keyed integer modifier sets,
' stat-derived skills, and the damage and infection routines run when a survivor is hit. A hit
' from another survivor goes through the weapon overload of ApplyDamage, which asks
' GetSurvivorOnSurvivorInjury for an injury chosen by damage band and by whether the weapon is
' melee. A hit from a zombie goes through the zombie overload, which rolls weighted injuries and
' may call Infect to advance or start infection. Both paths fill a DamageResult, apply the injury
' through Inflict, and may queue the injury tutorial for non-NPC survivors.
' SurvivorBattleProperties carries grabs, assigned gear, position, cooldown and defense bonuses
' through a battle, and its Reset releases grabs and clears that state.
Partial Public Class SurvivorManager

    Partial Public Class Survivor
        Inherits BattleManager.Entity

        ''' <summary>
        ''' Per-battle state for one survivor, tied back to its owner through the private Survivor
        ''' reference that Reset and GetBattlePositionAsCombatDistance both read, so an instance
        ''' built with the parameterless constructor has no owner for those methods to use.
        ''' </summary>
        Public Class SurvivorBattleProperties
            Private _Survivor As Survivor
            ''' <summary>
            ''' Zombies currently holding this survivor; Reset walks this list to clear each
            ''' zombie's GrabbedSurvivor link before emptying it, so both sides of the grab are
            ''' released together.
            ''' </summary>
            Private _GrabbedByZombies As New ZombieManager.ZombieCollection
            Private _assignedWeapon As ItemManager.Item = Nothing
            Private _AssignedAmmunition As ItemManager.Item = Nothing
            ''' <summary>
            ''' Defaults to 0 here, but Reset puts it back to 1, so a reset survivor and a freshly
            ''' built one start at different positions.
            ''' </summary>
            Private _BattlePosition As Integer = 0
            ''' <summary>
            ''' Counts zombie hits that landed; the zombie overload of ApplyDamage compares it to a
            ''' tweakable threshold to unlock broken-bone injuries and then adds one.
            ''' </summary>
            Private _CumulativeAttacksFromZombies As Integer = 0
            Private _TicksWithoutActing As Integer = 0
            ''' <summary>
            ''' Set back to 0 by Reset.
            ''' </summary>
            Private _RangedWeaponCooldown As Integer = 0

            Private _ForcedAccuracy As Integer = 0
            Private _ForcedDamage As Integer = 0
            Private _ForcedMaxTargets As Integer

            Public Sub New()

            End Sub

            Public Sub New(ByVal s As Survivor)
                _Survivor = s
            End Sub

            Private Property Survivor() As Survivor
                Get
                    Return _Survivor
                End Get
                Set(ByVal value As Survivor)
                    _Survivor = value
                End Set
            End Property

            Public Property GrabbedByZombies() As ZombieManager.ZombieCollection
                Get
                    Return _GrabbedByZombies
                End Get
                Set(ByVal value As ZombieManager.ZombieCollection)
                    _GrabbedByZombies = value
                End Set
            End Property

            Public Property AssignedWeapon() As ItemManager.Item
                Get
                    Return _assignedWeapon
                End Get
                Set(ByVal value As ItemManager.Item)
                    _assignedWeapon = value
                    If _assignedWeapon IsNot Nothing Then
                        If _assignedWeapon.CannotBeEquipped = True Then
                        End If
                    End If
                End Set
            End Property

            Public Property AssignedAmmunition() As ItemManager.Item
                Get
                    Return _AssignedAmmunition
                End Get
                Set(ByVal value As ItemManager.Item)
                    _AssignedAmmunition = value
                End Set
            End Property

            Public Property BattlePosition() As Integer
                Get
                    Return _BattlePosition
                End Get
                Set(ByVal value As Integer)
                    _BattlePosition = value
                End Set
            End Property

            Public Property CumulativeAttacksFromZombies() As Integer
                Get
                    Return _CumulativeAttacksFromZombies
                End Get
                Set(ByVal value As Integer)
                    _CumulativeAttacksFromZombies = value
                End Set
            End Property

            Public Property TicksWithoutActing() As Integer
                Get
                    Return _TicksWithoutActing
                End Get
                Set(ByVal value As Integer)
                    _TicksWithoutActing = value
                End Set
            End Property

            Public Property RangedWeaponCooldown() As Integer
                Get
                    Return _RangedWeaponCooldown
                End Get
                Set(ByVal value As Integer)
                    _RangedWeaponCooldown = value
                End Set
            End Property

            Public Property MeleeDefenseBonus() As Single = 0
            Public Property RangedDefenseBonus() As Single = 0
            Public Property DefenseBonusesSet() As Boolean = False

            Public Property ForcedAccuracy() As Integer
                Get
                    Return _ForcedAccuracy
                End Get
                Set(ByVal value As Integer)
                    _ForcedAccuracy = value
                End Set
            End Property

            Public Property ForcedDamage() As Integer
                Get
                    Return _ForcedDamage
                End Get
                Set(ByVal value As Integer)
                    _ForcedDamage = value
                End Set
            End Property

            Public Property ForcedMaxTargets() As Integer
                Get
                    Return _ForcedMaxTargets
                End Get
                Set(ByVal value As Integer)
                    _ForcedMaxTargets = value
                End Set
            End Property

            ''' <summary>
            ''' Maps position to a distance band. When beingAttacked is True, positions 0 and 1 give
            ''' Close, 2 and 3 give Near, and anything else, including negatives and 4 upward, gives
            ''' Far; for example position 5 gives Far. Otherwise position is ignored and only the
            ''' owner's breaching state matters.
            ''' </summary>
            Public Function GetBattlePositionAsCombatDistance(Optional ByVal beingAttacked As Boolean = False) As BattleManager.SurvivorBattleResult.CombatDistances
                If beingAttacked Then
                    Select Case BattlePosition
                        Case 0, 1
                            Return BattleManager.SurvivorBattleResult.CombatDistances.Close
                        Case 2, 3
                            Return BattleManager.SurvivorBattleResult.CombatDistances.Near
                        Case Else
                            Return BattleManager.SurvivorBattleResult.CombatDistances.Far
                    End Select
                Else
                    ' A survivor who just breached or breached last turn fights at Near; every
                    ' other breaching state gives Close.
                    If Me.Survivor.BreachingState = BreachingStates.JustBreached Or Me.Survivor.BreachingState = BreachingStates.BreachedLastTurn Then
                        Return BattleManager.SurvivorBattleResult.CombatDistances.Near
                    Else
                        Return BattleManager.SurvivorBattleResult.CombatDistances.Close
                    End If
                End If
            End Function

            ''' <summary>
            ''' Returns the survivor to a between-battles state. Grabs and cooldown are always
            ''' cleared; gear is dropped and unassigned only outside breaching combat, so a survivor
            ''' mid-breach keeps its assigned weapon and ammunition across the reset.
            ''' </summary>
            Public Sub Reset()
                ' Each grabbing zombie loses its link to this survivor first; only after that loop
                ' is the collection cleared, since clearing first would leave those zombies still
                ' pointing here.
                For Each z As ZombieManager.Zombie In GrabbedByZombies
                    z.BattleProperties.GrabbedSurvivor = Nothing
                Next
                Me.RangedWeaponCooldown = 0
                GrabbedByZombies.Clear()

                If Not Me.Survivor.BreachingCombatMode And Me.Survivor.BreachingState = BreachingStates.None Then
                    ' With no location there is nowhere to drop gear, so the items stay in the
                    ' survivor's inventory, yet the assignments below are still cleared.
                    If Survivor.Location IsNot Nothing Then
                        Dim location As LocationManager.Location = Survivor.Location
                        Dim surv As SurvivorManager.Survivor = Survivor
                        If Me.AssignedWeapon IsNot Nothing Then
                            ' Fists and temporary weapons are not moved; any other weapon leaves
                            ' the inventory and is added to the location unless the location
                            ' already lists it, which keeps it from appearing twice.
                            If Not ItemManager.IsFists(Me.AssignedWeapon) AndAlso Not Me.AssignedWeapon.Temporary Then
                                surv.Items.Remove(Me.AssignedWeapon)
                                If Not location.GetAllItems.Contains(Me.AssignedWeapon) Then location.AddItem(Me.AssignedWeapon)
                            End If
                        End If
                        If Me.AssignedAmmunition IsNot Nothing Then
                            ' The whole assigned stack is removed by its own quantity and the same
                            ' item object is added to the location, with no duplicate check unlike
                            ' the weapon.
                            surv.Items.RemoveQuantity(Me.AssignedAmmunition, Me.AssignedAmmunition.Quantity)
                            location.AddItem(Me.AssignedAmmunition)
                        End If
                    End If
                    Me.AssignedWeapon = Nothing
                    Me.AssignedAmmunition = Nothing
                End If

                ' Movement history, position, hit count, idle ticks and defense bonuses are reset
                ' regardless of the breaching state checked above.
                Me.Movements.Clear()
                Me.BattlePosition = 1
                Me.CumulativeAttacksFromZombies = 0
                Me.TicksWithoutActing = 0
                Me.MeleeDefenseBonus = 0
                Me.RangedDefenseBonus = 0
                ' Cleared together with both bonuses so the flag and the bonus values stay in
                ' step.
                Me.DefenseBonusesSet = False
            End Sub

            ''' <summary>
            ''' Each entry is a two-room list built by AddMovement, index 0 the room left and index
            ''' 1 the room entered.
            ''' </summary>
            Public Property Movements() As New List(Of List(Of LocationManager.Location.Room))

            ''' <summary>
            ''' Appends a new pair and fills it through the last index, so from/to order in each
            ''' entry matches the argument order.
            ''' </summary>
            Public Sub AddMovement(ByVal fromRoom As LocationManager.Location.Room, ByVal toRoom As LocationManager.Location.Room)
                Me.Movements.Add(New List(Of LocationManager.Location.Room))
                Movements.Item(Movements.Count - 1).Add(fromRoom)
                Movements.Item(Movements.Count - 1).Add(toRoom)
            End Sub
        End Class

        ''' <summary>
        ''' A named set of integer adjustments whose sum is read through Total; each key holds at
        ''' most one value.
        ''' </summary>
        Public Class SurvivorModifiers
            Private _modifiers As New Dictionary(Of String, Integer)
            Public Sub Add(ByVal key As String, ByVal value As Integer)
                ' Adding an existing key replaces its value instead of throwing, as Dictionary.Add
                ' would for a duplicate key.
                If _modifiers.ContainsKey(key) Then _modifiers.Remove(key)
                _modifiers.Add(key, value)
            End Sub
            ''' <summary>
            ''' Removing a key that is absent does nothing.
            ''' </summary>
            Public Sub Remove(ByVal key As String)
                If _modifiers.ContainsKey(key) Then _modifiers.Remove(key)
            End Sub
            ''' <summary>
            ''' Reading a key that was never added throws KeyNotFoundException from the dictionary;
            ''' assigning through this property adds the key or overwrites it.
            ''' </summary>
            Default Public Property Value(ByVal key As String) As Integer
                Get
                    Return _modifiers.Item(key)
                End Get
                Set(value As Integer)
                    _modifiers.Item(key) = value
                End Set
            End Property
            ''' <summary>
            ''' Sums every stored value; with no entries the result is 0, and for example entries of
            ''' 5 and -2 give 3. The sum is an Integer, so totals past its range raise an overflow
            ''' error under default checked arithmetic.
            ''' </summary>
            Public ReadOnly Property Total() As Integer
                Get
                    Dim runningTotal As Integer
                    For Each modValue As Integer In _modifiers.Values
                        runningTotal = runningTotal + modValue
                    Next
                    Return runningTotal
                End Get
            End Property
        End Class

        Partial Public Class SurvivorSkills
            ''' <summary>
            ''' These field initializers build placeholder skills that the constructor replaces, so
            ''' every skill read through the properties below is the stat-based one.
            ''' </summary>
            Private _guns As New Skill
            Private _medical As New Skill
            Private _melee As New Skill
            Private _survival As New Skill
            Private _search As New Skill
            Private _resourcefulness As New Skill
            Private _intimidation As New Skill
            Private _diplomacy As New Skill

            ''' <summary>
            ''' Binds each skill to shared Stat objects from the given statistics rather than to
            ''' numbers, with the first stat passed as the primary one; for example Melee draws on
            ''' Vigour then Grit with Split_75_25, and Guns on Acumen, Grit then Wits with
            ''' Split_40_40_20.
            ''' </summary>
            Public Sub New(ByVal statReference As SurvivorStatistics)
                _guns = New Skill(statReference.Acumen, statReference.Grit, statReference.Wits, Skill.SplitModes.Split_40_40_20)
                _medical = New Skill(statReference.Wits, statReference.Acumen, statReference.Grit, Skill.SplitModes.Split_60_30_10)
                _melee = New Skill(statReference.Vigour, statReference.Grit, Skill.SplitModes.Split_75_25)
                _survival = New Skill(statReference.Wits, statReference.Acumen, statReference.Vigour, Skill.SplitModes.Split_34_33_33)
                _search = New Skill(statReference.Acumen, statReference.Wits, Skill.SplitModes.Split_60_40)
                _resourcefulness = New Skill(statReference.Wits, statReference.Acumen, Skill.SplitModes.Split_50_50)
                _intimidation = New Skill(statReference.Vigour, statReference.Grit, statReference.Acumen, Skill.SplitModes.Split_60_30_10)
                _diplomacy = New Skill(statReference.Wits, statReference.Grit, statReference.Acumen, Skill.SplitModes.Split_60_30_10)
            End Sub

            Public ReadOnly Property Guns() As Skill
                Get
                    Return _guns
                End Get
            End Property

            Public ReadOnly Property Medical() As Skill
                Get
                    Return _medical
                End Get
            End Property

            Public ReadOnly Property Melee() As Skill
                Get
                    Return _melee
                End Get
            End Property

            Public ReadOnly Property Survival() As Skill
                Get
                    Return _survival
                End Get
            End Property

            Public ReadOnly Property Search() As Skill
                Get
                    Return _search
                End Get
            End Property

            Public ReadOnly Property Resourcefulness() As Skill
                Get
                    Return _resourcefulness
                End Get
            End Property

            Public ReadOnly Property Intimidation() As Skill
                Get
                    Return _intimidation
                End Get
            End Property

            Public ReadOnly Property Diplomacy() As Skill
                Get
                    Return _diplomacy
                End Get
            End Property

            Partial Public Class Skill
                ''' <summary>
                ''' Name and Trained are only stored here; neither is set by the SurvivorSkills
                ''' constructor.
                ''' </summary>
                Private _name As String
                Private _trained As Boolean


                Public Property Name() As String
                    Get
                        Return _name
                    End Get
                    Set(ByVal value As String)
                        _name = value
                    End Set
                End Property

                Public Property Trained() As Boolean
                    Get
                        Return _trained
                    End Get
                    Set(ByVal value As Boolean)
                        _trained = value
                    End Set
                End Property

                ''' <summary>
                ''' Unused stat slots stay Nothing: the one-stat constructor fills only _stat1, the
                ''' two-stat constructor leaves _stat3 empty.
                ''' </summary>
                Private _stat1 As SurvivorStatistics.Stat
                Private _stat2 As SurvivorStatistics.Stat
                Private _stat3 As SurvivorStatistics.Stat

                Private _splitMode As SplitModes

                Public Property SplitMode() As SplitModes
                    Get
                        Return _splitMode
                    End Get
                    Set(ByVal value As SplitModes)
                        _splitMode = value
                    End Set
                End Property

                ''' <summary>
                ''' Each skill gets its own modifier set at construction; assigning Modifiers swaps
                ''' in another set, which may be shared with whoever supplied it.
                ''' </summary>
                Private _modifierValues As New SurvivorModifiers

                Public Property Modifiers() As SurvivorModifiers
                    Get
                        Return _modifierValues
                    End Get
                    Set(ByVal value As SurvivorModifiers)
                        _modifierValues = value
                    End Set
                End Property

                Public Sub New()

                End Sub

                ''' <summary>
                ''' Leaves the split mode at the enum's default value, since no split is passed for
                ''' a single stat.
                ''' </summary>
                Public Sub New(ByVal primaryStat As SurvivorStatistics.Stat)
                    _stat1 = primaryStat
                End Sub

                ''' <summary>
                ''' With no split given, a two-stat skill uses Split_75_25.
                ''' </summary>
                Public Sub New(ByVal primaryStat As SurvivorStatistics.Stat, ByVal secondaryStat As SurvivorStatistics.Stat, Optional ByVal split As SplitModes = SplitModes.Split_75_25)
                    _stat1 = primaryStat
                    _stat2 = secondaryStat
                    _splitMode = split
                End Sub

                ''' <summary>
                ''' With no split given, a three-stat skill uses Split_50_25_25.
                ''' </summary>
                Public Sub New(ByVal primaryStat As SurvivorStatistics.Stat, ByVal secondaryStat As SurvivorStatistics.Stat, ByVal tertiaryStat As SurvivorStatistics.Stat, Optional ByVal split As SplitModes = SplitModes.Split_50_25_25)
                    _stat1 = primaryStat
                    _stat2 = secondaryStat
                    _stat3 = tertiaryStat
                    _splitMode = split
                End Sub

                ''' <summary>
                ''' Turns a stat level into a rating that rises by 12 per level from Abysmal at 12
                ''' up to Excellent at 84, with Heroic at 90; for example Average gives 48. A level
                ''' not listed falls to Case Else, whose Nothing becomes 0 for an Integer.
                ''' </summary>
                Private Function GetRatingForStat(ByVal stat As SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel) As Integer
                    Select Case stat
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Abysmal
                            Return 12
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Poor
                            Return 24
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Mediocre
                            Return 36
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Average
                            Return 48
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Good
                            Return 60
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Great
                            Return 72
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Excellent
                            Return 84
                        Case SurvivorManager.Survivor.SurvivorStatistics.Stat.StatLevel.Heroic
                            Return 90
                        Case Else
                            Return Nothing
                    End Select
                End Function
            End Class
        End Class

        ''' <summary>
        ''' Applies a hit from another survivor. A dead survivor gets Nothing back, not a result, so
        ''' callers must check for Nothing before reading it; otherwise the result records the
        ''' attacker, raw numbers, weapon and current game date before the injury is chosen.
        ''' </summary>
        Public Function ApplyDamage(ByVal damage As Integer, ByVal accuracy As Integer, ByVal dealingSurvivor As SurvivorManager.Survivor, ByVal attackingWeapon As Tortevik.ItemManager.Item, Optional ByVal causeOfDeathString As String = "") As DamageResult
            If _dead Then
                Return Nothing
            Else
                Dim result As New DamageResult
                result.Survivor = Me
                result.AttackingSurvivor = dealingSurvivor
                result.TimeStamp = GameManager.CurrentDate
                result.RawDamage = damage
                result.RawAccuracy = accuracy
                result.WeaponUsed = attackingWeapon

                ' Nothing from this call means the accuracy roll failed, which is the only way
                ' this path marks a miss.
                Dim injury As Tortevik.SurvivorManager.Injury = GetSurvivorOnSurvivorInjury(accuracy, damage, attackingWeapon)
                If injury Is Nothing Then
                    result.Missed = True
                Else
                    ' The False argument and the cause-of-death text go straight to Inflict, whose
                    ' return value reports a death.
                    Dim killed As Boolean = Inflict(injury, False, causeOfDeathString)
                    result.Injuries.Add(injury)
                    ' Only a non-NPC death sets SurvivorKilled; an NPC killed by Inflict still
                    ' gets a result with SurvivorKilled left False.
                    If killed And Not Me.IsNPC Then result.SurvivorKilled = True
                End If

                ' The tutorial is queued only while the hint has not been shown, nothing is
                ' already queued, the attack hit, and the target is not an NPC.
                If GameManager.GameOptions.ShownInjuryHint = False Then
                    If InterfaceManager.QueueInjuryTutorial = False Then
                        If result IsNot Nothing Then
                            If Not result.Missed Then
                                If Me.IsNPC = False Then InterfaceManager.QueueInjuryTutorial = True
                            End If
                        End If
                    End If
                End If

                Return result
            End If
        End Function

        ''' <summary>
        ''' Picks a survivor-on-survivor injury. The weapon's Weapon property is read first, so the
        ''' attacking weapon must carry weapon properties. The damage is randomised between three
        ''' quarters of the given damage and the full amount, then placed in one of four bands, each
        ''' with its own list.
        ''' </summary>
        Private Function GetSurvivorOnSurvivorInjury(ByVal accuracy As Integer, ByVal damage As Integer, ByVal attackingWeapon As ItemManager.Item) As Injury
            Dim ws As ItemManager.Item.WeaponProperties = attackingWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)

            ' A failed roll returns Nothing, which ApplyDamage treats as a miss.
            If GameManager.Functions.Roll(accuracy) Then
                ' The Double result is rounded when stored as an Integer; for example damage 60
                ' gives a floor of 45, and damage 10 gives 7.5, which rounds to 8.
                Dim damageMin As Integer = damage * 0.75
                Dim damageMax As Integer = damage
                Dim calculatedDamage As Integer = Core.RND.Next(damageMin, damageMax)

                Dim injuryLevels As New List(Of Injury)
                Dim trivialInjuries As New List(Of Injury)
                Dim minorInjuries As New List(Of Injury)
                Dim veryMinorInjuries As New List(Of Injury)
                Dim injurySelected As Injury

                ' Non-melee weapons use one injury per band, from lacerations up to a critical
                ' gunshot wound; melee weapons use contusions and lacerations at the low end and
                ' broken hands, ankles, legs and arms higher up.
                If ws.IsMelee = False Then
                    trivialInjuries.Add(InjuryDatabase.Item("Lacerations"))
                    veryMinorInjuries.Add(InjuryDatabase.Item("Minor gunshot wound"))
                    minorInjuries.Add(InjuryDatabase.Item("Major gunshot wound"))
                    injuryLevels.Add(InjuryDatabase.Item("Critical gunshot wound"))
                Else
                    trivialInjuries.Add(InjuryDatabase.Item("Lacerations"))
                    trivialInjuries.Add(InjuryDatabase.Item("Contusions"))
                    veryMinorInjuries.Add(InjuryDatabase.Item("Lacerations"))
                    veryMinorInjuries.Add(InjuryDatabase.Item("Contusions"))
                    ' Contusions appear twice in this band, so they fill two of the three slots in
                    ' the list.
                    veryMinorInjuries.Add(InjuryDatabase.Item("Contusions"))
                    minorInjuries.Add(InjuryDatabase.Item("Contusions"))
                    minorInjuries.Add(InjuryDatabase.Item("Broken left hand"))
                    minorInjuries.Add(InjuryDatabase.Item("Broken right hand"))
                    minorInjuries.Add(InjuryDatabase.Item("Broken left ankle"))
                    minorInjuries.Add(InjuryDatabase.Item("Broken right ankle"))
                    injuryLevels.Add(InjuryDatabase.Item("Broken left leg"))
                    injuryLevels.Add(InjuryDatabase.Item("Broken right leg"))
                    injuryLevels.Add(InjuryDatabase.Item("Broken left arm"))
                    injuryLevels.Add(InjuryDatabase.Item("Broken right arm"))
                End If

                ' Bands are checked from highest down: 75 and above uses the most severe list, 50
                ' to 74 the next, 25 to 49 the next, and below 25 the trivial list. For example
                ' damage 80 gives a range of 60 to 80, so a roll of 76 lands in the top band while
                ' 62 lands in the 50 band.
                If calculatedDamage >= 75 Then
                    injurySelected = injuryLevels.Item(Core.RND.Next(0, injuryLevels.Count - 1))
                ElseIf calculatedDamage >= 50 Then
                    injurySelected = minorInjuries.Item(Core.RND.Next(0, minorInjuries.Count - 1))
                ElseIf calculatedDamage >= 25 Then
                    injurySelected = veryMinorInjuries.Item(Core.RND.Next(0, veryMinorInjuries.Count - 1))
                Else
                    injurySelected = trivialInjuries.Item(Core.RND.Next(0, trivialInjuries.Count - 1))
                End If

                Return injurySelected
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Exposes the internal progression counter, which Infect and RemoveInfection reset to 0.
        ''' </summary>
        Public Function GetInternalZombieInfectionProgression() As Integer
            Return _internalZombieInfectionProgression
        End Function

        ''' <summary>
        ''' Clears the noticed state, the infection level and the internal counter together, so no
        ''' part of an infection survives.
        ''' </summary>
        Public Sub RemoveInfection()
            InfectionNoticedState = InfectionNoticedStates.None
            ZombieInfectionProgression = ZombieInfectionLevels.None
            _internalZombieInfectionProgression = 0
        End Sub

        ''' <summary>
        ''' Advances infection one level and returns True only when the survivor dies of it. Immune
        ''' survivors and impromptu battle simulations are left untouched and return False.
        ''' </summary>
        Public Function Infect() As Boolean
            If ImmuneToInfection = False And BattleManager.ImpromptuBattleSimulationMode = False Then
                ' The timestamp is taken only when infection starts from None, so later calls keep
                ' the original start time.
                If ZombieInfectionProgression = ZombieInfectionLevels.None Then
                    Me.ZombieInfectionTimeStamp = GameState.Time.Now
                End If

                ' Without a location the level does not advance, although a new infection still
                ' gets its timestamp above.
                If Me.Location IsNot Nothing Then
                    ' A survivor already at Fatal dies here instead of advancing further; any
                    ' lower level steps to the next enum value and restarts the internal counter.
                    If ZombieInfectionProgression = ZombieInfectionLevels.Fatal Then
                        Me.Kill(DeathCauses.ZombieInfection, Nothing, "Engine | Fever from zombie infection")
                        Return True
                    Else
                        ZombieInfectionProgression = ZombieInfectionProgression + 1
                        _internalZombieInfectionProgression = 0
                    End If
                End If
            End If

            Return False
        End Function

        ''' <summary>
        ''' Applies a zombie hit. Unlike the survivor overload there is no dead check, so a result
        ''' is always returned; a miss only sets Missed and records a miss statistic.
        ''' </summary>
        Public Function ApplyDamage(ByVal damage As Integer, ByVal accuracy As Integer, ByVal dealingZombie As ZombieManager.Zombie, Optional ByVal causeOfDeath As String = "") As DamageResult
            Dim result As New DamageResult
            result.Survivor = Me
            result.AttackingZombie = dealingZombie
            result.RawDamage = damage
            result.RawAccuracy = accuracy

            If GameManager.Functions.Roll(accuracy) Then
                GameManager.RecordKeeper.IncrementValue("zombie_hit")
                ' Each injury gets its own roll against its weight, so several can qualify at
                ' once, and one is then picked from those that did.
                Dim possibleInjuries As New Dictionary(Of Injury, Integer)
                possibleInjuries.Add(InjuryDatabase.Item("Contusions"), 100)
                possibleInjuries.Add(InjuryDatabase.Item("Lacerations"), 75)
                possibleInjuries.Add(InjuryDatabase.Item("Concussion"), 15)
                'Possible critical injuries to inflict from zombie attacks
                If Me.BattleProperties.CumulativeAttacksFromZombies >= ZombieManager.Tweakables.MinimumZombieAttacksBeforeCriticalInjuries Then
                    possibleInjuries.Add(InjuryDatabase.Item("Broken left hand"), 10)
                    possibleInjuries.Add(InjuryDatabase.Item("Broken right hand"), 10)
                    possibleInjuries.Add(InjuryDatabase.Item("Broken left arm"), 5)
                    possibleInjuries.Add(InjuryDatabase.Item("Broken right arm"), 5)
                End If

                Dim eligibleInjuries As New List(Of Injury)
                For Each injury As Injury In possibleInjuries.Keys
                    If GameManager.Functions.Roll(possibleInjuries.Item(injury)) Then eligibleInjuries.Add(injury)
                Next

                ' Shuffling before the random pick adds no extra bias; when no injury passed its
                ' roll the list is empty.
                If eligibleInjuries.Count > 0 Then GameManager.Functions.ShuffleList(eligibleInjuries)
                Dim inflictedInjury As Injury = eligibleInjuries.Item(Core.RND.Next(0, eligibleInjuries.Count - 1))
                Dim killed As Boolean = Inflict(inflictedInjury, False, causeOfDeath)
                result.Injuries.Add(inflictedInjury)

                Me.BattleProperties.CumulativeAttacksFromZombies = Me.BattleProperties.CumulativeAttacksFromZombies + 1 'Keeps track of the total number of times the survivor has been attacked by zombies.

                'Check to see if another survivor in the battle was already infected this turn. If so, don't infect this survivor as the zombie horde has already started moving in.
                Dim mayInfect As Boolean = True
                ' Scans every survivor's location, not only this survivor's, in the shared battle
                ' results.
                For Each s As Survivor In Survivors
                    If s.Location IsNot Nothing Then
                        If BattleManager.CumulativeBattleResults.ContainsKey(s.Location) Then
                            If BattleManager.CumulativeBattleResults.Item(s.Location).SurvivorsInfected.Count > 0 Then
                                mayInfect = False
                                DebugManager.Log.Write(Me.Name & " infection prevented as " & BattleManager.CumulativeBattleResults.Item(s.Location).SurvivorsInfected(0).Name & " was already infected this turn.", False)
                                Exit For
                            End If
                        End If
                    End If
                Next

                ' The infection chance comes from the chosen injury, so contusions and lacerations
                ' can differ. An already infected survivor does not set SurvivorInfected again but
                ' still reaches Infect below, so each infecting hit moves the infection one step
                ' further.
                If Core.RND.Next(1, 100) < inflictedInjury.ZombieInfectionChance And mayInfect Then
                    If ZombieInfectionProgression = ZombieInfectionLevels.None Then
                        result.SurvivorInfected = True
                        ' InfectionRecorded keeps the SurvivorsInfected statistic from counting
                        ' the same survivor twice.
                        If Not Me.InfectionRecorded Then
                            GameManager.RecordKeeper.IncrementValue("SurvivorsInfected")
                            Me.InfectionRecorded = True
                        End If
                        DebugManager.Log.Write(Me.Name & " was infected.", False)
                    End If
                    ' Infect can kill a survivor already at the fatal level, and that death is
                    ' merged with any death from Inflict.
                    If Infect() Then killed = True
                End If

                If killed Then result.SurvivorKilled = True
            Else
                result.Missed = True
                GameManager.RecordKeeper.IncrementValue("zombie_miss")
            End If

            ' Result is never Nothing here, so the tutorial depends only on a hit landing on a
            ' non-NPC survivor while the hint is unshown.
            If result IsNot Nothing Then
                If Not result.Missed Then
                    If Me.IsNPC = False Then
                        If GameManager.GameOptions.ShownInjuryHint = False Then
                            If InterfaceManager.QueueInjuryTutorial = False Then InterfaceManager.QueueInjuryTutorial = True
                        End If
                    End If
                End If
            End If

            Return result
        End Function
    End Class

End Class
