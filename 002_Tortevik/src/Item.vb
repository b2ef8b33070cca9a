' Defines weapon statistics, item placement rules and item category enums inside ItemManager.Item,
' plus an Equipper that lends pooled items to survivors, a generic ordered key/value list, and the
' stacking add and remove logic of ItemCollection. Equipper copies a pool when it is built. Each
' Equip call picks the best item for a survivor and moves it from that copy into the survivor's
' Items; for a ranged weapon it also draws one round from a separate ammunition pool. The items
' stay with the survivors until Finish or FinishAndReturn takes them back. ItemCollection merges
' stacking items by case-insensitive name and asks an owning location to refresh its item cache
' after most changes.
Imports Tortevik.ItemManager.ItemCollection
Imports Tortevik.ItemManager.Item
Imports Core

Partial Public Class ItemManager
    Partial Public Class Item

        Partial Public Class WeaponProperties
            Inherits ItemProperty

            ''' <summary>
            ''' WeaponProperties holds a weapon's stats as a property set attached to an item, each
            ''' value kept in a private field behind a plain property tagged with Save. Damage and
            ''' accuracy come in three range bands (close, near and far), which ItemPropertyRealName
            ''' labels close combat, assault and sniping.
            ''' </summary>
            Private _MaxRounds As VariableInteger
            <Save()> _
            Public Property MaxRounds() As VariableInteger
                Get
                    Return _MaxRounds
                End Get
                Set(ByVal value As VariableInteger)
                    _MaxRounds = value
                End Set
            End Property

            Private _ReloadSpeed As ReloadSpeeds
            <Save()> _
            Public Property ReloadSpeed() As ReloadSpeeds
                Get
                    Return _ReloadSpeed
                End Get
                Set(ByVal value As ReloadSpeeds)
                    _ReloadSpeed = value
                End Set
            End Property

            Private _Reliability As ReliabilityRatings
            <Save()> _
            Public Property Reliability() As ReliabilityRatings
                Get
                    Return _Reliability
                End Get
                Set(ByVal value As ReliabilityRatings)
                    _Reliability = value
                End Set
            End Property

            Private _AmmunitionType As AmmunitionTypes
            <Save()> _
            Public Property AmmunitionType() As AmmunitionTypes
                Get
                    Return _AmmunitionType
                End Get
                Set(ByVal value As AmmunitionTypes)
                    _AmmunitionType = value
                End Set
            End Property

            Private _FiringMode As FiringModes
            <Save()> _
            Public Property FiringMode() As FiringModes
                Get
                    Return _FiringMode
                End Get
                Set(ByVal value As FiringModes)
                    _FiringMode = value
                End Set
            End Property

            Private _MaxTargets As Integer
            <Save()> _
            Public Property MaxTargets() As Integer
                Get
                    Return _MaxTargets
                End Get
                Set(ByVal value As Integer)
                    _MaxTargets = value
                End Set
            End Property

            Private _WieldRating As WieldRatings
            <Save()> _
            Public Property WieldRating() As WieldRatings
                Get
                    Return _WieldRating
                End Get
                Set(ByVal value As WieldRatings)
                    _WieldRating = value
                End Set
            End Property

            Private _DamageClose As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Close combat")> _
            Public Property DamageClose() As VariableInteger
                Get
                    Return _DamageClose
                End Get
                Set(ByVal value As VariableInteger)
                    _DamageClose = value
                End Set
            End Property

            Private _AccuracyClose As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Close combat")> _
            Public Property AccuracyClose() As VariableInteger
                Get
                    Return _AccuracyClose
                End Get
                Set(ByVal value As VariableInteger)
                    _AccuracyClose = value
                End Set
            End Property

            Private _DamageNear As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Assault")> _
            Public Property DamageNear() As VariableInteger
                Get
                    Return _DamageNear
                End Get
                Set(ByVal value As VariableInteger)
                    _DamageNear = value
                End Set
            End Property

            Private _AccuracyNear As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Assault")> _
            Public Property AccuracyNear() As VariableInteger
                Get
                    Return _AccuracyNear
                End Get
                Set(ByVal value As VariableInteger)
                    _AccuracyNear = value
                End Set
            End Property

            Private _DamageFar As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Sniping")> _
            Public Property DamageFar() As VariableInteger
                Get
                    Return _DamageFar
                End Get
                Set(ByVal value As VariableInteger)
                    _DamageFar = value
                End Set
            End Property

            ''' <summary>
            ''' Equipper.Equip compares its property name against the exact string "AccuracyFar" to
            ''' choose far-range weapon selection, so renaming this property changes that behaviour.
            ''' </summary>
            Private _AccuracyFar As VariableInteger
            <Save()> _
            <ItemPropertyRealName("Sniping")> _
            Public Property AccuracyFar() As VariableInteger
                Get
                    Return _AccuracyFar
                End Get
                Set(ByVal value As VariableInteger)
                    _AccuracyFar = value
                End Set
            End Property

            Private _GrenadeDamageType As GrenadeDamageTypes
            <Save()> _
            Public Property GrenadeDamageType() As GrenadeDamageTypes
                Get
                    Return _GrenadeDamageType
                End Get
                Set(ByVal value As GrenadeDamageTypes)
                    _GrenadeDamageType = value
                End Set
            End Property

            Private _MeleeDamageType As MeleeDamageTypes
            <Save()> _
            Public Property MeleeDamageType() As MeleeDamageTypes
                Get
                    Return _MeleeDamageType
                End Get
                Set(ByVal value As MeleeDamageTypes)
                    _MeleeDamageType = value
                End Set
            End Property

            Private _IsSMG As Boolean
            <Save()> _
            Public Property IsSMG() As Boolean
                Get
                    Return _IsSMG
                End Get
                Set(ByVal value As Boolean)
                    _IsSMG = value
                End Set
            End Property

            Private _IsSilenced As Boolean
            <Save()> _
            Public Property IsSilenced() As Boolean
                Get
                    Return _IsSilenced
                End Get
                Set(ByVal value As Boolean)
                    _IsSilenced = value
                End Set
            End Property

            Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            End Sub

            Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of WeaponProperties))

            End Sub

            ''' <summary>
            ''' Any MeleeDamageType other than None makes the weapon count as melee; Equipper relies
            ''' on this to reject a melee pick in its ranged path.
            ''' </summary>
            Public ReadOnly Property IsMelee As Boolean
                Get
                    If MeleeDamageType <> MeleeDamageTypes.None Then Return True
                    Return False
                End Get
            End Property

            ''' <summary>
            ''' Grenade status is inferred the same way from GrenadeDamageType; the two types are
            ''' independent fields, so IsMelee and IsGrenade can both be true for one weapon.
            ''' </summary>
            Public ReadOnly Property IsGrenade As Boolean
                Get
                    If GrenadeDamageType <> GrenadeDamageTypes.None Then Return True
                    Return False
                End Get
            End Property

            ''' <summary>
            ''' Adds up the weapon's Damage and Accuracy values to provide a comparable quantification of the weapon's threat level
            ''' </summary>
            Public Function GetWeaponThreat(Optional favourAccuracy As Boolean = False) As Integer
                ' Example: close, near and far damage of 6, 4 and 2 give 12. Accuracies of 5, 3
                ' and 2 sum to 10, which is added once for a result of 22, or doubled to 20 for 32
                ' when favourAccuracy is set. No band is weighted above another.
                Dim totalDamage As Integer = DamageClose + DamageNear + DamageFar
                If favourAccuracy = True Then
                    totalDamage += ((AccuracyClose + AccuracyFar + AccuracyNear) * 2)
                Else
                    totalDamage += AccuracyClose + AccuracyFar + AccuracyNear
                End If

                Return totalDamage
            End Function


            ''' <summary>
            ''' Enum members take the values 0, 1, 2 and so on in declared order, so an unset field
            ''' of one of these types reads as its first member, such as Poor reliability, None
            ''' firing mode or Fast reload.
            ''' </summary>
            Public Enum ReliabilityRatings
                Poor
                Average
                Good
                Great
            End Enum
            Public Enum FiringModes
                None
                SingleShot
                ThreeRound
                Auto
                SingleAuto
                SingleThreeRoundAuto
            End Enum
            Public Enum GrenadeDamageTypes
                None
                Explosive
                Smoke
            End Enum
            Public Enum MeleeDamageTypes
                None
                Slashing
                Crushing
                Piercing
                Burning
            End Enum
            Public Enum ReloadSpeeds
                Fast
                Average
                Slow
            End Enum
            Public Enum WieldRatings
                Easy
                Moderate
                Hard
            End Enum
            Public Enum AmmunitionTypes
                None
                Pistol
                Rifle
                Shotgun
                Crossbow
            End Enum
        End Class


        ''' <summary>
        ''' ItemDistributionRule stores where and how often an item may be placed: the location
        ''' type, zoning owner, room privacy and purpose, a rarity, an amount range and a weight per
        ''' visibility level. It only holds these values; nothing here evaluates them.
        ''' </summary>
        Public Class ItemDistributionRule
            Public Enum GameItemVisibility
                Obvious
                Concealed
                Hidden
            End Enum
            Public Enum GameItemVisibilityWeight
                High
                Medium
                Low
                Never
            End Enum
            Public Enum Rarity
                Always
                Common
                Uncommon
                Rare
                Never
            End Enum

            ''' <summary>
            ''' This flag is separate from SingleLocationOverride, whose value defaults to House
            ''' even while the flag is off.
            ''' </summary>
            Private _UseLocationOverride As Boolean
            Public Property UseLocationOverride() As Boolean
                Get
                    Return _UseLocationOverride
                End Get
                Set(ByVal value As Boolean)
                    _UseLocationOverride = value
                End Set
            End Property

            Private _locationOverride As LocationManager.LocationTypes = LocationManager.LocationTypes.House
            Public Property SingleLocationOverride() As LocationManager.LocationTypes
                Get
                    Return _locationOverride
                End Get
                Set(ByVal value As LocationManager.LocationTypes)
                    _locationOverride = value
                End Set
            End Property

            Private _locationOwner As LocationManager.Location.ZoningTypes = LocationManager.Location.ZoningTypes.None
            Public Property LocationOwner() As LocationManager.Location.ZoningTypes
                Get
                    Return _locationOwner
                End Get
                Set(ByVal value As LocationManager.Location.ZoningTypes)
                    _locationOwner = value
                End Set
            End Property

            Private _privacyLevel As LocationManager.Location.Room.PrivacyLevels = LocationManager.Location.Room.PrivacyLevels.None
            Public Property PrivacyLevel() As LocationManager.Location.Room.PrivacyLevels
                Get
                    Return _privacyLevel
                End Get
                Set(ByVal value As LocationManager.Location.Room.PrivacyLevels)
                    _privacyLevel = value
                End Set
            End Property

            Private _roomFunction As LocationManager.Location.Room.Purposes = LocationManager.Location.Room.Purposes.None
            Public Property Purpose() As LocationManager.Location.Room.Purposes
                Get
                    Return _roomFunction
                End Get
                Set(ByVal value As LocationManager.Location.Room.Purposes)
                    _roomFunction = value
                End Set
            End Property

            Private _itemRarity As Rarity
            Public Property ItemRarity() As Rarity
                Get
                    Return _itemRarity
                End Get
                Set(ByVal value As Rarity)
                    _itemRarity = value
                End Set
            End Property

            ''' <summary>
            ''' MinimumAmount defaults to 1 while MaximumAmount defaults to 0, so a rule built with
            ''' the parameterless constructor has a maximum below its minimum until both are set.
            ''' </summary>
            Private _minAmount As Integer = 1
            Public Property MinimumAmount() As Integer
                Get
                    Return _minAmount
                End Get
                Set(ByVal value As Integer)
                    _minAmount = value
                End Set
            End Property

            Private _maxAmount As Integer
            Public Property MaximumAmount() As Integer
                Get
                    Return _maxAmount
                End Get
                Set(ByVal value As Integer)
                    _maxAmount = value
                End Set
            End Property

            ''' <summary>
            ''' Three slots, one per GameItemVisibility member, with the enum value used directly as
            ''' the index (Obvious 0, Concealed 1, Hidden 2). Unset slots read as High, the first
            ''' GameItemVisibilityWeight member.
            ''' </summary>
            Private _itemVisibilities(2) As GameItemVisibilityWeight
            ''' <summary>
            ''' Default indexer, so rule(GameItemVisibility.Hidden) reads or writes the weight for
            ''' that visibility. A value outside 0 to 2, or an array shorter than three supplied
            ''' through the full constructor, raises IndexOutOfRangeException.
            ''' </summary>
            Default Public Property ItemVisibilities(ByVal visType As GameItemVisibility) As GameItemVisibilityWeight
                Get
                    Return _itemVisibilities(visType)
                End Get
                Set(ByVal value As GameItemVisibilityWeight)
                    _itemVisibilities(visType) = value
                End Set
            End Property

            ''' <summary>
            ''' Leaves every field at its initialiser: House override, no owner, privacy or purpose,
            ''' Always rarity, amounts 1 and 0, and all visibilities High.
            ''' </summary>
            Public Sub New()

            End Sub

            Public Sub New(ByVal owner As LocationManager.Location.ZoningTypes, ByVal privacy As LocationManager.Location.Room.PrivacyLevels, ByVal purpose As LocationManager.Location.Room.Purposes, ByVal rarity As Rarity, ByVal min As Integer, ByVal max As Integer, ByVal visLevels() As GameItemVisibilityWeight)
                _locationOwner = owner
                _privacyLevel = privacy
                _roomFunction = purpose
                _itemRarity = rarity
                _minAmount = min
                _maxAmount = max
                ' The passed array is kept as is, not copied, so the caller and the rule share it
                ' and later changes through either show in the other. It is indexed by
                ' GameItemVisibility and needs at least three entries.
                _itemVisibilities = visLevels
            End Sub
        End Class

        Public Enum GameItemTypes
            None
            Tool
            Weapon
            Furniture
            Food
            Medicine
            Ammunition
            Barricade
            Scrap
        End Enum
        Public Enum GameItemValues
            None
            VeryLow
            Low
            Average
            Good
            VeryGood
            Great
            Fantastic
        End Enum
        Public Enum GameItemWeights
            Negligible
            VeryLight
            Light
            Moderate
            Heavy
            VeryHeavy
            Immoveable
        End Enum
        Public Enum BodyLocations
            None
            Head
            Chest
            Arms
        End Enum
        Public Enum WeaponType
            None
            Melee
            Ranged
            Grenade
        End Enum
    End Class

    ''' <summary>
    ''' Equipper lends one item per survivor from a working copy of a pool. Equip chooses the item,
    ''' adds it to the survivor's Items and drops it from the copy. Finish or FinishAndReturn later
    ''' takes every lent item back off the survivors. pType and pName name the item property that
    ''' decides which item is best and that GetItemBonusForSurvivor reports.
    ''' </summary>
    Public Class Equipper
        Private pool As ItemCollection = Nothing
        Private ammoPool As ItemCollection = Nothing
        Private originalPool As ItemCollection = Nothing
        ''' <summary>
        ''' An entry here means the survivor is treated as equipped, whether it came from Equip or
        ''' from AssignItemToSurvivor.
        ''' </summary>
        Private equipList As New Dictionary(Of SurvivorManager.Survivor, Item)
        Private pType As GameItemTypes = GameItemTypes.None
        Private pName As String = ""
        ''' <summary>
        ''' When set, Equip ignores pType for selection and instead picks a ranged weapon that has
        ''' ammunition, using pName only to choose far or near range.
        ''' </summary>
        Private rangedWeaponCheck As Boolean = False

        Public Sub New()

        End Sub

        Public Sub New(ByVal itemPool As ItemCollection, ByVal propertyType As GameItemTypes, ByVal propertyName As String, Optional ByVal doRangedWeaponCheck As Boolean = False)
            pool = New ItemCollection
            ' pool is a new list holding the same item instances as itemPool, added without stack
            ' merging, so removing from pool leaves itemPool's membership unchanged while the
            ' items themselves are shared.
            pool.DumbAddRange(itemPool)
            ammoPool = New ItemCollection
            ' ammoPool is filled through AddRange, so stacking ammunition with the same name
            ' collapses into one entry per name and stacking entries with a quantity of zero or
            ' less are dropped.
            ammoPool.AddRange(pool.GetItemsOfType(GameItemTypes.Ammunition, False))
            pType = propertyType
            pName = propertyName
            ' Kept only for FinishAndReturn, which puts lent items back into it.
            originalPool = itemPool
            rangedWeaponCheck = doRangedWeaponCheck
        End Sub

        ''' <summary>
        ''' Records or replaces a survivor's entry without touching the survivor's Items or pool, so
        ''' a later Equip for that survivor returns True without choosing anything.
        ''' </summary>
        Public Sub AssignItemToSurvivor(ByVal survivor As SurvivorManager.Survivor, ByVal item As Item)
            If equipList.ContainsKey(survivor) Then equipList.Remove(survivor)
            equipList.Add(survivor, item)
        End Sub

        ''' <summary>
        ''' Returns True when the survivor already has an entry or an item was found and lent, and
        ''' False when nothing suitable was found. A False result records no entry, so calling Equip
        ''' again searches again.
        ''' </summary>
        Public Function Equip(ByVal s As SurvivorManager.Survivor) As Boolean
            If Not equipList.ContainsKey(s) Then
                Dim bestItem As Item = Nothing

                If rangedWeaponCheck Then
                    Dim rangedPool As ItemCollection = pool.GetItemsOfType(GameItemTypes.Weapon, False)
                    ' Remove melee weapons, unequippable weapons and weapons for which the user has no ammo
                    For Each weapon As Item In rangedPool.GetItemsOfType(GameItemTypes.Weapon, False)
                        ' A weapon stays a candidate only if it can be equipped, is not melee,
                        ' and, when ranged, has at least one round available in ammoPool; weapons
                        ' of other kinds, such as grenades, are not removed by this test.
                        If (weapon.GetWeaponType = WeaponType.Ranged AndAlso BattleManager.SufficientAmmoForWeapon(weapon, 1, ammoPool) = False) OrElse _
                           weapon.GetWeaponType = WeaponType.Melee OrElse _
                           weapon.CannotBeEquipped Then rangedPool.Remove(weapon)
                    Next

                    ' Only the exact string "AccuracyFar" selects far-range scoring; any other
                    ' property name, including an empty one, falls back to near range.
                    If pName = "AccuracyFar" Then
                        bestItem = BattleManager.GetBestWeapon(s, rangedPool, BattleManager.SurvivorBattleResult.CombatDistances.Far)
                    Else
                        bestItem = BattleManager.GetBestWeapon(s, rangedPool, BattleManager.SurvivorBattleResult.CombatDistances.Near)
                    End If

                    ' Check if we have the weapon, and if we actually have ammo for it
                    If bestItem IsNot Nothing Then
                        ' The chosen weapon is checked again: a melee pick is discarded, and any
                        ' other pick is kept only if ammoPool still holds one round for it.
                        Dim bestProperty As WeaponProperties = CType(bestItem.GetProperty(GameItemTypes.Weapon), WeaponProperties)
                        If bestProperty.IsMelee Then
                            bestItem = Nothing
                        Else
                            If BattleManager.SufficientAmmoForWeapon(bestItem, 1, ammoPool) = False Then bestItem = Nothing
                        End If
                    End If
                Else
                    ' Without the ranged check, the choice is delegated to
                    ' GetItemForSurvivorWithBestPropertyValue, which is given the pool, the
                    ' property to compare and the survivor's current Items.
                    bestItem = GetItemForSurvivorWithBestPropertyValue(pool, s, pType, pName, s.Items)
                End If

                If bestItem IsNot Nothing Then
                    ' The item goes into the survivor's Items, is recorded in equipList and leaves
                    ' pool, so no other survivor can be handed the same instance by this Equipper.
                    s.Items.Add(bestItem)
                    equipList.Add(s, bestItem)
                    pool.Remove(bestItem)
                    ' One round of the weapon's default ammunition is taken from ammoPool per
                    ' ranged weapon lent, so later survivors' ammo checks see a smaller supply.
                    ' Example: with a pistol ammo stack of 2, the first pistol lent leaves 1 and
                    ' the second removes the entry, since RemoveQuantity drops an entry whose
                    ' quantity reaches zero.
                    If bestItem.GetWeaponType = ItemManager.Item.WeaponType.Ranged Then
                        Dim properties As WeaponProperties = CType(bestItem.GetProperty(GameItemTypes.Weapon), WeaponProperties)
                        ammoPool.RemoveQuantity(BattleManager.GetDefaultAmmunitionItemForType(properties.AmmunitionType), 1)
                    End If
                    Return True
                End If
            Else
                Return True
            End If
            Return False
        End Function

        Public Function GetEquippedItemForSurvivor(ByVal s As SurvivorManager.Survivor) As Item
            ' A survivor with no entry gets Nothing.
            If equipList.ContainsKey(s) Then Return equipList(s)
            Return Nothing
        End Function

        Public Function GetItemBonusForSurvivor(ByVal s As Object) As Integer
            ' Reports the pType/pName property value of the survivor's lent item; CType throws
            ' InvalidCastException if s is not a Survivor.
            If equipList.ContainsKey(CType(s, SurvivorManager.Survivor)) Then Return equipList(CType(s, SurvivorManager.Survivor)).GetPropertyValue(pType, pName)
            ' Nothing converted to Integer is 0, so a survivor without an item gets a bonus of 0.
            Return Nothing
        End Function

        ''' <summary>
        ''' Takes each lent item back off its survivor, then empties pool, ammoPool and equipList
        ''' and resets pType and pName; the lent items are not put back into any pool here.
        ''' </summary>
        Public Sub Finish()
            For Each Survivor As SurvivorManager.Survivor In equipList.Keys
                Survivor.Items.Remove(equipList(Survivor))
            Next
            pool.Clear()
            ammoPool.Clear()
            equipList.Clear()
            pType = GameItemTypes.None
            pName = ""
        End Sub

        ''' <summary>
        ''' Like Finish, but each equipped item that originalPool no longer holds is passed back
        ''' through originalPool.Add, which
        ''' merges stacking items by name into an existing stack. ammoPool is left as it is.
        ''' </summary>
        Public Sub FinishAndReturn()
            ' Items lent from pool are the very instances originalPool held, and pool.Remove
            ' changed only pool's own list, so such items are normally still in originalPool and
            ' are skipped. Only items originalPool has lost since construction, or assigned items
            ' it never held, are added back.
            For Each Survivor As SurvivorManager.Survivor In equipList.Keys
                Survivor.Items.Remove(equipList(Survivor))
                If Not originalPool.Contains(equipList(Survivor)) Then originalPool.Add(equipList(Survivor))
            Next
            pool.Clear()
            equipList.Clear()
            pType = GameItemTypes.None
            pName = ""
        End Sub
    End Class

    ''' <summary>
    ''' ValueList keeps key/value pairs in insertion order with unique keys, held in two parallel
    ''' lists, _keys and _pairs, that share indices; every change must update both at the same
    ''' index. Lookups by key search _keys linearly, and enumeration yields only the values.
    ''' </summary>
    Public Class ValueList(Of T, X)
        Implements IEnumerable(Of X)
        Protected _pairs As New List(Of KeyValuePair(Of T, X))
        Protected _keys As New List(Of T)

        Public Sub New()

        End Sub

        Public Sub Add(ByVal key As T, ByVal value As X)
            If _keys.Contains(key) = False Then
                _keys.Add(key)
                _pairs.Add(New KeyValuePair(Of T, X)(key, value))
            Else
                ' Example: Add("a", 1) followed by Add("a", 2) throws here and leaves the first
                ' pair unchanged.
                Throw New Exception("ValueList already contains key """ & key.ToString & """")
            End If
        End Sub

        Public Sub Remove(ByVal key As T)
            ' IndexOf returns -1 for a missing key, which makes RemoveAt throw
            ' ArgumentOutOfRangeException; otherwise both lists lose the entry at the same index,
            ' keeping them aligned.
            Dim index As Integer = _keys.IndexOf(key)
            _keys.RemoveAt(index)
            _pairs.RemoveAt(index)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer)
            _keys.RemoveAt(index)
            _pairs.RemoveAt(index)
        End Sub

        Public Sub Clear()
            _keys.Clear()
            ' Pairs returns _pairs itself, so this clears both lists.
            Pairs.Clear()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _keys.Count
            End Get
        End Property

        ''' <summary>
        ''' A missing key gives index -1 and an ArgumentOutOfRangeException in both getter and
        ''' setter, so the setter cannot add new keys. The setter builds a new pair because
        ''' KeyValuePair cannot be changed in place.
        ''' </summary>
        Default Public Property Item(ByVal key As T) As X
            Get
                Dim index As Integer = _keys.IndexOf(key)
                Return _pairs.Item(index).Value
            End Get
            Set(ByVal value As X)
                Dim index As Integer = _keys.IndexOf(key)
                _pairs.Item(index) = New KeyValuePair(Of T, X)(key, value)
            End Set
        End Property

        ''' <summary>
        ''' Positional overload of the default property; the setter keeps the key already stored at
        ''' that index and only swaps the value.
        ''' </summary>
        Public Default Property Item(ByVal index As Integer) As X
            Get
                Return _pairs.Item(index).Value
            End Get
            Set(ByVal value As X)
                _pairs(index) = New KeyValuePair(Of T, X)(_keys(index), value)
            End Set
        End Property

        Public ReadOnly Property Values() As List(Of X)
            Get
                ' A new list is built on each call, so changing it does not affect the ValueList.
                Dim vList As New List(Of X)
                For i As Integer = 0 To _pairs.Count - 1
                    vList.Add(_pairs(i).Value)
                Next
                Return vList
            End Get
        End Property

        Public ReadOnly Property Keys() As List(Of T)
            Get
                ' Returns the internal list itself rather than a copy; adding or removing through
                ' it would break its alignment with _pairs, and the same holds for Pairs below.
                Return _keys
            End Get
        End Property
        Public ReadOnly Property Pairs() As List(Of KeyValuePair(Of T, X))
            Get
                Return _pairs
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Count = " & _keys.Count.ToString
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of X) Implements System.Collections.Generic.IEnumerable(Of X).GetEnumerator
            Return New ValueListEnumerator(_pairs)
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New ValueListEnumerator(_pairs)
        End Function

        ''' <summary>
        ''' Walks the given pair list by index, yielding each value in insertion order. It holds the
        ''' ValueList's own list rather than a snapshot, so changes made during enumeration are
        ''' seen.
        ''' </summary>
        Public Class ValueListEnumerator
            Implements IEnumerator(Of X)

            Private _pairs As New List(Of KeyValuePair(Of T, X))
            ''' <summary>
            ''' -1 places the cursor before the first element; reading Current before the first
            ''' MoveNext, or after MoveNext has returned False, throws ArgumentOutOfRangeException.
            ''' </summary>
            Private _index As Integer = -1

            Public Sub New(ByVal pairs As List(Of KeyValuePair(Of T, X)))
                _pairs = pairs
            End Sub

            ReadOnly Property Current() As X Implements System.Collections.Generic.IEnumerator(Of X).Current
                Get
                    Return _pairs(_index).Value
                End Get
            End Property

            Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return _pairs(_index).Value
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Advances first and then checks the bound, so an empty list returns False on the
                ' first call.
                _index += 1
                If _index >= _pairs.Count Then
                    Return False
                Else
                    Return True
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                _index = -1
            End Sub

            Private disposedValue As Boolean = False        ' To detect redundant calls

            ' IDisposable
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                End If
                Me.disposedValue = True
            End Sub

#Region " IDisposable Support "
            ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
#End Region
        End Class
    End Class

    Partial Public Class ItemCollection
        Implements IList(Of Item)

        ''' <summary>
        ''' _sourceLocation, when set, is told about Remove and RemoveQuantity before the list
        ''' itself changes; _ownerLocation, set through SetOwnerLocation, is asked to refresh its
        ''' item cache by most methods that change the list.
        ''' </summary>
        Private _sourceLocation As LocationManager.Location
        Private _ownerLocation As LocationManager.Location

        Public Sub SetOwnerLocation(ByVal l As LocationManager.Location)
            _ownerLocation = l
        End Sub

        Public Sub AddQuantity(ByVal item As Item, ByVal quantity As Integer)
            ' Only stacking items with a positive quantity are handled; anything else is ignored
            ' without a cache refresh. Example: with "Nails" ×5 held, adding 3 leaves one entry of
            ' 8; with no match, a clone given Quantity 3 is appended, whatever quantity the passed
            ' item had.
            If item.Stacks And quantity > 0 Then
                Dim alreadyExists As Boolean = False
                For Each e As Item In _internalList
                    ' Names are compared case-insensitively, and only the first matching entry
                    ' grows.
                    If e.Name.ToLower = item.Name.ToLower Then
                        e.Quantity += quantity
                        alreadyExists = True
                        Exit For
                    End If
                Next
                If alreadyExists = False Then
                    Dim newItem As Item = item.Clone(False)
                    newItem.Quantity = quantity
                    _internalList.Add(newItem)
                End If
                If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
            End If
        End Sub

        Public Sub RemoveJunkItems()
            ' Loops over a ToArray snapshot because removing from a List while enumerating it
            ' directly throws InvalidOperationException; the removal helpers below use the same
            ' pattern.
            For Each item As Item In _internalList.ToArray
                If item.MarkForJunk Then _internalList.Remove(item)
            Next
        End Sub

        Public Sub RemoveUnequippableItems()
            For Each item As Item In _internalList.ToArray
                If item.CannotBeEquipped Then _internalList.Remove(item)
            Next
        End Sub

        Public Sub RemoveEngineItems()
            For Each item As Item In _internalList.ToArray
                ' Removes items whose SpecialUse is "vehicle part", compared case-insensitively.
                If item.SpecialUse.ToLower = "vehicle part" Then _internalList.Remove(item)
            Next
        End Sub

        Public Sub RemoveNonFurniture()
            For Each item As Item In _internalList.ToArray
                If item.IgnoreForBarricades Then _internalList.Remove(item)
            Next
        End Sub

        Public Sub RemoveProtectiveGear()
            For Each item As Item In _internalList.ToArray
                ' Items without a Tool property set are kept; a tool is removed when it gives any
                ' melee or ranged protection bonus.
                Dim prop As ToolProperties = CType(item.GetProperty(GameItemTypes.Tool), ToolProperties)
                If Not prop Is Nothing Then
                    If (prop.MeleeProtectionBonus > 0) Or (prop.RangedProtectionBonus > 0) Then _internalList.Remove(item)
                End If
            Next
        End Sub

        Public Function GetTotalWeight() As Single
            Dim weight As Single = 0
            For Each item As Item In _internalList
                ' Stacking items count weight times quantity, while others count once whatever
                ' their Quantity. Example: a stack of 4 at 0.5 units adds 2.0 and a single item of
                ' 10 adds 10, for a total of 12.
                If item.Stacks Then
                    weight += (item.ItemWeightInGameUnits * item.Quantity)
                Else
                    weight += item.ItemWeightInGameUnits
                End If
            Next
            Return weight
        End Function

        Public Sub Add(ByVal item As Item) Implements System.Collections.Generic.ICollection(Of ItemManager.Item).Add
            ' Stacking items with a positive quantity are merged by case-insensitive name into the
            ' first matching entry or stored as a clone. Stacking items with a quantity of zero or
            ' less match neither branch and are dropped. The cache still refreshes. Example:
            ' holding "Bandage" ×2, adding "bandage" ×3 gives one entry of 5.
            If item.Stacks And item.Quantity > 0 Then
                Dim alreadyExists As Boolean = False
                For Each e As Item In _internalList
                    If e.Name.ToLower = item.Name.ToLower Then
                        e.Quantity += item.Quantity
                        alreadyExists = True
                        Exit For
                    End If
                Next
                If alreadyExists = False Then
                    ' The clone keeps the added item's quantity.
                    Dim newItem As Item = item.Clone(False)
                    _internalList.Add(newItem)
                End If
            ElseIf item.Stacks = False Then
                ' Non-stacking items are stored as the same instance, so duplicates by name are
                ' allowed.
                _internalList.Add(item)
            End If
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub DumbAdd(ByVal item As Item)
            ' Appends without merging or cloning, so two stacks with the same name can coexist.
            _internalList.Add(item)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub DumbAddRange(ByVal collection As System.Collections.Generic.IEnumerable(Of Item))
            _internalList.AddRange(collection)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub AddRange(ByVal collection As System.Collections.Generic.IEnumerable(Of Item))
            ' Each item goes through Add, so stacking rules apply per item and the owner cache
            ' refreshes after each one and once more at the end.
            For Each i As Item In collection
                Add(i)
            Next
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub AddTaskItem(ByVal item As Item, ByVal task As TaskManager.Task)
            ' Marks the item as a task item and records the task's location as its origin, then
            ' appends it as is, without stack merging.
            item.IsTaskItem = True
            item.OriginalLocation = task.Location
            _internalList.Add(item)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub AddOne(ByVal item As Item)
            ' The entry GetItemWithName finds for the same name is replaced by the given instance,
            ' which ends up at the end of the list; with no match the item is simply appended.
            Dim quant As Item = GetItemWithName(item.Name)
            If quant IsNot Nothing Then _internalList.Remove(quant)
            _internalList.Add(item)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub Clear() Implements System.Collections.Generic.ICollection(Of ItemManager.Item).Clear
            _internalList.Clear()
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Function Contains(ByVal item As Item) As Boolean Implements System.Collections.Generic.ICollection(Of ItemManager.Item).Contains
            Return _internalList.Contains(item)
        End Function

        Public Sub CopyTo(ByVal array() As Item, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of ItemManager.Item).CopyTo
            _internalList.CopyTo(array, arrayIndex)
        End Sub

        ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of ItemManager.Item).Count
            Get
                Return _internalList.Count
            End Get
        End Property

        ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of ItemManager.Item).IsReadOnly
            Get
                Return False
            End Get
        End Property

        Public Function Remove(ByVal item As Item) As Boolean Implements System.Collections.Generic.ICollection(Of ItemManager.Item).Remove
            ' The source location is updated and the cache refreshed before the item leaves the
            ' list; the result is False if the list did not hold the item.
            If _sourceLocation IsNot Nothing Then _sourceLocation.RemoveItem(item)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
            Return _internalList.Remove(item)
        End Function

        Public Function RemoveQuantity(ByVal item As Item, Optional ByVal quantity As Integer = 1) As Integer
            ' Reduces the first entry whose name matches case-insensitively and returns how many
            ' were actually taken, or 0 when nothing matches; later entries with the same name are
            ' untouched.
            If _sourceLocation IsNot Nothing Then _sourceLocation.RemoveItem(item, quantity)
            Dim toReturn As Integer = 0
            Dim removeItem As Item = Nothing

            For Each e As Item In _internalList
                If e.Name.ToLower = item.Name.ToLower Then
                    ' Removing more than or exactly as many as we have
                    If e.Quantity - quantity <= 0 Then
                        ' Example: from a stack of 5, asking for 7 returns 5, zeroes the entry and
                        ' removes it, and asking for exactly 5 does the same; asking for 2 returns
                        ' 2 and leaves 3.
                        toReturn = e.Quantity
                        e.Quantity = 0
                        removeItem = e
                        Exit For
                    Else
                        toReturn = quantity
                        e.Quantity -= quantity
                        Exit For
                    End If
                End If
            Next
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
            ' The emptied entry is removed only after the loop, since removing it while
            ' enumerating _internalList would throw.
            If removeItem IsNot Nothing Then _internalList.Remove(removeItem)
            Return toReturn
        End Function

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Item) Implements System.Collections.Generic.IEnumerable(Of ItemManager.Item).GetEnumerator
            Return _internalList.GetEnumerator
        End Function

        Public Function IndexOf(ByVal item As Item) As Integer Implements System.Collections.Generic.IList(Of ItemManager.Item).IndexOf
            Return _internalList.IndexOf(item)
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal item As Item) Implements System.Collections.Generic.IList(Of ItemManager.Item).Insert
            ' Inserts the instance directly, bypassing the stacking rules of Add.
            _internalList.Insert(index, item)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Default Public Property Item(ByVal index As Integer) As Item Implements System.Collections.Generic.IList(Of ItemManager.Item).Item
            Get
                Return _internalList(index)
            End Get
            Set(ByVal value As Item)
                ' Replaces the entry directly, bypassing the stacking rules of Add.
                _internalList(index) = value
                If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
            End Set
        End Property

        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of ItemManager.Item).RemoveAt
            _internalList.RemoveAt(index)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _internalList.GetEnumerator
        End Function

        Public Function ToList() As List(Of Item)
            ' A new list holding the same instances; changing its membership does not affect the
            ' collection.
            Return New List(Of Item)(_internalList)
        End Function

        Public Function GetJunkItems() As ItemCollection
            Dim items As New ItemCollection
            For Each item As Item In _internalList
                ' Built through Add, so stacking junk items are merged by name into clones and any
                ' with a quantity of zero or less are dropped, while non-stacking junk items are
                ' the same instances held here.
                If item.MarkForJunk Then items.Add(item)
            Next
            Return items
        End Function
    End Class
End Class
