' Ranks survivors for combat, merges several battle results into one, and swaps a ranged weapon
' for a default melee weapon when a shared item pool has no usable matching ammunition. It also
' defines the result records that battles fill in. CombineBattleResults folds a list of
' BattleResult values into a fresh one. It appends per-survivor lists and reconciles the alive,
' killed and infected collections so that a death in any input wins. The weapon switch keeps a
' running ammoCount passed by reference, so several survivors checked in turn draw against the
' same pool. BarricadeResult stores starting barricade values but reads ending values live from
' its entrance.
Partial Public Class BattleManager


#Region "Classes"

#Region "Results"

#End Region

#End Region

#Region "Enumerators"

#End Region

#Region "Methods"


#Region "BattleLogic"

#Region "Helpers"

#End Region

#End Region

#Region "Melee"

#End Region

#Region "Ranged"

#End Region

#Region "Barricades"

#End Region

#End Region

#Region "Combatants"

#End Region

#Region "Utility"

    ''' <summary>
    ''' Scores each survivor as Acumen.Full times two plus Vigour.Full and returns them highest
    ''' first. For example, acumen 5 and vigour 3 scores 13, while acumen 4 and vigour 6 scores 14,
    ''' so the second survivor comes first. Acumen counts double, so it outweighs an equal amount of
    ''' vigour.
    ''' </summary>
    Public Shared Function GetSurvivorsOrderedByBestCombatants(ByVal survivors As SurvivorManager.SurvivorCollection) As SurvivorManager.SurvivorCollection
        Dim orderedSurvs As New GameManager.Collections.ScoreCollection(Of SurvivorManager.Survivor)
        orderedSurvs.SortMode = GameManager.Collections.SortModes.Descending
        For Each s As SurvivorManager.Survivor In survivors
            Dim score As Single = s.Statistics.Acumen.Full * 2 + s.Statistics.Vigour.Full
            orderedSurvs.Add(s, score)
        Next
        Dim bestOrderedSurvivors As New SurvivorManager.SurvivorCollection
        ' The new collection is filled in whatever order the descending score collection
        ' enumerates, and the input collection itself is not reordered.
        bestOrderedSurvivors.AddRange(orderedSurvs)
        Return bestOrderedSurvivors
    End Function

#Region "Results"

    ''' <summary>
    ''' An empty list gives a result with SurvivorsWon True and zero duration. Only durations,
    ''' survivor outcomes, per-survivor lists, information strings and fired traps are merged. Other
    ''' fields, such as barricade results, enemy collections and zombies involved, stay at their
    ''' defaults.
    ''' </summary>
    Public Shared Function CombineBattleResults(ByVal resultsList As List(Of BattleResult)) As BattleResult
        Dim finalResult As BattleResult = New BattleResult
        ' Starts True so that the combined result counts as a win only if no input reports a loss.
        finalResult.SurvivorsWon = True
        For Each result As BattleResult In resultsList
            With finalResult
                .BattleDurationInMinutes += result.BattleDurationInMinutes
                For Each survivor As SurvivorManager.Survivor In result.SurvivorBattleResults.Keys
                    ' The first time a survivor appears, a new entry is registered and linked to
                    ' it, and later results append onto that same entry. Only the list fields are
                    ' carried over; the single-value BattleAction, CombatDistance and
                    ' DestroyedWeapon fields stay at their defaults.
                    Dim curSurvBattleResult As SurvivorBattleResult = New SurvivorBattleResult
                    If (finalResult.SurvivorBattleResults.ContainsKey(survivor)) Then
                        curSurvBattleResult = finalResult.SurvivorBattleResults(survivor)
                    Else
                        finalResult.SurvivorBattleResults.Add(survivor, curSurvBattleResult)
                        curSurvBattleResult.Survivor = survivor
                    End If
                    Dim survBattleResult As SurvivorBattleResult = result.SurvivorBattleResults(survivor)
                    curSurvBattleResult.AllBattleActions.AddRange(survBattleResult.AllBattleActions)
                    curSurvBattleResult.AllCombatDistances.AddRange(survBattleResult.AllCombatDistances)
                    curSurvBattleResult.AllRooms.AddRange(survBattleResult.AllRooms)
                    curSurvBattleResult.AttacksAgainstSurvivorResults.AddRange(survBattleResult.AttacksAgainstSurvivorResults)
                    curSurvBattleResult.AttacksAgainstZombiesResults.AddRange(survBattleResult.AttacksAgainstZombiesResults)
                    curSurvBattleResult.AttacksFromSurvivorResults.AddRange(survBattleResult.AttacksFromSurvivorResults)
                    curSurvBattleResult.AttacksFromZombiesResults.AddRange(survBattleResult.AttacksFromZombiesResults)
                Next
                ' A survivor already recorded as killed by an earlier result is not added back as
                ' alive.
                For Each s As SurvivorManager.Survivor In result.SurvivorsAlive
                    If (Not .SurvivorsAlive.Contains(s) And Not .SurvivorsKilled.Contains(s)) Then
                        .SurvivorsAlive.Add(s)
                    End If
                Next
                ' A death found in a later result also removes that survivor from the alive set,
                ' so killed wins whatever the order. For example, alive in the first battle and
                ' killed in the second ends up killed only.
                For Each s As SurvivorManager.Survivor In result.SurvivorsKilled
                    If (Not .SurvivorsKilled.Contains(s)) Then
                        .SurvivorsKilled.Add(s)
                        If (.SurvivorsAlive.Contains(s)) Then
                            .SurvivorsAlive.Remove(s)
                        End If
                    End If
                Next
                ' Infection is a plain union, and survivors are never removed from it, even if
                ' killed.
                For Each s As SurvivorManager.Survivor In result.SurvivorsInfected
                    If (Not .SurvivorsInfected.Contains(s)) Then
                        .SurvivorsInfected.Add(s)
                    End If
                Next
                If (result.SurvivorsWon = False) Then .SurvivorsWon = False
                ' When two results share a key, the value from the earliest result in the list is
                ' kept.
                For Each key As String In result.InformationStrings.Keys
                    If (Not .InformationStrings.ContainsKey(key)) Then
                        .InformationStrings.Add(key, result.InformationStrings(key))
                    End If
                Next
                ' Traps are appended without checking for duplicates, so a trap reported by two
                ' results appears twice.
                .FiredTraps.AddRange(result.FiredTraps)
            End With
        Next
        Return finalResult
    End Function

#End Region

    ''' <summary>
    ''' Starts from zero claimed rounds. The literal is passed by reference, so the increment is
    ''' lost, which only matters for a single check.
    ''' </summary>
    Public Shared Sub SwitchSurvivorFromRangedToMeleeIfRequired(ByVal s As SurvivorManager.Survivor, ByVal itemPool As ItemManager.ItemCollection)
        Call SwitchSurvivorFromRangedToMeleeIfRequired(s, itemPool, 0)
    End Sub

    ''' <summary>
    ''' ammoCount is how many rounds earlier calls have already claimed from this pool. Matching
    ''' stacks count as usable only while their combined Quantity exceeds that count: a stack of 3
    ''' with ammoCount 3 is treated as empty. Finding usable ammo raises ammoCount by one, so
    ''' callers can pass the same variable for each survivor in turn.
    ''' </summary>
    Public Shared Sub SwitchSurvivorFromRangedToMeleeIfRequired(ByVal s As SurvivorManager.Survivor, ByVal itemPool As ItemManager.ItemCollection, ByRef ammoCount As Integer)
        Dim survivorAmmoItems As New ItemManager.ItemCollection
        ' With no pool, the ammunition list stays empty, so any ranged weapon is always swapped
        ' for a melee one.
        If (itemPool IsNot Nothing) Then survivorAmmoItems = itemPool.GetItemsOfType(ItemManager.Item.GameItemTypes.Ammunition, False)
        ' Survivors with no weapon or a non-ranged weapon are left untouched.
        If (s.BattleProperties.AssignedWeapon IsNot Nothing AndAlso s.BattleProperties.AssignedWeapon.GetWeaponType = ItemManager.Item.WeaponType.Ranged) Then
            Dim weaponProps As ItemManager.Item.WeaponProperties = s.BattleProperties.AssignedWeapon.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
            Dim weaponHasNoAmmo As Boolean = True
            Dim matchingAmmoQuantity As Integer = 0
            For Each i As ItemManager.Item In survivorAmmoItems
                Dim ammoProps As ItemManager.Item.AmmunitionProperties = i.GetProperty(ItemManager.Item.GameItemTypes.Ammunition)
                ' Matching stacks are added together and tested against the running count, so the
                ' count is spread across several matching stacks.
                If (ammoProps.WeaponType = weaponProps.AmmunitionType) Then matchingAmmoQuantity += i.Quantity
                ' The test also runs after non-matching stacks. For example, for a pistol with
                ' ammoCount 2 and stacks of pistol 1, rifle 5 and pistol 2, the totals are 1, 1
                ' and 3. Only the third stack gives 3 minus 2 greater than zero, so ammo is usable
                ' and ammoCount becomes 3.
                If (matchingAmmoQuantity - ammoCount > 0) Then
                    weaponHasNoAmmo = False
                    ammoCount += 1
                    Exit For
                End If
            Next
            If (weaponHasNoAmmo) Then
                Dim meleeWeapon As ItemManager.Item = Nothing
                ' The default melee weapon depends on the ranged weapon's ammunition type, and
                ' pistol ammunition is split further by the SMG flag.
                Select Case (weaponProps.AmmunitionType)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol
                        If (weaponProps.IsSMG) Then
                            meleeWeapon = ItemManager.DefaultSMGMelee.Clone(False)
                        Else
                            meleeWeapon = ItemManager.DefaultPistolMelee.Clone(False)
                        End If
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle : meleeWeapon = ItemManager.DefaultRifleMelee.Clone(False)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun : meleeWeapon = ItemManager.DefaultShotgunMelee.Clone(False)
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow : meleeWeapon = ItemManager.DefaultCrossbowMelee.Clone(False)
                End Select
                ' Any ammunition type without a case above falls back to a fist weapon built for
                ' this survivor.
                If (meleeWeapon Is Nothing) Then
                    meleeWeapon = CreateFistWeapon(s)
                End If
                s.BattleProperties.AssignedWeapon = meleeWeapon
                ' Ammunition is cleared because the replacement weapon is melee.
                s.BattleProperties.AssignedAmmunition = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per-survivor record of one battle. The single-value fields hold one outcome, while the
    ''' All-prefixed and attack lists hold every entry and are what CombineBattleResults
    ''' concatenates across battles.
    ''' </summary>
    Public Class SurvivorBattleResult

        Public Enum SurvivorBattleActions
            Evade
            Fight
            Move
            Escape
            Stay
        End Enum

        Public Enum CombatDistances
            Close
            Near
            Far
        End Enum

        Public Property Survivor As SurvivorManager.Survivor
        Public Property BattleAction As SurvivorBattleActions
        Public Property AllBattleActions As New List(Of SurvivorBattleActions)
        Public Property CombatDistance As CombatDistances
        Public Property AllCombatDistances As New List(Of CombatDistances)
        Public Property DestroyedWeapon As ItemManager.Item = Nothing
        Public Property DestroyedWeapons As New List(Of ItemManager.Item)
        Public Property AttacksAgainstZombiesResults As New List(Of ZombieManager.Zombie.DamageResult)
        Public Property AttacksFromZombiesResults As New List(Of SurvivorManager.Survivor.DamageResult)
        Public Property AttacksAgainstSurvivorResults As New List(Of SurvivorManager.Survivor.DamageResult)
        Public Property AttacksFromSurvivorResults As New List(Of SurvivorManager.Survivor.DamageResult)
        Public Property AllRooms As New List(Of LocationManager.Location.Room)

    End Class

    ''' <summary>
    ''' Records how one entrance's barricade changed. The caller sets the starting values, and the
    ''' ending values are read from the entrance whenever they are requested, so they follow any
    ''' later change to it.
    ''' </summary>
    Public Class BarricadeResult

        ''' <summary>
        ''' The ending properties dereference this entrance, so it must not be Nothing when they are
        ''' read.
        ''' </summary>
        Public Sub New(ByVal e As LocationManager.Location.Entrance)
            Entrance = e
        End Sub

        Public Property Entrance As LocationManager.Location.Entrance
        Public Property StartingBarricadeStrength As Integer = 0
        Public ReadOnly Property EndingBarricadeStrength As Integer
            Get
                Return Entrance.BarricadeStrength
            End Get
        End Property
        Public Property StartingBarricadeQuality As LocationManager.Location.Entry.EntryBarricadeQualities = LocationManager.Location.Entry.EntryBarricadeQualities.None
        Public ReadOnly Property EndingBarricadeQuality As LocationManager.Location.Entry.EntryBarricadeQualities
            Get
                Return Entrance.BarricadeQuality
            End Get
        End Property
        ''' <summary>
        ''' Count of zombies that got through this entrance, starting at zero.
        ''' </summary>
        Public Property ZombiesPassedThrough As Integer = 0

    End Class

    Public Partial Class BattleResult

        ''' <summary>
        ''' Keyed by survivor, and CombineBattleResults merges entries whose keys match across
        ''' results.
        ''' </summary>
        Public Property SurvivorBattleResults As New Dictionary(Of SurvivorManager.Survivor, SurvivorBattleResult)
        Public Property EnemySurvivorBattleResults As New Dictionary(Of SurvivorManager.Survivor, SurvivorBattleResult)
        ''' <summary>
        ''' A new BattleResult defaults to False here, while CombineBattleResults starts from True
        ''' and clears it on any loss.
        ''' </summary>
        Public Property SurvivorsWon As Boolean
        Public Property ProtectiveItemsEquipped As New ItemManager.ItemCollection
        Public Property SurvivorsKilled As New SurvivorManager.SurvivorCollection
        Public Property SurvivorsAlive As New SurvivorManager.SurvivorCollection
        Public Property SurvivorsInfected As New SurvivorManager.SurvivorCollection
        Public Property SurvivorDeathLocation As New Dictionary(Of SurvivorManager.Survivor, LocationManager.Location)
        Public Property SurvivorDeathRoom As New Dictionary(Of SurvivorManager.Survivor, LocationManager.Location.Room)
        Public Property EnemySurvivorsKilled As New SurvivorManager.SurvivorCollection
        Public Property EnemySurvivorsAlive As New SurvivorManager.SurvivorCollection

        Public Property BarricadeResults As New Dictionary(Of LocationManager.Location.Entrance, BarricadeResult)
        Public Property FiredTraps As New List(Of TrapResult)
        Public Property MaxDurationReached As Boolean
        Public Property SurvivorCombatGroups As New Dictionary(Of SurvivorManager.Survivor, SurvivorManager.SurvivorCollection)
        Public Property SurvivorCombatGroupRooms As New Dictionary(Of SurvivorManager.Survivor, LocationManager.Location.Room)
        Public Property SurvivorCombatGroupStrings As New List(Of String)
        Public Property BattleStarted As Boolean = False

        Public Property InformationStrings As New Dictionary(Of String, String)
        Public Property PrependStrings As New List(Of String)
        Public Property TimeStamp As Date

        Public Property ZombiesInvolved As New ZombieManager.ZombieCollection
        Public Property AverageMeleeProtectionValue As Single
        Public Property AverageRangedProtectionValue As Single
        Public Property AreSurvivorsBreaching As Boolean = False
        Public ReadOnly Property BattleSignificance As Integer
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' Minutes of this battle, and CombineBattleResults sums them across battles.
        ''' </summary>
        Public Property BattleDurationInMinutes As Integer

    End Class

#End Region

End Class
