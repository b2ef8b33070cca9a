' Defines the data and behaviour of a single game item: its typed property objects, distribution
' rules, weight, persistence and the way it leaves the world. Each item holds at most one
' ItemProperty per GameItemTypes key, and the first property added to an empty item becomes its
' primary type, which drives scoring and cloning. Saving writes the properties, the rules and an
' index for the original location. LoadState reads them back and stores that index temporarily,
' and PostLoadState must run afterwards to resolve it and rebuild equipment loadouts. Create and
' Clone produce copies marked as cloned, Destroy detaches an item from every location and
' survivor, and Junk destroys it and returns the scrap and barricade parts it breaks into.
Imports System.Reflection

Partial Public Class ItemManager

    Partial Public Class Item


        <Core.Save()> Public Property IsBuiltIn As Boolean
        <Core.Save()> Public Property ItemSourcePack As String

        <Core.Save()> Public Property IsActiveCustom As Boolean

        ''' <summary>
        ''' Rarity per location type, persisted by SaveState as a hand-built list rather than
        ''' through the Save attribute.
        ''' </summary>
        Public Property ItemRules As New Dictionary(Of LocationManager.LocationTypes, ItemDistributionRule.Rarity)

        Public Property ValidGameModes As New List(Of GameManager.GameModes)

        Public Property PositiveSortedItem As Boolean


        ''' <summary>
        ''' Pass-through to ItemWeight, so reading or writing either name affects the same value.
        ''' </summary>
        Public Property Weight As GameItemWeights
            Get
                Return ItemWeight
            End Get
            Set(ByVal value As GameItemWeights)
                ItemWeight = value
            End Set
        End Property

        <Core.Save()> Public Property WornOnBody As BodyLocations


        Public ReadOnly Property PrimaryItemType() As GameItemTypes
            Get
                Return _itemType
            End Get
        End Property

        ''' <summary>
        ''' One property object per item type; a later AddProperty for the same key replaces the
        ''' earlier one.
        ''' </summary>
        Private Property _properties() As New Dictionary(Of GameItemTypes, ItemProperty)

        Public ReadOnly Property Properties() As Dictionary(Of GameItemTypes, ItemProperty)
            Get
                Return _properties
            End Get
        End Property

        ''' <summary>
        ''' Returns a fresh list of the current keys, so callers may change the list without
        ''' touching the item.
        ''' </summary>
        Public ReadOnly Property ItemTypes() As List(Of GameItemTypes)
            Get
                Dim lstItemTypes As List(Of GameItemTypes) = New List(Of GameItemTypes)
                lstItemTypes.AddRange(_properties.Keys)
                Return lstItemTypes
            End Get
        End Property

        ''' <summary>
        ''' Maps the weight category to carried units, for example Moderate gives 2 and Immoveable
        ''' gives 1000; a value matching no case falls through and returns 0.
        ''' </summary>
        Public ReadOnly Property ItemWeightInGameUnits As Single
            Get
                Dim sglWeight As Single = 0
                Select Case ItemWeight

                    Case ItemManager.Item.GameItemWeights.Negligible
                        Return 0.05

                    Case ItemManager.Item.GameItemWeights.VeryLight
                        Return 0.5

                    Case ItemManager.Item.GameItemWeights.Light
                        Return 1

                    Case ItemManager.Item.GameItemWeights.Moderate
                        Return 2

                    Case ItemManager.Item.GameItemWeights.Heavy
                        Return 3

                    Case ItemManager.Item.GameItemWeights.VeryHeavy
                        Return 5

                    Case ItemManager.Item.GameItemWeights.Immoveable
                        Return 1000

                End Select

                Return sglWeight

            End Get
        End Property

        ''' <summary>
        ''' Encodes the item as its position in ItemDatabase, which FromGlobal reverses. Clones are
        ''' refused because they are separate instances, not the database entries, and IndexOf could
        ''' not locate them.
        ''' </summary>
        Public Function ToGlobal() As String

            If Cloned = True Then
                Throw New Exception("ToGlobal not supported on cloned items.")
            End If

            Return ItemDatabase.IndexOf(Me).ToString

        End Function

        ''' <summary>
        ''' Accepts the index text produced by ToGlobal; empty text or "-1" (the result IndexOf
        ''' gives when the item is absent) yields Nothing instead of an index lookup.
        ''' </summary>
        Public Shared Function FromGlobal(ByVal data As String)

            If String.IsNullOrEmpty(data) = True Then Return Nothing
            If data = "-1" Then Return Nothing

            Return ItemDatabase(CInt(data))

        End Function

        ''' <summary>
        ''' The item stays registered under "item" in the saved-game references only while its
        ''' properties and rules are written, and is removed again at the end.
        ''' </summary>
        Public Sub SaveState(ByRef saver As DataManager.ObjectSaver)

            DataManager.SavedGame.References.Add("item", Me)

            saver.StartList("ItemProperties")

            For Each prop As ItemProperty In _properties.Values
                saver.AddToList(prop)
            Next

            saver.EndList()

            saver.StartList("ItemRules")

            ' Each rule is written as location key and rarity joined by a pipe; LoadState splits
            ' on that pipe and parses both halves with Enum.Parse.
            For Each rule As String In ItemRules.Keys
                Dim ruleValue As ItemDistributionRule.Rarity = ItemRules(CInt(rule))
                saver.AddToList(rule & "|" & ruleValue)
            Next

            saver.EndList()

            ' Stores an index, not the location itself; when OriginalLocation is unset or not in
            ' AllLocations, IndexOf writes -1, which PostLoadState treats as no location.
            saver.Save("OriginalLocation", GameState.Locations.AllLocations.IndexOf(OriginalLocation).ToString)

            DataManager.SavedGame.References.Remove("item")

        End Sub

        ''' <summary>
        ''' Runs before PostLoadState; it restores properties and rules but leaves the original
        ''' location as a raw index in TempOriginalLocation, because locations are resolved in the
        ''' later pass.
        ''' </summary>
        Public Shared Sub LoadState(ByRef loader As DataManager.ObjectLoader(Of Item))

            loader.GameObject.Durability = 100
            loader.GameObject.MaxDurability = 100

            ' Builds the shared type table once: every nested type of Item that derives from
            ' ItemProperty, excluding ItemProperty itself, keyed by its qualified name, so GetList
            ' can create each saved property as its concrete subclass.
            If typeLibrary.Count = 0 Then
                For Each nestedType As Type In GetType(Item).GetNestedTypes()
                    If nestedType.Name <> GetType(Item.ItemProperty).Name Then
                        If GetType(Item.ItemProperty).IsAssignableFrom(nestedType) = True Then
                            typeLibrary.Add(DataManager.GetQualifiedName(nestedType), nestedType)
                        End If
                    End If
                Next
            End If

            ' Each loaded property has its variable integers initialised before it is attached,
            ' and AddProperty makes the first one the primary type.
            Dim lstProperties As List(Of ItemProperty) = loader.GetList(Of ItemProperty)("ItemProperties", typeLibrary)
            For Each prop As ItemProperty In lstProperties
                InitialiseVariableIntegersForObject(prop)
                loader.GameObject.AddProperty(prop)
            Next

            ' An exception while parsing a rule stops reading any further rules, but the load
            ' itself continues with the rules read so far.
            Try

                For Each rule As String In loader.GetList("ItemRules")

                    Dim ruleVals() As String = rule.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
                    ' Entries without both a location part and a rarity part are skipped.
                    If ruleVals.Length > 1 Then
                        loader.GameObject.ItemRules.Add(CInt([Enum].Parse(GetType(LocationManager.LocationTypes), ruleVals(0))),
                                                        CInt([Enum].Parse(GetType(ItemManager.Item.ItemDistributionRule.Rarity), ruleVals(1))))
                    End If

                Next

            Catch
            End Try

            loader.GameObject.TempOriginalLocation = loader.Load(Of Integer)("OriginalLocation")

        End Sub

        ''' <summary>
        ''' Must run after all locations exist, because it turns the saved index back into a
        ''' location object.
        ''' </summary>
        Public Shared Sub PostLoadState(ByRef gameObject As Object)

            Dim thisItem As Item = gameObject
            If thisItem.TempOriginalLocation <> -1 Then thisItem.OriginalLocation = GameState.Locations.AllLocations(thisItem.TempOriginalLocation)

            ' A stacking item saved with a quantity of 0 is destroyed and dropped from all loadout
            ' groups, so the loop below adds it to no loadout.
            If thisItem.Stacks = True Then
                If thisItem.Quantity = 0 Then
                    thisItem.Destroy()
                    thisItem.LoadoutGroups.Clear()
                End If
            End If

            ' Rebuilds EquipmentLoadouts from each item's own groups, creating the collection for
            ' a raid action the first time any item names it.
            If thisItem.LoadoutGroups.Count > 0 Then

                For Each groupAction As LocationManager.RaidActions In thisItem.LoadoutGroups

                    Dim letActions As ItemManager.ItemCollection = Nothing
                    If EquipmentLoadouts.ContainsKey(groupAction) = True Then
                        letActions = EquipmentLoadouts(groupAction)
                    Else
                        letActions = New ItemManager.ItemCollection
                        EquipmentLoadouts.Add(groupAction, letActions)
                    End If

                    letActions.Add(thisItem)

                Next

            End If

        End Sub

        ''' <summary>
        ''' Linear search across every room of every location; returns the first room holding this
        ''' exact instance, or Nothing when it lies in none.
        ''' </summary>
        Public Function GetContainingRoom() As LocationManager.Location.Room
            For Each currentLocation As LocationManager.Location In GameState.Locations.AllLocations
                For Each currentRoom As LocationManager.Location.Room In currentLocation.Rooms
                    If currentRoom.Items.Contains(Me) Then Return currentRoom
                Next
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Grenade status is checked first, so a weapon with a grenade damage type counts as a
        ''' grenade even when IsMelee is set; items without a weapon property give None.
        ''' </summary>
        Public Function GetWeaponType() As WeaponType
            Dim weaponProp As WeaponProperties = Me.GetProperty(ItemManager.Item.GameItemTypes.Weapon)
            If weaponProp IsNot Nothing Then

                If weaponProp.GrenadeDamageType <> WeaponProperties.GrenadeDamageTypes.None Then
                    Return WeaponType.Grenade
                ElseIf weaponProp.IsMelee = True Then
                    Return WeaponType.Melee
                Else
                    Return WeaponType.Ranged
                End If

            End If

            Return WeaponType.None

        End Function

        ''' <summary>
        ''' Tools sum star ratings over their property values, weapons score each range band, and
        ''' every other type sums its raw integer property values.
        ''' </summary>
        Public Function GetItemScore() As Single

            Select Case PrimaryItemType

                Case GameItemTypes.Tool

                    Dim sglTotalScore As Single = 0
                    Dim toolProp As ItemProperty = Me.GetProperty(GameItemTypes.Tool)
                    Dim lstPropertyValues As ValueList(Of String, Integer) = toolProp.GetAllPropertyValues
                    For ptr As Integer = 0 To lstPropertyValues.Count - 1
                        sglTotalScore += GetStarRatingForProperty(lstPropertyValues.Values(ptr), lstPropertyValues.Keys(ptr))
                    Next

                    Return sglTotalScore

                Case GameItemTypes.Weapon

                    Dim intNearScore As Integer
                    Dim intCloseScore As Integer
                    Dim intFarScore As Integer
                    Dim weaponProp As WeaponProperties = Me.GetProperty(GameItemTypes.Weapon)

                    ' Each band averages accuracy and damage, divides by 20 and is floored at 1
                    ' before the Integer assignment rounds it. For example, AccuracyClose 80 and
                    ' DamageClose 60 give 70, then 3.5, stored as 4, so a weapon scores at least 3
                    ' across the three bands.
                    intCloseScore = Math.Max(1, ((((weaponProp.AccuracyClose + weaponProp.DamageClose) / 2) / 20)))
                    intNearScore = Math.Max(1, ((((weaponProp.AccuracyNear + weaponProp.DamageNear) / 2) / 20)))
                    intFarScore = Math.Max(1, ((((weaponProp.AccuracyFar + weaponProp.DamageFar) / 2) / 20)))

                    Return intCloseScore + intNearScore + intFarScore


                ' Relies on GetAllPropertyValues, which lists every public property and reports 0
                ' for those that are neither VariableInteger nor Int32, so only integer-valued
                ' properties add to the total.
                Case Else

                    Dim sglTotalScore As Single = 0
                    Dim prop As ItemProperty = Me.GetProperty(PrimaryItemType)
                    Dim lstPropertyValues As ValueList(Of String, Integer) = prop.GetAllPropertyValues
                    For Each value As Integer In lstPropertyValues
                        sglTotalScore += value
                    Next

                    Return sglTotalScore

            End Select

        End Function

        ''' <summary>
        ''' Reads a named public property of the given item type through reflection; it returns the
        ''' default of T when the item lacks that type or the property name does not exist.
        ''' </summary>
        Public Function GetPropertyValue(Of T)(ByVal propertyType As GameItemTypes, ByVal propertyName As String) As T

            Dim thisProperty As ItemProperty = GetProperty(propertyType)
            If thisProperty Is Nothing = False Then
                Dim prop As PropertyInfo = thisProperty.GetType.GetProperty(propertyName)
                If prop Is Nothing = False Then

                    Dim blank As T
                    Dim value As T = blank

                    value = prop.GetValue(thisProperty, Nothing)

                    Return value
                End If
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Integer form of the lookup: VariableInteger values are converted with CInt, Int32 values
        ''' are read directly, and properties of any other type give 0.
        ''' </summary>
        Public Function GetPropertyValue(ByVal propertyType As GameItemTypes, ByVal propertyName As String) As Integer

            Dim thisProperty As ItemProperty = GetProperty(propertyType)
            If thisProperty Is Nothing = False Then
                Dim prop As PropertyInfo = thisProperty.GetType.GetProperty(propertyName)
                If prop Is Nothing = False Then

                    Dim value As Integer = 0
                    Select Case prop.PropertyType.Name

                        Case "VariableInteger"

                            Dim variableInt As VariableInteger
                            variableInt = prop.GetValue(thisProperty, Nothing)
                            value = CInt(variableInt)

                        Case "Int32"

                            value = CInt(prop.GetValue(thisProperty, Nothing))

                    End Select

                    Return value
                End If
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Always makes the item obvious. Only items whose texture name is a loaded texture asset
        ''' are recorded, and the global list of found names ensures a photo diary entry is added
        ''' the first time a given item name is found, not on later finds.
        ''' </summary>
        Public Sub MarkAsFound(Optional ByVal l As LocationManager.Location = Nothing)

            CurrentVisibility = ItemDistributionRule.GameItemVisibility.Obvious

            If InternalTextureName IsNot Nothing AndAlso InternalTextureName.Length > 0 Then

                If InterfaceManager.TextureAssets.ContainsKey(InternalTextureName) = True Then

                    If GameState.Globals.ContainsKey("InternalFoundItems") = False Then GameState.Globals("InternalFoundItems") = New List(Of String)
                    Dim lstFound As List(Of String) = GameState.Globals("InternalFoundItems")
                    If lstFound.Contains(Me.Name) = False Then
                        lstFound.Add(Me.Name)

                        ' With no location given, uses the first location whose items include this
                        ' instance; if none does, the name is still recorded but no diary entry is
                        ' made.
                        If l Is Nothing = True Then
                            For Each possibleLocation As LocationManager.Location In GameState.Locations.AllLocations
                                If possibleLocation.GetAllItems.Contains(Me) = True Then
                                    l = possibleLocation
                                    Exit For
                                End If
                            Next
                        End If

                        If l IsNot Nothing Then
                            If CurrentItemPhotoDiaryEntries.ContainsKey(l) = False Then CurrentItemPhotoDiaryEntries.Add(l, New List(Of String))
                            CurrentItemPhotoDiaryEntries(l).Add(Me.InternalTextureName)
                        End If

                    End If

                    GameState.Globals("InternalFoundItems") = lstFound

                End If

            End If

        End Sub

        ''' <summary>
        ''' Flags the item as destroyed and removes it from every location and survivor that holds
        ''' it. For a survivor, task status and original location are cleared and the assigned
        ''' weapon is unset when it is this item.
        ''' </summary>
        Public Sub Destroy()

            Destroyed = True
            Me.LoadoutGroups.Clear()

            For Each currentLocation As LocationManager.Location In GameState.Locations.AllLocations
                If currentLocation.GetAllItems.Contains(Me) = True Then
                    currentLocation.RemoveItem(Me)
                End If
            Next

            For Each holder As SurvivorManager.Survivor In GameState.Survivors.AllSurvivors
                If holder.Items.Contains(Me) = True Then
                    If IsTaskItem = True Then
                        IsTaskItem = False
                        Me.OriginalLocation = Nothing
                    End If

                    If holder.BattleProperties.AssignedWeapon Is Me Then holder.BattleProperties.AssignedWeapon = Nothing

                    holder.Items.Remove(Me)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Destroys the item first in every case; CannotBeJunked only decides whether any parts are
        ''' produced, so such an item is removed and an empty collection returned.
        ''' </summary>
        Public Function Junk() As ItemManager.ItemCollection

            Me.Destroy()

            Dim itemCollection As ItemManager.ItemCollection = New ItemManager.ItemCollection

            If Me.CannotBeJunked = False Then

                Dim intMaxScrapParts As Integer = 0
                Dim intMinScrapParts As Integer = 0

                Dim intMaxBarricadeParts As Integer = 0
                Dim intMinBarricadeParts As Integer = 0

                Select Case Me.ItemWeight

                    Case ItemManager.Item.GameItemWeights.Negligible
                        intMaxScrapParts = 0
                        intMinScrapParts = 0
                        intMaxBarricadeParts = 0
                        intMinBarricadeParts = 0

                    Case ItemManager.Item.GameItemWeights.VeryLight
                        intMaxScrapParts = 1
                        intMinScrapParts = 0
                        intMaxBarricadeParts = 0
                        intMinBarricadeParts = 0

                    Case ItemManager.Item.GameItemWeights.Light
                        intMaxScrapParts = 1
                        intMinScrapParts = 1
                        intMaxBarricadeParts = 1
                        intMinBarricadeParts = 0

                    Case ItemManager.Item.GameItemWeights.Moderate
                        intMaxScrapParts = 2
                        intMinScrapParts = 1
                        intMaxBarricadeParts = 1
                        intMinBarricadeParts = 0

                    Case ItemManager.Item.GameItemWeights.Heavy
                        intMaxScrapParts = 2
                        intMinScrapParts = 1
                        intMaxBarricadeParts = 1
                        intMinBarricadeParts = 0

                    Case ItemManager.Item.GameItemWeights.VeryHeavy, ItemManager.Item.GameItemWeights.Immoveable
                        intMaxScrapParts = 3
                        intMinScrapParts = 1
                        intMaxBarricadeParts = 2
                        intMinBarricadeParts = 1

                End Select

                ' Index 0 of a range always yields a part and each higher index yields one when
                ' Roll(50) is True. For example, Moderate runs scrap indices 1 to 2 for zero to
                ' two scrap, and barricade indices 0 to 1 for one or two parts.
                For intScrapParts As Integer = intMinScrapParts To intMaxScrapParts
                    If (intScrapParts = 0) _
                    Or ((intScrapParts > 0) _
                        And (GameManager.Functions.Roll(50) = True)) Then

                        ' Scrap comes from a clone of the database item named "Scrap", with its
                        ' variable integers set, so each part is an independent instance.
                        Dim scrap As ItemManager.Item = ItemDatabase.GetItemWithName("Scrap").Clone(True)
                        itemCollection.Add(scrap)

                    End If
                Next

                For intBarricadeParts As Integer = intMinBarricadeParts To intMaxBarricadeParts
                    If (intBarricadeParts = 0) _
                    Or ((intBarricadeParts > 0) _
                        And (GameManager.Functions.Roll(50) = True)) Then

                        Dim barricadeMaterial As Item.FurnitureProperties.FurnitureMaterials = Item.FurnitureProperties.FurnitureMaterials.Wood

                        Dim barricadePart As New Item
                        barricadePart.Name = "barricade part"
                        barricadePart.PluralName = "barricade parts"
                        barricadePart.CurrentVisibility = ItemDistributionRule.GameItemVisibility.Obvious
                        barricadePart.ItemWeight = GameItemWeights.Light
                        Dim props As BarricadeProperties = barricadePart.CreateProperty(Of BarricadeProperties)()
                        props.Material = barricadeMaterial
                        props.QualityBonus = RND.Next(1, 2)
                        props.StrengthBonus = RND.Next(5, 7)

                        itemCollection.Add(barricadePart)

                    End If
                Next

            End If

            Return itemCollection

        End Function

        ''' <summary>
        ''' Replacing an existing key removes it first; the primary type is set only when the item
        ''' has no other properties at that moment, so adding to a non-empty item keeps the current
        ''' primary.
        ''' </summary>
        Public Sub AddProperty(ByVal itemType As GameItemTypes, ByVal prop As ItemProperty)
            If _properties.ContainsKey(itemType) Then
                _properties.Remove(itemType)
            End If

            If _properties.Count = 0 Then _itemType = itemType

            _properties.Add(itemType, prop)
        End Sub

        ''' <summary>
        ''' Same as the keyed overload, except that the key is derived from the property's runtime
        ''' type.
        ''' </summary>
        Public Sub AddProperty(ByVal prop As ItemProperty)

            Dim itemType As GameItemTypes = GameItemTypes.None
            itemType = ItemPropertyToGameItemType(prop)

            If _properties.ContainsKey(itemType) Then
                _properties.Remove(itemType)
            End If

            If _properties.Count = 0 Then _itemType = itemType

            _properties.Add(itemType, prop)

        End Sub


        ''' <summary>
        ''' PrimaryItemType only changes here when the last property is removed, in which case it
        ''' becomes None.
        ''' </summary>
        Public Sub RemoveProperty(ByVal itemType As GameItemTypes)
            _properties.Remove(itemType)

            If _properties.Count = 0 Then _itemType = GameItemTypes.None
        End Sub

        Public Function GetProperty(ByVal itemType As GameItemTypes) As ItemProperty
            If _properties.ContainsKey(itemType) = True Then
                Return _properties(itemType)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike AddProperty, this never replaces: if the item already has a property of that type
        ''' it returns Nothing and adds nothing.
        ''' </summary>
        Public Function CreateProperty(Of T As {New})() As T
            Dim itemType As GameItemTypes = ItemPropertyTypeToGameItemType(GetType(T))
            If _properties.ContainsKey(itemType) Then
                Return Nothing
            End If

            Dim t_new As Object = New T

            _properties.Add(itemType, t_new)

            If _properties.Count = 1 Then
                _itemType = ItemPropertyTypeToGameItemType(GetType(T))
            End If

            Return t_new

        End Function

        ''' <summary>
        ''' Looks up the stored property by the item type mapped from T; returns Nothing when the
        ''' item has no property of that type.
        ''' </summary>
        Public Function GetProperty(Of T As {New})() As T

            Dim itemType As GameItemTypes = ItemPropertyTypeToGameItemType(GetType(T))

            If _properties.ContainsKey(itemType) = False Then
                Return Nothing
            End If

            Dim gameObject As Object = _properties(itemType)

            Dim t_new As [T] = gameObject

            Return gameObject

        End Function

        ''' <summary>
        ''' Stores the given rarity, amount range and one weight for each visibility level, indexed
        ''' by visibility through the rule's default property.
        ''' </summary>
        Public Sub AddNewDistributionRule(ByVal zoneType As LocationManager.Location.ZoningTypes,
                                          ByVal roomPurpose As LocationManager.Location.Room.Purposes,
                                          ByVal itemRarity As ItemManager.Item.ItemDistributionRule.Rarity,
                                          ByVal minimumAmount As Integer,
                                          ByVal maximumAmount As Integer,
                                          ByVal visibilityObviousWeight As Item.ItemDistributionRule.GameItemVisibilityWeight,
                                          ByVal visibilityConcealedWeight As Item.ItemDistributionRule.GameItemVisibilityWeight,
                                          ByVal visibilityHiddenWeight As Item.ItemDistributionRule.GameItemVisibilityWeight)

            Dim newRule As Item.ItemDistributionRule = New Item.ItemDistributionRule
            newRule.LocationOwner = zoneType
            newRule.Purpose = roomPurpose
            newRule.ItemRarity = itemRarity
            newRule.MinimumAmount = minimumAmount
            newRule.MaximumAmount = maximumAmount
            newRule(ItemDistributionRule.GameItemVisibility.Obvious) = visibilityObviousWeight
            newRule(ItemDistributionRule.GameItemVisibility.Concealed) = visibilityConcealedWeight
            newRule(ItemDistributionRule.GameItemVisibility.Hidden) = visibilityHiddenWeight

            Me.DistributionRules.Add(newRule)

        End Sub

        ''' <summary>
        ''' Creates a rule that never places the item in the given zone and room purpose: rarity
        ''' Never, amounts 0 and every visibility weight Never.
        ''' </summary>
        Public Sub AddNewDistributionRule(ByVal zoneType As LocationManager.Location.ZoningTypes,
                                  ByVal roomPurpose As LocationManager.Location.Room.Purposes)

            Dim newRule As Item.ItemDistributionRule = New Item.ItemDistributionRule
            newRule.LocationOwner = zoneType
            newRule.Purpose = roomPurpose

            newRule.ItemRarity = ItemManager.Item.ItemDistributionRule.Rarity.Never
            newRule.MinimumAmount = 0
            newRule.MaximumAmount = 0
            newRule(ItemDistributionRule.GameItemVisibility.Obvious) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never
            newRule(ItemDistributionRule.GameItemVisibility.Concealed) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never
            newRule(ItemDistributionRule.GameItemVisibility.Hidden) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Never

            Me.DistributionRules.Add(newRule)

        End Sub

        ''' <summary>
        ''' Builds a new item that copies the settings of this one and is marked as cloned, so
        ''' ToGlobal refuses it.
        ''' </summary>
        Public Function Create(Optional ByVal SetVariableIntegers As Boolean = False) As Item

            Dim newItem As Item = New Item

            With newItem

                .Name = Name
                .PluralName = PluralName
                .ItemWeight = ItemWeight
                .ItemValue = ItemValue
                .CurrentVisibility = _CurrentVisibility
                .MaxDurability = MaxDurability
                .Durability = Durability

                .Stacks = Stacks
                .Quantity = Quantity
                .NoiseOnUse = NoiseOnUse
                .SpecialUse = SpecialUse
                .Modified = Modified
                .Temporary = Temporary
                .MarkForJunk = MarkForJunk
                .CannotBeJunked = CannotBeJunked
                .IsSpecial = IsSpecial
                .InternalTextureName = Me.InternalTextureName
                .IsEscapeGear = IsEscapeGear
                .CannotBeEquipped = CannotBeEquipped
                .Thrown = Thrown

                .WornOnBody = WornOnBody

                .IgnoreForBarricades = IgnoreForBarricades

                .IsBuiltIn = Me.IsBuiltIn
                .ItemSourcePack = Me.ItemSourcePack

                .Cloned = True

                ' The primary property is added first, so the copy's first AddProperty sets the
                ' same primary type; the rest follow in dictionary order.
                If Me._properties.ContainsKey(Me.PrimaryItemType) Then
                    .AddProperty(Me.PrimaryItemType, Me.GetProperty(Me.PrimaryItemType).Clone(SetVariableIntegers))
                End If

                For Each kvp As KeyValuePair(Of GameItemTypes, ItemProperty) In Me._properties
                    If kvp.Key <> .PrimaryItemType Then
                        .AddProperty(kvp.Key, kvp.Value.Clone(SetVariableIntegers))
                    End If
                Next


                ' The copy's list receives the same rule entries as this item's list.
                .DistributionRules.AddRange(Me.DistributionRules)

            End With

            Return newItem

        End Function

        Public Function Clone(Optional ByVal SetVariableIntegers As Boolean = False) As Item
            Return Me.Create(SetVariableIntegers)
        End Function

        Public Overrides Function ToString() As String
            Return _Name
        End Function

        Public Class ItemProperty

            ''' <summary>
            ''' Creates an instance of the runtime type through its parameterless constructor and
            ''' copies every instance field, auto-property backing fields included; reference-type
            ''' field values are assigned as-is.
            ''' </summary>
            Public Function Clone(Optional ByVal SetVariableIntegers As Boolean = False) As Item.ItemProperty

                Dim fields() As FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.NonPublic Or
                                                                 Reflection.BindingFlags.Public Or
                                                                 Reflection.BindingFlags.Instance)
                Dim newItem = Me.GetType.GetConstructor(New Type() {}).Invoke(New Object() {})

                For Each field As FieldInfo In fields
                    field.SetValue(newItem, field.GetValue(Me))
                Next

                ' When requested, each VariableInteger field is replaced by a new one whose value
                ' is drawn from RND between its MinValue and MaxValue; a missing one becomes a
                ' fixed 0.
                If SetVariableIntegers = True Then
                    Dim fieldsInt() As FieldInfo = newItem.GetType.GetFields(Reflection.BindingFlags.NonPublic Or
                                                                      Reflection.BindingFlags.Public Or
                                                                      Reflection.BindingFlags.Instance)
                    For Each field As FieldInfo In fieldsInt
                        If field.FieldType.Name = "VariableInteger" Then
                            Dim variable As VariableInteger = field.GetValue(newItem)
                            If variable Is Nothing = True Then
                                variable = New VariableInteger(0)
                            Else
                                variable = New VariableInteger(RND.Next(variable.MinValue, variable.MaxValue))
                            End If
                            field.SetValue(newItem, variable)
                        End If
                    Next
                End If

                Return newItem

            End Function

            ''' <summary>
            ''' Lists every public property by name, including those that are not integers, which
            ''' are reported as 0; a null VariableInteger is also reported as 0.
            ''' </summary>
            Public Function GetAllPropertyValues() As ValueList(Of String, Integer)

                Dim intoValueList As ValueList(Of String, Integer) = New ValueList(Of String, Integer)

                Dim pros() As PropertyInfo = Me.GetType.GetProperties()
                For Each p As PropertyInfo In pros

                    Dim propValue As Integer = 0
                    Select Case p.PropertyType.Name

                        Case "VariableInteger"

                            Dim variable As VariableInteger = p.GetValue(Me, Nothing)
                            If variable IsNot Nothing Then propValue = variable.Value

                        Case "Int32"

                            propValue = p.GetValue(Me, Nothing)

                    End Select

                    intoValueList.Add(p.Name, propValue)

                Next

                Return intoValueList

            End Function

            ''' <summary>
            ''' Names with no matching public property are ignored; VariableInteger properties
            ''' receive a new fixed instance built from the integer, and Int32 properties get the
            ''' value directly.
            ''' </summary>
            Public Sub SetAllPropertyValues(ByVal valueList As ValueList(Of String, Integer))

                For Each value As String In valueList.Keys

                    Dim prop As PropertyInfo = Me.GetType.GetProperty(value)
                    If prop Is Nothing = False Then
                        Select Case prop.PropertyType.Name

                            Case "VariableInteger"

                                Dim variable As VariableInteger = New VariableInteger(valueList(value))
                                prop.SetValue(Me, variable, Nothing)

                            Case "Int32"

                                prop.SetValue(Me, valueList(value), Nothing)

                        End Select

                    End If

                Next

            End Sub

        End Class

        Partial Public Class FoodProperties
            Inherits Item.ItemProperty

            ''' <summary>
            ''' A new food property starts with a nourishment bonus of -1 and the Ingredient food
            ''' type until loading or a caller sets them.
            ''' </summary>
            Public Sub New()
                NourishmentBonus = New VariableInteger(-1)
                FoodType = FoodTypes.Ingredient
            End Sub

            <Core.Save()> Public Property NourishmentBonus As VariableInteger
            <Core.Save()> Public Property FoodType As FoodTypes
        End Class

    End Class


End Class
