' Holds item helpers for the inventory, task and tooltip screens. Several routines read one named
' integer property from an item's ItemProperty objects by reflection, handling both Int32 and
' VariableInteger, and then remove or rank items by that value. Other routines map property
' classes back to GameItemTypes and read display names from ItemPropertyRealName attributes. The
' tooltip builder turns property values into caret "star" strings, using the shared
' MaximumItemPropertyRating limits, CustomMedicineEffectiveness and
' InterfaceManager.GameViewState. Junking breaks a location's marked items into salvage, raising
' OnPreItemJunking per item, and writes the result to the diary.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Reflection
Imports Tortevik.GameManager.Collections

#If CONFIG = "Development" Then
Imports Tortevik.DevelopmentOptions
#End If

Partial Public Class ItemManager


    <System.ComponentModel.DefaultProperty("Value")>
    Partial Public Class VariableInteger

        ''' <summary>
        ''' Read-only view of the wrapped number; the DefaultProperty attribute on the class names
        ''' this member.
        ''' </summary>
        Public ReadOnly Property Value As Integer
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' Lets a plain Integer stand wherever a VariableInteger is expected, by wrapping it in a
        ''' new instance.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal i As Integer) As VariableInteger
            Return New VariableInteger(i)
        End Operator

        ''' <summary>
        ''' The reflection loops below depend on this conversion when they assign a VariableInteger
        ''' to an Integer; a Nothing instance raises NullReferenceException here.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal vi As VariableInteger) As Integer
            Return vi.Value
        End Operator
    End Class

    ''' <summary>
    ''' Despite the name, no best value is picked: every item of itemType, outside excludedItems,
    ''' whose named property reads above zero is passed to RemoveTaskItem. Properties of any type
    ''' other than Int32 or VariableInteger read as 0 and are left alone.
    ''' </summary>
    Shared Sub RemoveItemsFromSurvivorWithBestPropertyValue(ByVal s As SurvivorManager.Survivor, ByVal itemType As Item.GameItemTypes, ByVal propertyName As String, Optional ByVal excludedItems As ItemCollection = Nothing)
        ' An empty collection stands in for a missing argument, so the RemoveCollection call below
        ' never gets Nothing.
        If excludedItems Is Nothing Then excludedItems = New ItemCollection
        Dim itemList As ItemCollection = s.Items.GetItemsOfType(itemType, False)
        ' Exclusions are dropped only from this working list; the survivor's own collection is
        ' changed solely by RemoveTaskItem below.
        itemList.RemoveCollection(excludedItems.ToList)
        For Each i As Item In itemList
            Dim p As Item.ItemProperty
            p = i.GetProperty(itemType)
            If p Is Nothing = False Then
                Dim prop As PropertyInfo
                ' A property class without a member of this name yields Nothing, and the item is
                ' skipped.
                prop = p.GetType.GetProperty(propertyName)
                If prop Is Nothing = False Then
                    Dim value As Integer = 0
                    ' Matching on the type name lets one routine read both wrapped and raw
                    ' integers; any other property type keeps value at 0.
                    Select Case prop.PropertyType.Name
                        Case "VariableInteger"
                            Dim vi As VariableInteger
                            vi = DirectCast(prop.GetValue(p, Nothing), VariableInteger)
                            value = vi
                        Case "Int32"
                            value = CInt(prop.GetValue(p, Nothing))
                    End Select
                    If value > 0 Then
                        s.Items.RemoveTaskItem(i)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the item with the largest positive value of the named property, or Nothing if none
    ''' qualifies. The caller's itemList is changed in place: the survivor's items are appended and
    ''' the exclusions are removed. On a tie the earlier item stays. For example, values 3, 7, 7
    ''' return the first 7.
    ''' </summary>
    Shared Function GetItemForSurvivorWithBestPropertyValue(ByVal itemList As ItemCollection, ByVal s As SurvivorManager.Survivor, ByVal itemType As Item.GameItemTypes, ByVal propertyName As String, Optional ByVal excludedItems As ItemCollection = Nothing) As Item
        Dim curBestItem As Item = Nothing
        ' Starting at -1 together with the nonzero test below means only positive values can ever
        ' win, so a negative reading is never chosen.
        Dim curBestValue As Integer = -1

        ' The survivor's items are appended to the caller's collection, not to a copy, so the
        ' caller sees them afterwards.
        If s Is Nothing = False Then itemList.AddRange(s.Items)
        If excludedItems Is Nothing = False Then
            itemList.RemoveCollection(excludedItems.ToList)
        End If

        For Each i As Item In itemList

            Dim p As Item.ItemProperty
            p = i.GetProperty(itemType)

            If p Is Nothing = False Then
                Dim prop As PropertyInfo
                prop = p.GetType.GetProperty(propertyName)

                If prop Is Nothing = False Then

                    Dim value As Integer = 0

                    Select Case prop.PropertyType.Name
                        Case "VariableInteger"
                            Dim vi As VariableInteger
                            vi = DirectCast(prop.GetValue(p, Nothing), VariableInteger)
                            value = vi
                        Case "Int32"
                            value = CInt(prop.GetValue(p, Nothing))
                    End Select

                    'If the item's value is greater than the current "best," then this item is best!
                    If value <> 0 Then
                        ' A strict greater-than keeps the first item found when values are equal.
                        If value > curBestValue Then
                            curBestItem = i
                            curBestValue = value
                        End If
                    End If

                End If
            End If
        Next

        Return curBestItem

    End Function

    ''' <summary>
    ''' Derives the item type from the class name by stripping "Properties", e.g. "FoodProperties"
    ''' becomes "Food", and parses it as a GameItemTypes name. If the parse fails, the TypeOf checks
    ''' also match subclasses of the listed property classes. Anything else throws.
    ''' </summary>
    Private Shared Function ItemPropertyToGameItemType(ByVal prop As Item.ItemProperty) As ItemManager.Item.GameItemTypes
        ' Replace removes every occurrence of "Properties" in the name, not only a trailing one.
        Dim s As String = prop.GetType.Name.Replace("Properties", "")
        Try
            Dim i As Item.GameItemTypes = CType([Enum].Parse(GetType(Item.GameItemTypes), s), Item.GameItemTypes)
            Return i
        Catch
            Select Case True
                Case TypeOf prop Is Item.WeaponProperties
                    Return Item.GameItemTypes.Weapon
                Case TypeOf prop Is Item.BarricadeProperties
                    Return Item.GameItemTypes.Barricade
                Case TypeOf prop Is Item.ToolProperties
                    Return Item.GameItemTypes.Tool
                Case TypeOf prop Is Item.ScrapProperties
                    Return Item.GameItemTypes.Scrap
                Case TypeOf prop Is Item.FurnitureProperties
                    Return Item.GameItemTypes.Furniture
                Case TypeOf prop Is Item.AmmunitionProperties
                    Return Item.GameItemTypes.Ammunition
                Case TypeOf prop Is Item.MedicineProperties
                    Return Item.GameItemTypes.Medicine
                Case TypeOf prop Is Item.FoodProperties
                    Return Item.GameItemTypes.Food
                Case Else
                    Throw New Exception("Property type was not found!")
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Same derivation as above, but from a Type. The fallback compares with Is, so it matches only
    ''' the exact listed classes, not subclasses.
    ''' </summary>
    Private Shared Function ItemPropertyTypeToGameItemType(ByVal t As Type) As ItemManager.Item.GameItemTypes
        Dim s As String = t.Name.Replace("Properties", "")
        Try
            Dim i As Item.GameItemTypes = CType([Enum].Parse(GetType(Item.GameItemTypes), s), Item.GameItemTypes)
            Return i
        Catch
            Select Case True
                Case t Is GetType(Item.WeaponProperties)
                    Return Item.GameItemTypes.Weapon
                Case t Is GetType(Item.BarricadeProperties)
                    Return Item.GameItemTypes.Barricade
                Case t Is GetType(Item.ToolProperties)
                    Return Item.GameItemTypes.Tool
                Case t Is GetType(Item.ScrapProperties)
                    Return Item.GameItemTypes.Scrap
                Case t Is GetType(Item.FurnitureProperties)
                    Return Item.GameItemTypes.Furniture
                Case t Is GetType(Item.AmmunitionProperties)
                    Return Item.GameItemTypes.Ammunition
                Case t Is GetType(Item.MedicineProperties)
                    Return Item.GameItemTypes.Medicine
                Case t Is GetType(Item.FoodProperties)
                    Return Item.GameItemTypes.Food
                Case Else
                    Throw New Exception("Property type was not found!")
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Returns its argument unchanged. Unlike its neighbours it is an instance member.
    ''' </summary>
    Public Function GetFriendlyPropertyName(ByVal prop As String) As String
        Return prop
    End Function

    ''' <summary>
    ''' Narrows a location's items to Furniture-type items with Obvious visibility, then
    ''' RemoveNonFurniture prunes that result further before it is returned.
    ''' </summary>
    Shared Function GetValidBarricadeFurnitureFromLocation(ByVal l As LocationManager.Location) As ItemCollection
        Dim ic As ItemCollection = l.GetAllItems.GetItemsOfType(Item.GameItemTypes.Furniture, False).GetItemsOfVisibility(Item.ItemDistributionRule.GameItemVisibility.Obvious)
        ic.RemoveNonFurniture()
        Return ic
    End Function

    ''' <summary>
    ''' Walks a dotted path one property at a time. For example, "A.B" reads obj.A and then .B on
    ''' that result. A segment naming no public property makes GetProperty return Nothing, and the
    ''' next call raises NullReferenceException.
    ''' </summary>
    Shared Function GetValueWithReflection(ByVal propertyName As String, ByRef obj As Object) As Object
        Dim parts() As String = propertyName.Split(CChar("."))
        Dim val As Object = Nothing
        If parts.Length > 0 Then
            Dim tempObject As Object
            tempObject = obj
            For i As Integer = 0 To parts.Length - 1
                tempObject = tempObject.GetType.GetProperty(parts(i)).GetValue(tempObject, Nothing)
            Next
            val = tempObject
        Else
            val = obj.GetType.GetProperty(propertyName).GetValue(obj, Nothing)
        End If
        Return val
    End Function

    ''' <summary>
    ''' Collects every item in itemList whose name equals gameItem's, ignoring case, and scores it
    ''' with GetItemScore. It returns them in a new collection ordered best first, or worst first
    ''' when worstFirst is set. An empty match gives an empty collection.
    ''' </summary>
    Public Shared Function GetBestOfItem(ByVal gameItem As Item, ByVal itemList As ItemCollection, Optional ByVal worstFirst As Boolean = False) As ItemCollection

        Dim scoreCollection As New ScoreCollection(Of Item)
        ' Auto-sorting is off so the collection is sorted once after all adds, not on every
        ' insertion.
        scoreCollection.AutoSortOnAdd = False

        For Each i As Item In itemList

            If i.Name.ToLower = gameItem.Name.ToLower Then
                Dim score As Single
                score = i.GetItemScore
                scoreCollection.Add(i, score)
            End If

        Next

        'In either case, sort the score collection!
        'Remember, when two items have the same score (very likely and EXPECTED!)
        'the order they're added to the list in places them ascending or descending, depending on the sort mode!
        If worstFirst Then
            scoreCollection.Sort(SortModes.Ascending)
        Else
            scoreCollection.Sort(SortModes.Descending)
        End If

        ' Builds a fresh collection, so itemList itself is neither reordered nor trimmed.
        Return New ItemCollection(scoreCollection.ToList)

    End Function

#Region "Item Name Access"

    'In a way, these should be "property-names" instead of "property-keys"
    'But I use it in certain situations as a bit of text that the player will see
    '(i.e. when a player gets confused that the item they're using is "best," etc.
    'as an item may have 0 wieldRating

    Public Shared Function FixModifiedItemName(ByVal name As String) As String
        ' The test is case-sensitive. Only the first letter of the second word is lowercased, e.g.
        ' "modified Fire Axe" becomes "modified fire Axe". A second word that is empty, from two
        ' spaces in a row, makes Substring throw.
        If name.StartsWith("modified") Then
            Dim parts() As String = name.Split(CChar(" "))
            name = ""
            For i As Integer = 0 To parts.Length - 1
                ' Word 0, normally "modified", and all words after the second are copied
                ' unchanged.
                If i = 1 Then
                    name &= parts(i).Substring(0, 1).ToLower & parts(i).Substring(1)
                Else
                    name &= parts(i)
                End If
                If i < parts.Length - 1 Then
                    name &= " "
                End If
            Next
        End If
        Return name
    End Function

    ''' <summary>
    ''' Fills dict, created if Nothing, mapping each display name to a comma-joined list of
    ''' "ClassName.PropertyName" keys. Only integer properties that read above zero and carry a
    ''' real-name attribute are included. For example, two classes whose positive properties share
    ''' one display name give a single entry like "ToolProperties.X,WeaponProperties.Y".
    ''' </summary>
    Public Shared Sub GetRealNamesForAllItemPropertyValues(ByVal gameItem As Item, ByRef dict As Dictionary(Of String, String))

        If dict Is Nothing Then
            dict = New Dictionary(Of String, String)
        End If

        For Each ip As Item.ItemProperty In gameItem.Properties.Values

            Dim t As Type = ip.GetType
            'Loop through the properties BOTH Item.WeaponProperties and this item's can find
            For Each p As PropertyInfo In t.GetProperties
                ' The outer Select admits only the two integer-like types; the inner one reads the
                ' value according to which of them it is.
                Select Case p.PropertyType.Name
                    Case "Int32", "VariableInteger"
                        Dim value As Integer = 0
                        Select Case p.PropertyType.Name
                            Case "VariableInteger"
                                Dim vi As VariableInteger
                                vi = DirectCast(p.GetValue(ip, Nothing), VariableInteger)
                                value = vi
                            Case "Int32"
                                value = CInt(p.GetValue(ip, Nothing))
                        End Select
                        If value > 0 Then

                            Dim realName As String = GetRealNameForProperty(p)
                            ' "<null>" is the marker GetRealNameForProperty returns when no
                            ' attribute is present or the lookup failed.
                            If realName <> "<null>" Then
                                Dim pstring As String = t.Name & "." & p.Name

                                'Add this to the dictionary
                                If dict.ContainsKey(realName) Then
                                    ' This is a substring check on the joined string, so a key
                                    ' already present anywhere in the list is not appended again.
                                    If dict(realName).Contains(pstring) = False Then
                                        dict(realName) &= "," & pstring
                                    End If
                                Else
                                    dict.Add(realName, pstring)
                                End If
                            End If

                        End If

                End Select
            Next

        Next

    End Sub

    ''' <summary>
    ''' Reads the first ItemPropertyRealName attribute declared on the property, without looking at
    ''' inherited ones because of False. Both a missing attribute and any exception give the
    ''' "&lt;null&gt;" marker.
    ''' </summary>
    Public Shared Function GetRealNameForProperty(ByVal p As PropertyInfo) As String
        Try
            Dim attribs() As System.Attribute = CType(p.GetCustomAttributes(GetType(Core.ItemPropertyRealName), False), System.Attribute())
            If attribs.Length > 0 Then
                Dim propertyName As Core.ItemPropertyRealName = CType(attribs(0), Core.ItemPropertyRealName)
                Return propertyName.GetRealName
            Else
                Return "<null>"
            End If
        Catch
            Return "<null>"
        End Try
    End Function

    ''' <summary>
    ''' Looks up propertyName on T first. A missing property leaves p as Nothing, and the resulting
    ''' exception is caught and reported as "&lt;null&gt;".
    ''' </summary>
    Public Shared Function GetRealNameForProperty(Of T)(ByVal propertyName As String) As String
        Try
            Dim ownerType As Type = GetType(T)
            Dim p As PropertyInfo = ownerType.GetProperty(propertyName)
            Dim attribs() As System.Attribute = CType(p.GetCustomAttributes(GetType(Core.ItemPropertyRealName), False), System.Attribute())
            If attribs.Length > 0 Then
                Dim realNameAttribute As Core.ItemPropertyRealName = CType(attribs(0), Core.ItemPropertyRealName)
                Return realNameAttribute.GetRealName
            Else
                Return "<null>"
            End If
        Catch
            Return "<null>"
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds the tooltip in this order: holder line, weight, type-specific ratings, special-use
    ''' note, then a control hint for the current view. Only the item's PrimaryItemType selects the
    ''' section. A Tool that also has Weapon properties adds combat lines inside its own branch.
    ''' </summary>
    Public Shared Function GetToolTipTextForItem(ByVal item As Item, Optional ByVal usingSurvivor As SurvivorManager.Survivor = Nothing) As String
        Dim sr As New Text.StringBuilder

        'Show 'held by' if necessary
        If usingSurvivor Is Nothing = False Then
            ' When the holder has a task, its gerund is appended in lower case after the name.
            Dim task As TaskManager.Task = usingSurvivor.AssignedToTask

            sr.Append("Held by: ")
            If task Is Nothing = False Then
                sr.AppendLine(usingSurvivor.Name & ", " & task.Gerund.ToLower)
            Else
                sr.AppendLine(usingSurvivor.Name)
            End If

            'Separation from above
            sr.AppendLine()
        End If

        'Show the weight!
        'Generic BUT NEEDED STAT
        sr.AppendLine("Weight: " & item.ItemWeightInGameUnits)

        'The star-strings that will be used over and again below
        Dim ammoString As String

        'Use a star system to describe item properties!
        Select Case item.PrimaryItemType

            Case Item.GameItemTypes.Weapon
                ' DirectCast assumes the Weapon property exists whenever the primary type is
                ' Weapon.
                Dim ip As Item.WeaponProperties = DirectCast(item.GetProperty(Item.GameItemTypes.Weapon), Item.WeaponProperties)

                'Variables which store "star counts" based on the item's properties!
                Dim ClosePreference As Integer = CInt(Math.Max(1, (ip.AccuracyClose + ip.DamageClose) / 2 / 20))
                Dim NearVicinityPreference As Integer = CInt(Math.Max(1, (ip.AccuracyNear + ip.DamageNear) / 2 / 20))
                Dim FarPreference As Integer = CInt(Math.Max(1, (ip.AccuracyFar + ip.DamageFar) / 2 / 20))

                'Generate ammo string
                ammoString = ""
                ' Ammunition types not listed keep an empty string.
                Select Case ip.AmmunitionType
                    Case Item.WeaponProperties.AmmunitionTypes.Pistol
                        ammoString = "9mm"
                    Case Item.WeaponProperties.AmmunitionTypes.Rifle
                        ammoString = ".223R"
                    Case Item.WeaponProperties.AmmunitionTypes.Shotgun
                        ammoString = "12ga"
                    Case Item.WeaponProperties.AmmunitionTypes.Crossbow
                        ammoString = "quarrel"
                End Select

                'In the case of a weapon's wieldRating, the higher the wieldRating, the less shakey it is, thus, more stars
                Dim starQuietness As Integer = 0
                ' A loudness value not listed leaves 0, which Stars renders as an empty string.
                Select Case item.NoiseOnUse
                    Case MapManager.Loudness.None, MapManager.Loudness.VeryLow : starQuietness = 5
                    Case MapManager.Loudness.Low : starQuietness = 4
                    Case MapManager.Loudness.Medium : starQuietness = 3
                    Case MapManager.Loudness.High : starQuietness = 2
                    Case MapManager.Loudness.VeryHigh : starQuietness = 1
                End Select

                Dim starWieldRating As Integer = 0
                ' Only three ratings map to stars (5, 3 and 1), so the scale has gaps at 4 and 2.
                Select Case ip.WieldRating
                    Case Item.WeaponProperties.WieldRatings.Easy : starWieldRating = 5
                    Case Item.WeaponProperties.WieldRatings.Moderate : starWieldRating = 3
                    Case Item.WeaponProperties.WieldRatings.Hard : starWieldRating = 1
                End Select

                If ip.IsMelee = False Then
                    ' Target count is shown only for ranged weapons: 0–1 is Single, 2–3 is
                    ' Multiple, anything higher is Many.
                    Select Case ip.MaxTargets
                        Case 0, 1
                            sr.AppendLine("Targets: Single")
                        Case 2, 3
                            sr.AppendLine("Targets: Multiple")
                        Case Else
                            sr.AppendLine("Targets: Many")
                    End Select
                End If

                sr.AppendLine("Close combat: " & Stars(ClosePreference))
                sr.AppendLine("Assault: " & Stars(NearVicinityPreference))
                If ip.IsMelee = False Then
                    sr.AppendLine("Sniping: " & Stars(FarPreference))
                End If
                sr.AppendLine("Ease: " & Stars(starWieldRating))
                sr.AppendLine("Quietness: " & Stars(starQuietness))
                ' Grenade-type weapons and melee weapons show no ammo line.
                If ip.IsMelee = False AndAlso ip.GrenadeDamageType = Item.WeaponProperties.GrenadeDamageTypes.None Then
                    sr.AppendLine("Ammo: " & ammoString)
                End If


            ' Ammunition adds nothing past the weight line.
            Case Item.GameItemTypes.Ammunition

            Case Item.GameItemTypes.Tool
                ' DirectCast assumes the Tool property exists whenever the primary type is Tool.
                Dim ip As Item.ToolProperties = DirectCast(item.GetProperty(Item.GameItemTypes.Tool), Item.ToolProperties)

                'In the case of item-propert values, the higher the value, the more stars
                'USE THE SAME STAR LIMITS AS BELOW WITH THE WEAPON PROPERTIES!
                Dim starQuietness As Integer = 0
                Select Case item.NoiseOnUse
                    Case MapManager.Loudness.None, MapManager.Loudness.VeryLow : starQuietness = 5
                    Case MapManager.Loudness.Low : starQuietness = 4
                    Case MapManager.Loudness.Medium : starQuietness = 3
                    Case MapManager.Loudness.High : starQuietness = 2
                    Case MapManager.Loudness.VeryHigh : starQuietness = 1
                End Select

                'LIMIT = 5
                Dim starBarricade As Integer = GetStarRatingForProperty(CInt(ip.BarricadingBonus), "BarricadingBonus")
                'LIMIT = 5
                Dim starSpot As Integer = GetStarRatingForProperty(CInt(ip.SpotBonus), "SpotBonus")
                'LIMIT = 5
                Dim starSearch As Integer = GetStarRatingForProperty(CInt(ip.SearchBonus), "SearchBonus")
                'LIMIT = 5
                Dim starDemolition As Integer = GetStarRatingForProperty(CInt(ip.DemolitionBonus), "DemolitionBonus")
                'LIMIT = 5
                Dim starBuilding As Integer = GetStarRatingForProperty(CInt(ip.BuildingBonus), "BuildingBonus")
                'LIMIT = 5
                Dim starCooking As Integer = GetStarRatingForProperty(CInt(ip.CookingBonus), "CookingBonus")
                'LIMIT = 5
                Dim starCleaning As Integer = GetStarRatingForProperty(CInt(ip.CleaningBonus), "CleaningBonus")
                'LIMIT = customizable (technically none)
                Dim starCapacity As Integer = CInt(ip.CarryingCapacityBonus)
                'LIMIT = 5
                Dim starExercise As Integer = GetStarRatingForProperty(CInt(ip.ExerciseBonus), "ExerciseBonus")
                'LIMIT = (no wieldRating)
                Dim starMusic As Integer = GetStarRatingForProperty(CInt(ip.MusicBonus), "MusicBonus")
                'LIMIT = (no wieldRating)
                Dim starShower As Integer = GetStarRatingForProperty(CInt(ip.ShowerBonus), "ShowerBonus")
                'LIMIT = 5
                Dim starNightVision As Integer = GetStarRatingForProperty(CInt(ip.NightVisionBonus), "NightVisionBonus")
                'LIMIT = 5
                Dim starConcealment As Integer = GetStarRatingForProperty(CInt(ip.ConcealmentBonus), "ConcealmentBonus")
                'LIMIT = 5
                Dim starMeleeProtection As Integer = GetStarRatingForProperty(CInt(ip.MeleeProtectionBonus), "MeleeProtectionBonus")
                'LIMIT = 5
                Dim starRangedProtection As Integer = GetStarRatingForProperty(CInt(ip.RangedProtectionBonus), "RangedProtectionBonus")
                'LIMIT = 5
                Dim starCondition As Integer = GetStarRatingForProperty(CInt(ip.ConditionBonus), "ConditionBonus")

                'Show things which would be heard.
                If starBarricade > 0 Then sr.AppendLine("Barricading: " & Stars(starBarricade))
                ' Each rating appears only when positive, so a tool lists just the jobs it helps
                ' with.
                If starSpot > 0 Then sr.AppendLine("Spotting: " & Stars(starSpot))
                If starSearch > 0 Then sr.AppendLine("Searching: " & Stars(starSearch))
                If starDemolition > 0 Then sr.AppendLine("Demolition: " & Stars(starDemolition))
                If starBuilding > 0 Then sr.AppendLine("Engineering: " & Stars(starBuilding))
                If starCooking > 0 Then sr.AppendLine("Cooking: " & Stars(starCooking))
                If starCleaning > 0 Then sr.AppendLine("Cleaning: " & Stars(starCleaning))
                ' Capacity prints as a number, not stars, because it has no upper limit.
                If starCapacity > 0 Then sr.AppendLine("Capacity: " & starCapacity.ToString)
                If starExercise > 0 Then sr.AppendLine("Exercising: " & Stars(starExercise))
                If starMusic > 0 Then sr.AppendLine("Performing: " & Stars(starMusic))
                If starShower > 0 Then sr.AppendLine("Showering: " & Stars(starShower))
                If starNightVision > 0 Then sr.AppendLine("Night vision: " & Stars(starNightVision))
                If starConcealment > 0 Then sr.AppendLine("Concealment: " & Stars(starConcealment))
                If starMeleeProtection > 0 Then sr.AppendLine("Defense (melee): " & Stars(starMeleeProtection))
                If starRangedProtection > 0 Then sr.AppendLine("Defense (ranged): " & Stars(starRangedProtection))
                If starCondition > 0 Then sr.AppendLine("Condition: " & Stars(starCondition))

                'Show "Quietness" if it's relevant
                If starBuilding > 0 Or starDemolition > 0 Or starBarricade > 0 Or item.Properties.ContainsKey(Item.GameItemTypes.Weapon) = True Then
                    sr.AppendLine("Quietness: " & Stars(starQuietness))
                End If

                'Show usefullness in a fight if it's relevant
                If item.Properties.ContainsKey(Item.GameItemTypes.Weapon) Then
                    ' A tool that can also be swung gets the same close and assault star formula
                    ' as weapons, but no sniping line.
                    Dim ip2 As Item.WeaponProperties = DirectCast(item.GetProperty(Item.GameItemTypes.Weapon), Item.WeaponProperties)
                    'Variables which store "star counts" based on the item's properties!
                    Dim ClosePreference As Integer = CInt(Math.Max(1, (ip2.AccuracyClose + ip2.DamageClose) / 2 / 20))
                    Dim NearVicinityPreference As Integer = CInt(Math.Max(1, (ip2.AccuracyNear + ip2.DamageNear) / 2 / 20))
                    sr.AppendLine("Close combat: " & Stars(ClosePreference))
                    sr.AppendLine("Assault: " & Stars(NearVicinityPreference))
                End If

            Case Item.GameItemTypes.Medicine

                Dim ip As Item.MedicineProperties = DirectCast(item.GetProperty(Item.GameItemTypes.Medicine), Item.MedicineProperties)

                'Show treatment message
                Dim injuryArray As New List(Of String)
                ' Fever is placed first, so it takes the capitalised position in the list.
                If ip.SuppressZombieInfectionDuration > 0 Then
                    injuryArray.Add("Fever")
                End If
                injuryArray.AddRange(ip.TreatsInjuries)

                Dim strInjuries As String = ""
                If injuryArray.Count > 0 Then
                    For i As Integer = 0 To injuryArray.Count - 1
                        Dim nextItem As String = injuryArray(i)
                        ' The first entry gets a capital initial and later ones are lowercased.
                        ' For example, ["Fever","Cut","Burn"] becomes "Fever, cut and burn": index
                        ' 1 equals Count-2 and gets " and ", and index 0 gets ", ".
                        If i > 0 Then nextItem = nextItem.ToLower Else nextItem = nextItem.Substring(0, 1).ToUpper & nextItem.Substring(1)

                        strInjuries &= nextItem
                        If i = injuryArray.Count - 2 Then
                            strInjuries &= " and "
                        ElseIf i <> injuryArray.Count - 1 Then
                            strInjuries &= ", "
                        End If
                    Next
                End If

                'Show medication effectiveness/potency
                Dim starEffectiveness As Integer = 0
                Dim strEffectiveness As String = "Effectiveness: "
                ' The branches are exclusive, and infection suppression overrides the others.
                ' Built-in medicines scale stars down as ReducesInjuryDuration grows, clamped
                ' between 1 and 5; a value of 0.4, for example, gives 5 - 2 = 3.
                If injuryArray.Count > 0 AndAlso ip.SuppressZombieInfectionDuration <= 0 Then
                    If item.IsBuiltIn Then
                        starEffectiveness = CInt(HelperFunctions.Clamp((5 - (ip.ReducesInjuryDuration * 5)), 5, 1))
                    Else
                        ' Custom medicines rate only exact multiples 1 to 5 of
                        ' CustomMedicineEffectiveness. Any other value leaves 0 stars.
                        Select Case ip.ReducesInjuryDuration
                            Case CustomMedicineEffectiveness
                                starEffectiveness = 5
                            Case CustomMedicineEffectiveness * 2
                                starEffectiveness = 4
                            Case CustomMedicineEffectiveness * 3
                                starEffectiveness = 3
                            Case CustomMedicineEffectiveness * 4
                                starEffectiveness = 2
                            Case CustomMedicineEffectiveness * 5
                                starEffectiveness = 1
                        End Select
                    End If
                ElseIf ip.SuppressPainDuration > 0 AndAlso ip.SuppressZombieInfectionDuration <= 0 Then
                    ' Painkillers use the same scale on SuppressPainMagnitude: 0.2 gives 5 - 1 = 4
                    ' stars.
                    starEffectiveness = CInt(HelperFunctions.Clamp((5 - (ip.SuppressPainMagnitude * 5)), 5, 1))
                ElseIf ip.SuppressZombieInfectionDuration > 0 Then
                    ' Infection suppressants get a fixed 3 stars, or 5 if they also boost
                    ' immunity.
                    starEffectiveness = 3
                    If ip.BoostsZombieInfectionImmunity Then
                        starEffectiveness = 5
                    End If
                End If

                If strInjuries.Length > 0 Then
                    sr.AppendLine("Treats: " & strInjuries & ".")
                End If
                ' The effectiveness line is always written, even when no branch set stars and the
                ' star string is empty.
                sr.AppendLine(strEffectiveness & Stars(starEffectiveness))

            Case Item.GameItemTypes.Food

                Dim ip As Item.FoodProperties = DirectCast(item.GetProperty(Item.GameItemTypes.Food), Item.FoodProperties)

                'LIMIT = 5
                Dim starNourishment As Integer = GetStarRatingForProperty(CInt(ip.NourishmentBonus), "NourishmentBonus")
                ' Nourishment is always shown, even at zero stars.
                sr.AppendLine("Nourishment: " & Stars(starNourishment))


            Case Item.GameItemTypes.Scrap

            Case Else
                ' Types without a dedicated branch list each raw property value as a "name value"
                ' line.
                Dim values As ValueList(Of String, Integer) = item.GetProperty(item.PrimaryItemType).GetAllPropertyValues

                For Each value As String In values.Keys
                    sr.Append(value & " " & values(value).ToString & Environment.NewLine)
                Next

        End Select

        'Add the item's special use notes if it's not missing
        If item.SpecialUse Is Nothing = False AndAlso item.SpecialUse.Length > 0 Then
            ' The special-use text goes after the ratings and before the control hint.
            sr.AppendLine(item.SpecialUse)
        End If

        ' The click hint depends on the screen. Other view states get no hint.
        If InterfaceManager.GameViewState = InterfaceManager.GameViewStates.Equip Then
            sr.AppendLine()
            sr.Append("LMB: move one item. RMB: move 10. Ctrl+LMB: mark as odds and ends.")
        ElseIf InterfaceManager.GameViewState = InterfaceManager.GameViewStates.TownMap Then
            sr.AppendLine()
            sr.Append("LMB: trash an item. RMB: trash 10. Ctrl+LMB: mark as odds and ends.")
        End If

        ' Trim drops the trailing newline left by the last AppendLine.
        Return sr.ToString.Trim

    End Function

    ''' <summary>
    ''' Scales a value to 0–5 against its limit in MaximumItemPropertyRating; keys absent from the
    ''' table rate 0, so they stay hidden in the tool list. For example, with a limit of 20, a value
    ''' of 2 gives 0.5, CInt rounds that to 0, and it is raised to 1 so any positive bonus shows. A
    ''' value of 30 gives 7.5, which rounds to 8.
    ''' </summary>
    Private Shared Function GetStarRatingForProperty(ByVal value As Integer, ByVal prop As String) As Integer
        If MaximumItemPropertyRating.ContainsKey(prop) Then
            Dim max As Integer = CInt(MaximumItemPropertyRating(prop))
            ' Integer division with "/" in Visual Basic yields a Double, so the fraction survives
            ' until CInt rounds it half to even.
            Dim starValue As Integer = CInt(value / max * 5)
            If starValue = 0 And value > 0 Then
                starValue = 1
            End If
            Return starValue
        End If
        Return 0
    End Function

    Private Shared Function Stars(ByVal count As Integer) As String
        ' Draws one caret per star, clamped to at most five, and appends "+" past five. For
        ' example, 8 becomes "^^^^^+", and 0 becomes an empty string.
        Dim s As String = New String("^"c, HelperFunctions.Clamp(count, 5, 0))
        If count > 5 Then s &= "+"
        Return s
    End Function

    ''' <summary>
    ''' Breaks down every junk-marked item at the location. Each item is first offered to
    ''' OnPreItemJunking handlers, which can veto by setting the ByRef flag. A vetoed item is
    ''' unmarked and left out of the report. Salvage from the others is placed at the location and
    ''' summarised in a diary entry.
    ''' </summary>
    Shared Sub JunkLocationItems(ByVal l As LocationManager.Location)
        Dim itemList As ItemCollection = l.GetAllItems.GetJunkItems
        Dim newItems As New ItemCollection
        If itemList.Count > 0 Then
            ' ToList gives a separate list to loop over, so removing vetoed items from itemList
            ' inside the loop does not disturb the iteration.
            For Each i As Item In itemList.ToList

                Dim flag As Boolean = False
                ' Handlers receive flag by reference; True cancels junking of this item.
                RaiseEvent OnPreItemJunking(i, flag)

                If flag = False Then
                    Dim newJunk As ItemCollection
                    ' Junk returns the salvage, which goes straight back into the location and
                    ' into the running total for the diary text.
                    newJunk = i.Junk
                    For Each ni As Item In newJunk
                        l.AddItem(ni)
                    Next
                    newItems.AddRange(newJunk)
                Else
                    i.MarkForJunk = False
                    itemList.Remove(i)
                End If

            Next

            ' Nothing is written when every item was vetoed.
            If itemList.Count > 0 Then

                Dim junked As String
                Dim wasWere As String = " were "
                ' The verb agrees with the number of entries, not with grouped quantities, so one
                ' entry gets "was".
                If itemList.Count = 1 Then wasWere = " was "

                junked = itemList.ToGroupedString
                ' Capitalises the first character so the grouped list can open the sentence.
                junked = junked.Substring(0, 1).ToUpper & junked.Substring(1, junked.Length - 1)

                ' The message is chosen by whether any salvage came out at all.
                If newItems.Count = 0 Then
                    DiaryManager.AddEntry(l, junked & wasWere & "broken down, however, nothing of use was salvaged.")
                Else
                    DiaryManager.AddEntry(l, junked & wasWere & "broken down into " & newItems.ToGroupedString & ".")
                End If
            End If

        End If
    End Sub

End Class
