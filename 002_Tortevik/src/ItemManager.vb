' Holds the game's item catalogue and the shared helpers built on it: the master ItemDatabase,
' shortcuts to default ammunition and weapon-butt items looked up by exact name, a list of item
' names marked as miscellaneous kept in GameState.Globals, and running maxima of item property
' values. SeedItems walks every location and every item, picks the distribution rule that governs
' each room, and passes it to SeedItemInLocation, which rolls chance, amount and visibility and
' places clones in the room. During tasks, AttemptDemolitionOfFurnitureItemsForTask picks a
' furniture target and stores its difficulty on the task, and FurnitureToBarricadesAndScrapForTask
' turns a piece into barricades and scrap scaled by survivor effectiveness. GetBestWeapon and
' GetBestAmmoOfType score visible items to choose equipment. Initialise must run after
' ItemDatabase is filled so that AllAmmunitionTypes holds the ammunition items.
Partial Public Class ItemManager
    Public Shared Event OnPreItemJunking As OnPreItemJunkingEventHandler
    Private Shared FriendlyPropertyNames As Dictionary(Of String, String)
    Public Shared ItemDatabase As New ItemCollection
    Public Shared ItemNames As New List(Of String)
    Public Shared ItemPluralNames As New List(Of String)

    ''' <summary>
    ''' Each default item below is found by its exact display name in ItemDatabase, so renaming that
    ''' item in the data changes what these shortcuts return.
    ''' </summary>
    Public Shared ReadOnly Property DefaultPistolAmmoItem As Item
        Get
            Return ItemDatabase.GetItemWithName("9mm round")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultRifleAmmoItem As Item
        Get
            Return ItemDatabase.GetItemWithName(".223R round")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultShotgunAmmoItem As Item
        Get
            Return ItemDatabase.GetItemWithName("12ga shell")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultCrossbowAmmoItem As Item
        Get
            Return ItemDatabase.GetItemWithName("Quarrel")
        End Get
    End Property

    Public Shared ReadOnly Property DefaultPistolMelee() As Item
        Get
            Return ItemDatabase.GetItemWithName("Pistol butt")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultRifleMelee() As Item
        Get
            Return ItemDatabase.GetItemWithName("Rifle butt")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultShotgunMelee() As Item
        Get
            Return ItemDatabase.GetItemWithName("Shotgun butt")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultCrossbowMelee() As Item
        Get
            Return ItemDatabase.GetItemWithName("Crossbow butt")
        End Get
    End Property
    Public Shared ReadOnly Property DefaultSMGMelee() As Item
        Get
            Return ItemDatabase.GetItemWithName("Submachine gun butt")
        End Get
    End Property

    Public Shared EquipmentLoadouts As New Dictionary(Of LocationManager.RaidActions, ItemCollection)
    Friend Shared CustomMedicineEffectiveness As Single = 0.2F
    Public Shared CurrentItemPhotoDiaryEntries As New Dictionary(Of LocationManager.Location, List(Of String))

    ''' <summary>
    ''' Membership is tested by item name, so every item sharing a name shares misc status. If the
    ''' key is missing, the lookup gives Nothing and Contains throws. The Catch then stores a new
    ''' empty list under the key and the function falls through to False, so the first query also
    ''' sets up the list.
    ''' </summary>
    Public Shared Function IsMarkedAsMiscItem(ByVal item As ItemManager.Item)
        Dim miscList As List(Of String) = GameState.Globals(MiscItemKey, Nothing)
        Try
            If miscList.Contains(item.Name) Then Return True
        Catch ex As Exception
            GameState.Globals(MiscItemKey, Nothing) = New List(Of String)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Creates the list on first use, then adds the name only if it is absent, so the list never
    ''' holds the same name twice.
    ''' </summary>
    Public Shared Sub AddItemToMiscList(ByVal item As ItemManager.Item)
        If GameState.Globals.ContainsKey(MiscItemKey) = False Then GameState.Globals(MiscItemKey, Nothing) = New List(Of String)
        Dim miscList As List(Of String) = GameState.Globals(MiscItemKey, Nothing)
        If miscList.Contains(item.Name) = False Then
            miscList.Add(item.Name)
        End If
    End Sub
    ''' <summary>
    ''' Creates an empty list when the key is missing so Remove always has a list to work on.
    ''' Removing a name that is not present leaves the list unchanged.
    ''' </summary>
    Public Shared Sub RemoveItemFromMiscList(ByVal item As ItemManager.Item)
        If GameState.Globals.ContainsKey(MiscItemKey) = False Then GameState.Globals(MiscItemKey, Nothing) = New List(Of String)
        Dim miscList As List(Of String) = GameState.Globals(MiscItemKey, Nothing)
        miscList.Remove(item.Name)
    End Sub

    Private Shared MiscItemKey As String = "_engine_MiscItems"

    ''' <summary>
    ''' Filled once by Initialise from ItemDatabase and exposed read-only through
    ''' AllAmmunitionTypes.
    ''' </summary>
    Private Shared allAmmoTypes As New ItemCollection
    Public Shared ReadOnly Property AllAmmunitionTypes As ItemCollection
        Get
            Return allAmmoTypes
        End Get
    End Property

    ''' <summary>
    ''' Picks the sound key from the weapon's ammunition type. Items without weapon properties, and
    ''' ammunition types not listed, give an empty string.
    ''' </summary>
    Public Shared Function GetSoundEffectNameForWeapon(ByVal weapon As Item) As String
        Dim w As ItemManager.Item.WeaponProperties = weapon.GetProperty(Item.GameItemTypes.Weapon)
        If w Is Nothing = False Then
            Select Case w.AmmunitionType
                Case Item.WeaponProperties.AmmunitionTypes.Pistol
                    ' The name test runs on the lower-cased name before the SMG check, so a
                    ' silenced handgun marked as SMG still gets the silenced sound.
                    If weapon.Name.ToLower.Contains("silenced handgun") = True Then Return "pistol_silenced"
                    If w.IsSMG = True Then Return "smg"
                    Return "pistol"
                Case Item.WeaponProperties.AmmunitionTypes.Rifle
                    Return "rifle"
                Case Item.WeaponProperties.AmmunitionTypes.Shotgun
                    Return "shotgun"
                Case Item.WeaponProperties.AmmunitionTypes.Crossbow
                    Return "crossbow"
            End Select
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Only public properties whose type is named VariableInteger and currently hold Nothing are
    ''' replaced. Existing values are left alone, so calling this twice is harmless. Matching is
    ''' done by the type's name string, not by the type itself.
    ''' </summary>
    Public Shared Sub InitialiseVariableIntegersForObject(ByRef viObject As Object)
        'Reflects thru an object and initialsies empty variable integers to 0 (which causes the actual causal integer value to not be zero)
        Dim props() As System.Reflection.PropertyInfo = viObject.GetType.GetProperties
        For Each prop In props
            Dim pType As String = prop.PropertyType.Name
            Select Case pType
                Case "VariableInteger"
                    Dim v As VariableInteger = prop.GetValue(viObject, Nothing)
                    If v Is Nothing Then
                        Dim nV As New VariableInteger(0)
                        prop.SetValue(viObject, nV, Nothing)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Largest non-zero value seen for each property name, keyed by the reflected property name.
    ''' ClearItemRatings resets only this dictionary, not the cached one below.
    ''' </summary>
    Private Shared MaximumItemPropertyRating As New Dictionary(Of String, Single)
    ''' <summary>
    ''' Filled only when ProcessItemRatings runs with cacheOnly set, and read by
    ''' GetCachedItemRatingForProperty.
    ''' </summary>
    Private Shared CachedMaximumItemPropertyRating As New Dictionary(Of String, Single)
    Public Shared Sub ClearItemRatings()
        MaximumItemPropertyRating.Clear()
    End Sub
    ''' <summary>
    ''' Returns 0 for any property name that was never cached.
    ''' </summary>
    Public Shared Function GetCachedItemRatingForProperty(ByVal name As String) As Single
        If CachedMaximumItemPropertyRating.ContainsKey(name) = True Then Return CachedMaximumItemPropertyRating(name)
        Return 0
    End Function
    ''' <summary>
    ''' Uses reflection on every property object of the item and reads each public member typed
    ''' VariableInteger, Int32 or Single. Members of other types keep CurrentValue at 0, and zero
    ''' values are never recorded. Each recorded name keeps the largest value seen across all items
    ''' processed.
    ''' </summary>
    Public Shared Sub ProcessItemRatings(ByVal gameItem As Item, Optional ByVal cacheOnly As Boolean = False)
        Dim activeMIPR As Dictionary(Of String, Single) = MaximumItemPropertyRating
        ' cacheOnly switches the target dictionary, so the same scan can feed either the live
        ' maxima or the cached ones without touching the other.
        If cacheOnly = True Then activeMIPR = CachedMaximumItemPropertyRating

        'Item Ratings
        For Each pr As Item.ItemProperty In gameItem.Properties.Values
            Dim prProperties() As System.Reflection.PropertyInfo = pr.GetType.GetProperties
            For Each prp In prProperties
                Dim CurrentValue As Single = 0
                Select Case prp.PropertyType.Name
                    Case "VariableInteger"
                        'Is minVal to maxVal
                        Dim v As VariableInteger = CType(prp.GetValue(pr, Nothing), VariableInteger)
                        ' A ranged value is rated by its midpoint, for example MinValue 4 and
                        ' MaxValue 10 give 7. A missing VariableInteger counts as 0 and is
                        ' skipped.
                        If Not v Is Nothing Then CurrentValue = (v.MinValue + v.MaxValue) / 2 Else CurrentValue = 0
                    Case "Int32"
                        CurrentValue = prp.GetValue(pr, Nothing)
                    Case "Single"
                        CurrentValue = prp.GetValue(pr, Nothing)
                End Select

                If CurrentValue <> 0 Then
                    ' A name is added with its first non-zero value even if that value is
                    ' negative. After that, only a larger value replaces it.
                    If activeMIPR.ContainsKey(prp.Name) = True Then
                        If CurrentValue > activeMIPR(prp.Name) Then activeMIPR(prp.Name) = CurrentValue
                    Else
                        activeMIPR.Add(prp.Name, CurrentValue)
                    End If
                    ' NourishmentBonus is pinned to 100 whenever any item has a non-zero value for
                    ' it, whatever that value was.
                    If prp.Name = "NourishmentBonus" Then activeMIPR(prp.Name) = 100
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only fills the ammunition list while it is empty. Calling this before ItemDatabase holds
    ''' ammunition leaves it empty, and a later call retries.
    ''' </summary>
    Public Shared Sub Initialise()
        If allAmmoTypes.Count = 0 Then
            allAmmoTypes = ItemDatabase.GetItemsOfType(Item.GameItemTypes.Ammunition)
        End If
    End Sub
    ''' <summary>
    ''' Every item is checked against every location, so a full run costs locations times items rule
    ''' lookups. Items not valid for the current game mode are skipped entirely.
    ''' </summary>
    Public Shared Sub SeedItems()
        'Goes thru each game item, each room and determines whether it has an amount of item 
        'due to the distribution rules it exhibits. (single location, zone, all)
        'If amount > 0 then add said item to said room
        For Each l As LocationManager.Location In GameState.Locations.AllLocations
            For Each gameItem As Item In ItemDatabase
                'Check that item can apply to current gamemode
                If GameManager.IsValidObjectForGameMode(gameItem) = True Then
                    Dim appropriateRules As List(Of Item.ItemDistributionRule) = GetItemRulesRelevantToLocation(l, gameItem)
                    If appropriateRules.Count > 0 Then
                        ' Items that are not built in are placed only through rules with a
                        ' location override matching this location's type, and only into the
                        ' single room GetBestItemRoom picks. Zone-wide rules that made them
                        ' relevant place nothing for them.
                        If gameItem.IsBuiltIn = False Then
                            'Seed mod items to existing locations only
                            For Each itemRule In appropriateRules
                                If itemRule.UseLocationOverride = True And itemRule.SingleLocationOverride = l.LocationType Then
                                    Dim thisRoom As LocationManager.Location.Room = l.GetBestItemRoom
                                    SeedItemInLocation(thisRoom, itemRule, gameItem)
                                End If
                            Next
                        Else
                            'Seed built in items to generated places
                            Dim itemRuleAll As New List(Of Item.ItemDistributionRule)
                            Dim itemRuleSpecific As New List(Of Item.ItemDistributionRule)
                            For Each itemRule In appropriateRules
                                If itemRule.Purpose = LocationManager.Location.Room.Purposes.All Then
                                    itemRuleAll.Add(itemRule)
                                Else
                                    itemRuleSpecific.Add(itemRule)
                                End If
                            Next

                            'Seed in "all" rules to every room
                            Dim allRooms As New List(Of LocationManager.Location.Room)
                            Dim allRoomRules As New List(Of Item.ItemDistributionRule)
                            ' Each room starts with a Never rule carrying its own purpose and
                            ' privacy, so a room that no rule covers rolls a 0% chance and gets
                            ' nothing.
                            For Each r As LocationManager.Location.Room In l.Rooms 'up here to grab "Never" rules
                                allRooms.Add(r)
                                Dim newRule As New Item.ItemDistributionRule
                                newRule.ItemRarity = Item.ItemDistributionRule.Rarity.Never
                                newRule.Purpose = r.Purpose
                                newRule.PrivacyLevel = r.PrivacyLevel
                                allRoomRules.Add(newRule)
                            Next
                            ' Every "All" rule overwrites every room's slot, so when several exist
                            ' only the last one in appropriateRules stays in effect.
                            For Each xRule In itemRuleAll
                                For xIndex As Int32 = 0 To allRooms.Count - 1
                                    allRoomRules(xIndex) = xRule
                                Next
                            Next

                            'Seed in "specific" rules to every room that conforms to them
                            For Each sRule In itemRuleSpecific
                                For xIndex As Int32 = 0 To allRooms.Count - 1
                                    Dim r As LocationManager.Location.Room = allRooms(xIndex)
                                    If sRule.Purpose = r.Purpose Then allRoomRules(xIndex) = sRule
                                Next
                            Next

                            'Perform necessary rolling
                            For xIndex As Int32 = 0 To allRooms.Count - 1
                                Dim r As LocationManager.Location.Room = allRooms(xIndex)
                                Dim rr As Item.ItemDistributionRule = allRoomRules(xIndex)
                                SeedItemInLocation(r, rr, gameItem)
                            Next
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Rolls whether the item appears at all, then how many, then a visibility for each copy, and
    ''' adds independent clones to the room's items.
    ''' </summary>
    Private Shared Sub SeedItemInLocation(ByVal r As LocationManager.Location.Room, ByVal rRule As Item.ItemDistributionRule, ByVal gameItem As Item)
        'Amount to provide
        Dim percentageChance As Int32 = 0
        ' Rarity maps to a percent chance. Always is 100, Common 82, Uncommon 43, Rare 18 and
        ' Never 0, and a roll above the chance exits without adding anything.
        Select Case rRule.ItemRarity
            Case Item.ItemDistributionRule.Rarity.Always 'Yes, yes. I should really just change it to a constant value of 100. Well alright..
                percentageChance = 100
            Case Item.ItemDistributionRule.Rarity.Common
                percentageChance = 82
            Case Item.ItemDistributionRule.Rarity.Uncommon
                percentageChance = 43
            Case Item.ItemDistributionRule.Rarity.Rare
                percentageChance = 18
            Case Item.ItemDistributionRule.Rarity.Never
                percentageChance = 0
        End Select
        If RND.Next(1, 100) <= percentageChance = False Then Exit Sub
        ' The amount is drawn between the rule's minimum and maximum amounts using RND.Next with
        ' those two values as bounds.
        Dim itemAmount As Int32 = RND.Next(rRule.MinimumAmount, rRule.MaximumAmount)
        Dim itemQuantity As Int32 = -1
        ' Stacking items become one copy whose Quantity holds the rolled amount, for example 5
        ' rounds as one stack rather than five items. itemQuantity stays -1 for non-stacking
        ' items, which leaves Quantity as cloned.
        If gameItem.Stacks = True Then
            itemQuantity = itemAmount
            itemAmount = 1
        End If
        For x As Int32 = 1 To itemAmount
            Dim copy As Item = gameItem.Clone(True)
            Dim visibilities As New List(Of Item.ItemDistributionRule.GameItemVisibility)
            ' Builds a weighted pick list. Each of the three visibility levels is added once per
            ' weight point: High adds 3, Medium 2, Low 1 and Never 0. For example, weights High,
            ' Medium and Never give three entries of the first level and two of the second, so the
            ' first is drawn more often.
            For xVis As Int32 = 0 To 2 'high, med, low
                Dim visWeight As Int32 = 0
                Select Case rRule.ItemVisibilities(CType(xVis, Item.ItemDistributionRule.GameItemVisibility))
                    Case Item.ItemDistributionRule.GameItemVisibilityWeight.High
                        visWeight = 3
                    Case Item.ItemDistributionRule.GameItemVisibilityWeight.Medium
                        visWeight = 2
                    Case Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                        visWeight = 1
                    Case Item.ItemDistributionRule.GameItemVisibilityWeight.Never
                        visWeight = 0
                End Select
                While visWeight > 0
                    visibilities.Add(CType(xVis, Item.ItemDistributionRule.GameItemVisibility))
                    visWeight -= 1
                End While
            Next
            Dim visSelection As Item.ItemDistributionRule.GameItemVisibility = visibilities(RND.Next(0, visibilities.Count - 1))
            copy.CurrentVisibility = visSelection

            If itemQuantity <> -1 Then
                copy.Quantity = itemQuantity
            End If

            ' A melee weapon with zero near accuracy and zero near damage is only logged as
            ' misconfigured. It is still placed in the room.
            Dim weaponDetails As Item.WeaponProperties = copy.GetProperty(Of Item.WeaponProperties)()
            If weaponDetails Is Nothing = False Then
                If weaponDetails.IsMelee = True Then
                    If weaponDetails.AccuracyNear = 0 AndAlso weaponDetails.DamageNear = 0 Then
                        DebugManager.Log.Write("Item """ & copy.Name & """ is not configured properly as a melee weapon.", False)
                    End If
                End If
            End If

            r.Items.Add(copy)
        Next
    End Sub

    ''' <summary>
    ''' A rule applies when its owner zone is All or matches the location's zoning type, or when its
    ''' location override is on and names this location's type. Rules are returned in the item's own
    ''' order, which the later "last wins" passes in SeedItems rely on.
    ''' </summary>
    Private Shared Function GetItemRulesRelevantToLocation(ByVal l As LocationManager.Location, ByVal i As Item) As List(Of Item.ItemDistributionRule)
        Dim RulesInPlay As New List(Of Item.ItemDistributionRule)
        For Each itemRule In i.DistributionRules
            If (itemRule.LocationOwner = LocationManager.Location.ZoningTypes.All Or itemRule.LocationOwner = l.ZoningType) = True Or (itemRule.UseLocationOverride = True AndAlso itemRule.SingleLocationOverride = l.LocationType) Then
                RulesInPlay.Add(itemRule)
            End If
        Next
        Return RulesInPlay
    End Function

    Public Shared GameModeStartingItems As New Dictionary(Of GameManager.GameModes, ItemCollection)
    ''' <summary>
    ''' Works out a demolition difficulty for the task, picks the best furniture target, scales the
    ''' difficulty by that target's main material, stores it in the task's CustomValues and then
    ''' rolls against it. It returns the target on success and Nothing otherwise.
    ''' </summary>
    Public Shared Function AttemptDemolitionOfFurnitureItemsForTask(ByVal t As TaskManager.Task, Optional ByVal noiseThreshold As MapManager.Loudness = MapManager.Loudness.VeryHigh) As ItemManager.Item
        Dim bestTarget As Item = Nothing
        Dim bestModifier As Int32 = 0

        Dim validTargetItems As ItemCollection = GetValidBarricadeFurnitureFromLocation(t.Location)
        ' The base is 15 plus 5 per assigned survivor, then the tool bonus is added and the total
        ' is multiplied by effectiveness. For example, 3 survivors give 30, a bonus of 20 makes
        ' 50, and effectiveness 1.2 gives 60.
        Dim difficulty As Single = 15 + (t.AssignedSurvivors.Count * 5)
        ' Tools must be assigned before the bonus is summed, or the survivors' best
        ' DemolitionBonus items would not be counted.
        t.AssignedSurvivors.AssignItemsWithBestProperty(t, Item.GameItemTypes.Tool, "DemolitionBonus", , noiseThreshold)
        Dim toolBonus As Int32 = t.AssignedSurvivors.GetAllTotalItemBonusesForProperty(Item.GameItemTypes.Tool, "DemolitionBonus")
        difficulty += toolBonus
        Dim effectiveness As Single = t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(t)
        difficulty *= effectiveness

        Dim preferredMaterial As Item.FurnitureProperties.FurnitureMaterials
        ' Five slots indexed by material enum value, each holding a multiplier for how much that
        ' material adds to a target's score.
        Dim preferredBonus(4) As Single
        ' The top and bottom bands use the same table. Only the 50 to 75 band swaps Plastic and
        ' Fabric, so Plastic scores 5 there.
        If difficulty >= 75 Then
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Metal) = 1
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Glass) = 2
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Wood) = 3
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Plastic) = 4
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Fabric) = 5
        ElseIf difficulty >= 50 Then
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Metal) = 1
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Glass) = 2
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Wood) = 3
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Plastic) = 5
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Fabric) = 4
        Else
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Metal) = 1
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Glass) = 2
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Wood) = 3
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Plastic) = 4
            preferredBonus(Item.FurnitureProperties.FurnitureMaterials.Fabric) = 5
        End If

        ' Each target's score is its size points (Tiny 1, Small 3, Medium 6, Large 12) plus, for
        ' each material, the material multiplier times its contribution (Tiny 1 up to Large 4).
        ' For example, in the middle band a Medium item with Large wood and Small metal scores 6 +
        ' 3×4 + 1×2 = 20.
        For Each itm As Item In validTargetItems
            Dim thisModifier As Int32 = 0
            Dim fprops As Item.FurnitureProperties = itm.GetProperty(Of Item.FurnitureProperties)()
            Select Case fprops.Size
                Case Item.FurnitureProperties.FurnitureSize.Tiny
                    thisModifier += 1
                Case Item.FurnitureProperties.FurnitureSize.Small
                    thisModifier += 3
                Case Item.FurnitureProperties.FurnitureSize.Medium
                    thisModifier += 6
                Case Item.FurnitureProperties.FurnitureSize.Large
                    thisModifier += 12
            End Select

            ' The main material starts as Fabric, and it changes only when a contribution index is
            ' greater than the best so far. Tiny contributions (index 0) never change it, and ties
            ' keep the earlier material.
            Dim lookForMaterial As Item.FurnitureProperties.FurnitureMaterials = Item.FurnitureProperties.FurnitureMaterials.Fabric
            Dim lookForMaterialValue As Int32 = 0
            For matIndex As Int32 = 0 To fprops.Materials.Length - 1
                Dim materialValue As Single = 1
                Dim contributionValue As Single = 0
                Dim contributionIndex As Int32 = 0
                Dim thisMaterial As Item.FurnitureProperties.FurnitureMaterials = CType(matIndex, Item.FurnitureProperties.FurnitureMaterials)
                materialValue = preferredBonus(thisMaterial)

                Select Case fprops.Materials(matIndex)
                    Case Item.FurnitureProperties.FurnitureMaterialContribution.Tiny
                        contributionValue = 1
                        contributionIndex = 0
                    Case Item.FurnitureProperties.FurnitureMaterialContribution.Small
                        contributionValue = 2
                        contributionIndex = 1
                    Case Item.FurnitureProperties.FurnitureMaterialContribution.Moderate
                        contributionValue = 3
                        contributionIndex = 2
                    Case Item.FurnitureProperties.FurnitureMaterialContribution.Large
                        contributionValue = 4
                        contributionIndex = 3
                End Select

                If contributionIndex > lookForMaterialValue Then
                    lookForMaterialValue = contributionIndex
                    lookForMaterial = thisMaterial
                End If
                thisModifier += CInt(materialValue * contributionValue)
            Next
            ' Using >= means a later item with an equal score replaces an earlier one. The main
            ' material of the chosen item is what scales the difficulty below.
            If thisModifier >= bestModifier Then
                bestModifier = thisModifier
                bestTarget = itm
                preferredMaterial = lookForMaterial
            End If
        Next

        'Adjust the difficulty by the preferred material
        Select Case preferredMaterial
            Case Item.FurnitureProperties.FurnitureMaterials.Fabric
                difficulty *= 0.4
            Case Item.FurnitureProperties.FurnitureMaterials.Glass
                difficulty *= 0.9
            Case Item.FurnitureProperties.FurnitureMaterials.Plastic
                difficulty *= 0.6
            Case Item.FurnitureProperties.FurnitureMaterials.Wood
                difficulty *= 0.4
            Case Item.FurnitureProperties.FurnitureMaterials.Metal
                difficulty *= 0.2
        End Select

        ' The value is bounded by Clamp using 100 and 15 as limits before it is stored and rolled
        ' against.
        difficulty = HelperFunctions.Clamp(difficulty, 100, 15)
        ' Removing first lets a repeat call replace the stored value, since Add on an existing key
        ' would fail.
        t.CustomValues.Remove("demoDifficulty")
        t.CustomValues.Add("demoDifficulty", difficulty)

        If RND.Next(1, 100) <= difficulty Then
            Return bestTarget
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The furniture is destroyed before its properties are read, and the conversion runs on its
    ''' FurnitureProperties. Barricades and scrap from the conversion are then each cut down by
    ''' survivor effectiveness and returned together.
    ''' </summary>
    Public Shared Function FurnitureToBarricadesAndScrapForTask(ByVal furniture As Item, ByVal t As TaskManager.Task) As ItemCollection
        furniture.Destroy()
        Dim resultItems As New ItemCollection
        Dim fp As Item.FurnitureProperties = furniture.GetProperty(Of Item.FurnitureProperties)()
        Dim results As ItemCollection = fp.ToBarricadesAndScrap()

        'extract results as stuff
        Dim rBarricades As ItemCollection = results.GetItemsOfType(Item.GameItemTypes.Barricade)
        Dim rScrap As ItemCollection = results.GetItemsOfType(Item.GameItemTypes.Scrap)

        'Resolve # barricades
        Dim effectiveness As Single = t.AssignedSurvivors.GetAllSurvivorsEffectivenessForTask(t)
        ' With effectiveness below 1, the lower bound shrinks. For example, 4 barricades at
        ' effectiveness 0.5 give 2, and the count is drawn by RND.Next with 2 and 4 as bounds. At
        ' effectiveness 1 or more the lower bound equals the full count. Items are taken from the
        ' front of the list.
        Dim maxBarricades As Int32 = CInt(Math.Min(rBarricades.Count, rBarricades.Count * effectiveness))
        Dim numBarricades As Int32 = RND.Next(maxBarricades, rBarricades.Count)
        For n As Int32 = 0 To numBarricades - 1
            resultItems.Add(rBarricades(n))
        Next

        'Resolve # scrap
        Dim maxScrap As Int32 = CInt(Math.Min(rScrap.Count, rScrap.Count * effectiveness))
        Dim numScrap As Int32 = RND.Next(maxScrap, rScrap.Count)
        For n As Int32 = 0 To numScrap - 1
            resultItems.Add(rScrap(n))
        Next

        Return resultItems
    End Function

    ''' <summary>
    ''' Matches the name "bare hands" in any letter case.
    ''' </summary>
    Public Shared Function IsFists(ByVal item As Item) As Boolean
        If item.Name.ToLower = "bare hands" Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Chooses the highest-rated visible, equippable weapon whose ammunition type can be supplied.
    ''' Ammunition counts as available when it is obvious in the room, or anywhere obvious in the
    ''' location when no room is given, or carried by the survivor at any visibility.
    ''' </summary>
    Public Shared Function GetBestWeapon(ByVal itemList As ItemCollection, ByVal l As LocationManager.Location, ByVal r As LocationManager.Location.Room, ByVal s As SurvivorManager.Survivor, Optional ByVal meleeOnly As Boolean = False, Optional ByVal ignoreAmmo As Boolean = True) As Item
        Dim bestWeapon As Item = Nothing
        Dim validAmmo As New List(Of Item.WeaponProperties.AmmunitionTypes)
        Dim availAmmo As New ItemCollection
        If r Is Nothing = False Then
            availAmmo.AddRange(r.Items.GetItemsOfType(Item.GameItemTypes.Ammunition).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious))
        ElseIf r Is Nothing = True And l Is Nothing = False Then
            availAmmo.AddRange(l.GetAllItems.GetItemsOfType(Item.GameItemTypes.Ammunition).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious))
        End If
        availAmmo.AddRange(s.Items.GetItemsOfType(Item.GameItemTypes.Ammunition))
        For Each itm As Item In availAmmo
            Dim itmAmmo As Item.AmmunitionProperties = itm.GetProperty(Item.GameItemTypes.Ammunition)
            If validAmmo.Contains(itmAmmo.WeaponType) = False Then validAmmo.Add(itmAmmo.WeaponType)
        Next

        'Possibility of gun with no ammo in location
        validAmmo.Add(Item.WeaponProperties.AmmunitionTypes.None)

        For Each itm As Item In itemList
            If itm.Properties.ContainsKey(Item.GameItemTypes.Weapon) = True AndAlso itm.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious AndAlso itm.CannotBeEquipped = False Then
                Dim iH As Item.WeaponProperties = itm.GetProperty(Item.GameItemTypes.Weapon)
                ' With meleeOnly set, only melee weapons pass. Without it, every weapon passes.
                If (iH.IsMelee And meleeOnly) = True Or meleeOnly = False Then
                    ' The rating is the sum of the three damage values plus twice the sum of the
                    ' three accuracy values. For example, damage 5, 4, 2 and accuracy 3, 2, 1 give
                    ' 11 + 12 = 23.
                    Dim itmRating As Int32 = iH.DamageClose + iH.DamageNear + iH.DamageFar
                    itmRating += ((iH.AccuracyClose + iH.AccuracyNear + iH.AccuracyFar) * 2)

                    If validAmmo.Contains(iH.AmmunitionType) = True Then
                        If bestWeapon Is Nothing Then
                            bestWeapon = itm
                        Else
                            Dim bestAmmoRating As Int32 = bestWeapon.GetProperty(Of Item.WeaponProperties)().DamageClose + bestWeapon.GetProperty(Of Item.WeaponProperties)().DamageNear + bestWeapon.GetProperty(Of Item.WeaponProperties)().DamageFar
                            bestAmmoRating += ((bestWeapon.GetProperty(Of Item.WeaponProperties)().AccuracyClose + bestWeapon.GetProperty(Of Item.WeaponProperties)().AccuracyNear + bestWeapon.GetProperty(Of Item.WeaponProperties)().AccuracyFar) * 2)

                            ' Strictly greater is required, so of equally rated weapons the first
                            ' in the list is kept.
                            If itmRating > bestAmmoRating Then
                                bestWeapon = itm
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return bestWeapon
    End Function
    ''' <summary>
    ''' Among obvious items with ammunition properties of the requested type, keeps the one with the
    ''' highest CInt(damage bonus × 0.5 + accuracy bonus). For example, damage 6 and accuracy 2
    ''' score 5. Ties keep the earlier item, and no match returns Nothing.
    ''' </summary>
    Public Shared Function GetBestAmmoOfType(ByVal itemList As ItemCollection, ByVal ammoType As Item.WeaponProperties.AmmunitionTypes) As Item
        Dim bestAmmo As Item = Nothing
        For Each itm As Item In itemList
            If itm.Properties.ContainsKey(Item.GameItemTypes.Ammunition) = True And itm.CurrentVisibility = Item.ItemDistributionRule.GameItemVisibility.Obvious Then
                Dim iH As Item.AmmunitionProperties = itm.GetProperty(Item.GameItemTypes.Ammunition)
                If iH.WeaponType = ammoType Then
                    If bestAmmo Is Nothing Then
                        bestAmmo = itm
                    Else
                        Dim itmComb1 As Int32 = CInt((bestAmmo.GetProperty(Of Item.AmmunitionProperties)().DamageBonus * 0.5) + bestAmmo.GetProperty(Of Item.AmmunitionProperties)().AccuracyBonus)
                        Dim itmComb2 As Int32 = CInt((iH.DamageBonus * 0.5) + iH.AccuracyBonus)

                        If itmComb2 > itmComb1 Then
                            bestAmmo = itm
                        End If
                    End If
                End If
            End If
        Next
        Return bestAmmo
    End Function
End Class
