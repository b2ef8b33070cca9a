' Sorts, filters and summarises the items of an ItemCollection, which are held in _internalList.
' Filters build a new ItemCollection holding the same Item objects. Removal methods edit the list
' in place and then ask the owning location to refresh its item cache. Sorting picks one of three
' comparers. ToGroupedString sorts the items and counts those that share a name. It then writes
' them as an English list and can return highlight spans over each name. Scores from
' ItemFilterSorterByPropertyName also set PositiveSortedItem on each item, and ToGroupedString
' uses that flag to grey out highlights.
Imports System.Reflection
Partial Public Class ItemManager

    Partial Public Class ItemCollection
        Implements IList(Of Item)

        ''' <summary>
        ''' Compares y against x, so List.Sort puts the highest ItemValue first.
        ''' </summary>
        Private Class ItemFilterSorterByValue
            Implements IComparer(Of Item)
            Public Function Compare(ByVal x As Item, ByVal y As Item) As Integer Implements IComparer(Of Item).Compare
                Return y.ItemValue.CompareTo(x.ItemValue)
            End Function
        End Class

        ''' <summary>
        ''' Sorts by name in ascending order.
        ''' </summary>
        Private Class ItemFilterSorterByName
            Implements IComparer(Of Item)
            Public Function Compare(ByVal x As Item, ByVal y As Item) As Integer Implements IComparer(Of Item).Compare
                Return x.Name.CompareTo(y.Name)
            End Function
        End Class

        ''' <summary>
        ''' Sorts by a score built from propName, highest first. propName is either "AMMO" or a
        ''' comma-separated list of TypeKey.PropertyName entries. TypeKey with "Properties" removed
        ''' must name a GameItemTypes member.
        ''' </summary>
        Public Class ItemFilterSorterByPropertyName
            Implements IComparer(Of Item)

            ''' <summary>
            ''' Shared by every instance and filled on a lookup miss, so each type key is parsed
            ''' only once per run.
            ''' </summary>
            Private Shared ItemNamesToTypes As New Dictionary(Of String, Item.GameItemTypes)

            Private propName As String = ""
            Sub New(ByVal propertyName As String)
                propName = propertyName
            End Sub


            ''' <summary>
            ''' Compares two items based off the PropName
            ''' </summary>
            ''' <param name="x">The first item.</param>
            ''' <param name="y">The second item.</param>
            Public Function Compare(ByVal x As Item, ByVal y As Item) As Integer Implements IComparer(Of Item).Compare
                Dim a As Integer = ComputeScore(x)
                Dim b As Integer = ComputeScore(y)
                ' Compares b with a, so higher scores sort first.
                Return b.CompareTo(a)
            End Function

            ''' <summary>
            ''' Scrap scores -1. With "AMMO", ammunition scores 0 and everything else -1. Otherwise
            ''' the score is the sum of star ratings for each listed property the item has. As a
            ''' side effect, the method sets PositiveSortedItem.
            ''' </summary>
            Public Function ComputeScore(ByVal gameItem As Item)
                Dim ret As Integer = 0
                If gameItem.PrimaryItemType = ItemManager.Item.GameItemTypes.Scrap Then
                    'Scrap is never wanted when a specific property is desired.
                    ret = -1
                Else

                    If propName = "AMMO" Then
                        ret = If(gameItem.PrimaryItemType = ItemManager.Item.GameItemTypes.Ammunition, 0, -1)
                        ' In this branch a score of 0 counts as positive, unlike the strict > 0
                        ' test at the end.
                        gameItem.PositiveSortedItem = ret >= 0
                        Return ret
                    End If

                    For Each subProp As String In propName.Split(",")
                        ' Each entry must contain a dot, because splitProperty(1) is read whenever
                        ' the item has that property type.
                        Dim splitProperty As String() = subProp.Split(".")
                        Dim keyProperty As ItemManager.Item.GameItemTypes = ItemManager.Item.GameItemTypes.None
                        Try
                            ' A missing key throws, and the catch parses the name instead. A name
                            ' that is not an enum member makes Enum.Parse throw out of the catch.
                            keyProperty = ItemNamesToTypes(splitProperty(0))
                        Catch ex As Exception
                            keyProperty = CInt([Enum].Parse(GetType(Item.GameItemTypes), splitProperty(0).Replace("Properties", "")))
                            ItemNamesToTypes.Add(splitProperty(0), keyProperty)
                        End Try
                        ' Items without this property type add nothing for this entry.
                        Dim iprop As Item.ItemProperty = gameItem.GetProperty(keyProperty)
                        If iprop IsNot Nothing Then
                            Dim pInfo As PropertyInfo = iprop.[GetType]().GetProperty(splitProperty(1))
                            ret += GetStarRatingForProperty(ProcessVariableIntegerProperty(pInfo, iprop), pInfo.Name)
                        End If
                    Next
                End If
                gameItem.PositiveSortedItem = ret > 0
                Return ret
            End Function

            ''' <summary>
            ''' Reads the property through reflection. A VariableInteger is converted to Integer and
            ''' an Int32 is used as is. Any other type, or a null property or object, gives 0.
            ''' </summary>
            Private Function ProcessVariableIntegerProperty(ByVal p As PropertyInfo, ByVal o As Object)
                Dim ret As Integer = 0
                If p IsNot Nothing Then
                    If o IsNot Nothing Then
                        Select Case p.PropertyType.Name
                            Case "VariableInteger"
                                Dim variable As VariableInteger = p.GetValue(o, Nothing)
                                ret = variable
                            Case "Int32"
                                ret = p.GetValue(o, Nothing)
                        End Select
                    End If
                End If
                Return ret
            End Function
        End Class


        ''' <summary>
        ''' Selects the comparer that SortBy hands to List.Sort.
        ''' </summary>
        Public Enum ItemFilters
            Value
            Name
            PropertyValue
        End Enum

        Public ReadOnly Property SourceLocation As LocationManager.Location
            Get
                Return _sourceLocation
            End Get
        End Property

        ''' <summary>
        ''' Backing store for the IList implementation; every filter and sort works on this list.
        ''' </summary>
        Private _internalList As New List(Of Item)

        ''' <summary>
        ''' Given an ItemType (which exists on <see  href="Tortevik.ItemManager.Item.Properties" />) of <see  href="Tortevik.ItemManager.Item.GameItemTypes" />,
        ''' returns an <see  href="Tortevik.ItemManager.ItemCollection" /> which contains the items with that ItemType within <see  href="Tortevik.ItemManager.Item.Properties" />
        ''' </summary>
        ''' <param name="itemType">The <see  href="Tortevik.ItemManager.Item.GameItemTypes" /> which is the key for retrieving the desired <see  href="Tortevik.ItemManager.ItemCollection" />.</param>
        ''' <param name="primaryOnly">Sets if the <see  href="Tortevik.ItemManager.Item.GameItemTypes" /> must be the ItemManager.Item.PrimaryItemType of the item, or can it be a secondary option.</param>
        Public Function GetItemsOfType(ByVal itemType As ItemManager.Item.GameItemTypes, Optional ByVal primaryOnly As Boolean = False) As ItemCollection
            ' And binds tighter than Or, so an item is kept when it has the type and either
            ' primaryOnly is off or its primary type matches.
            Dim col As New ItemCollection
            For Each i As Item In _internalList
                If i.Properties.ContainsKey(itemType) Then
                    If primaryOnly And i.PrimaryItemType = itemType Or Not primaryOnly Then col.Add(i)
                End If
            Next
            Return col
        End Function

        Public Function GetAmmunitionOfType(ByVal ammoType As Item.WeaponProperties.AmmunitionTypes) As ItemCollection
            Dim col As New ItemCollection
            For Each i As Item In _internalList
                ' Items without ammunition properties are skipped.
                Dim prop As ItemManager.Item.AmmunitionProperties = i.GetProperty(ItemManager.Item.GameItemTypes.AMMUNITION)
                If prop IsNot Nothing Then
                    If prop.WeaponType = ammoType Then col.Add(i)
                End If
            Next
            Return col
        End Function

        ''' <summary>
        ''' Given a GameItemVisibility, returns an ItemCollection with all items of that GameItemVisibilty.
        ''' Stacking items with 0 Quantity are removed.
        ''' </summary>
        ''' <param name="visibility">The Visibility to filter by.</param>
        Public Function GetItemsOfVisibility(ByVal visibility As Item.ItemDistributionRule.GameItemVisibility) As ItemCollection
            ' Stacking items with Quantity 0 are gathered first and removed after the loop,
            ' because removing during For Each would throw.
            Dim col As New ItemCollection
            Dim remove As New List(Of Item)
            For Each i In _internalList
                If i.Stacks And i.Quantity = 0 Then
                    remove.Add(i)
                Else
                    If i.CurrentVisibility = visibility Then col.Add(i)
                End If
            Next
            For Each i In remove
                _internalList.Remove(i)
            Next
            Return col
        End Function

        ''' <summary>
        ''' Looks up propertyName by reflection on the item's property object for itemType. Only
        ''' VariableInteger or Int32 values above 0 qualify. Missing properties and other types are
        ''' left out.
        ''' </summary>
        Public Function GetItemsWithPositiveProperty(ByVal itemType As ItemManager.Item.GameItemTypes, ByVal propertyName As String) As ItemCollection
            Dim col As New ItemCollection
            For Each itm As Item In _internalList
                Dim p = itm.GetProperty(itemType)
                If p IsNot Nothing Then
                    Dim info As PropertyInfo = p.GetType().GetProperty(propertyName)
                    If info IsNot Nothing Then
                        Dim i As Integer = 0
                        Select Case info.PropertyType.Name
                            Case "VariableInteger"
                                Dim v As VariableInteger = info.GetValue(p, Nothing)
                                i = v
                            Case "Int32"
                                i = info.GetValue(p, Nothing)
                        End Select
                        If i > 0 Then col.Add(itm)
                    End If
                End If
            Next
            Return col
        End Function

        ''' <summary>
        ''' Matching ignores case and surrounding spaces, and the first match wins.
        ''' </summary>
        Public Function GetItemWithName(ByVal name As String) As Item
            For Each itm In _internalList
                If itm.Name.ToLower.Trim = name.ToLower.Trim Then Return itm
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Items not present are passed over, since List.Remove just returns False for them.
        ''' </summary>
        Public Sub RemoveCollection(ByVal array As List(Of Item))
            For Each item As ItemManager.Item In array
                _internalList.Remove(item)
            Next
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub RemoveTaskItem(ByVal taskItem As Item)
            ' A task item goes back to its original location and loses its task flag before it is
            ' dropped from this list.
            If taskItem.OriginalLocation IsNot Nothing And taskItem.IsTaskItem Then
                taskItem.IsTaskItem = False
                taskItem.OriginalLocation.AddItem(taskItem)
                taskItem.OriginalLocation = Nothing
            End If
            _internalList.Remove(taskItem)
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        Public Sub RemoveTaskItems()
            ' The loop runs over a copy, so removing from _internalList inside it does not break
            ' the enumeration.
            For Each item As ItemManager.Item In New List(Of Item)(_internalList)
                If item.OriginalLocation IsNot Nothing And item.IsTaskItem Then
                    item.IsTaskItem = False
                    item.OriginalLocation.AddItem(item)
                    item.OriginalLocation = Nothing
                    _internalList.Remove(item)
                End If
            Next
            If _ownerLocation IsNot Nothing Then _ownerLocation.RefreshItemCache()
        End Sub

        ''' <summary>
        ''' Sorts the items in the Collection by a given filter.
        ''' </summary>
        ''' <param name="filter">The filter to apply</param>
        ''' <param name="propertyFullName">If the filter is PropertyValue, the propertyFullName to filter by.</param>
        Public Sub SortBy(ByVal filter As ItemFilters, Optional ByVal propertyFullName As String = Nothing)
            Select Case filter
                Case ItemFilters.Value
                    _internalList.Sort(New ItemFilterSorterByValue())
                Case ItemFilters.Name
                    _internalList.Sort(New ItemFilterSorterByName())
                Case ItemFilters.PropertyValue
                    _internalList.Sort(New ItemFilterSorterByPropertyName(propertyFullName))
                Case Else
                    ' Any other filter value falls back to the value sort.
                    _internalList.Sort(New ItemFilterSorterByValue())
            End Select
        End Sub

        Public Function ToGroupedString() As String
            Return ToGroupedString(Nothing)
        End Function

        ''' <summary>
        ''' Converts the ItemCollection to a string that condenses the same items.
        ''' </summary>
        ''' <param name="highLights">Supply a list of highlights to be created to create text markups, will return nothing if called with nothing.</param>
        Public Function ToGroupedString(ByRef highLights As List(Of Widget.Highlight), Optional ByVal worstFirst As Boolean = False, Optional ByVal sortProperties As Dictionary(Of Item.GameItemTypes, String) = Nothing) As String
            ' With no sort properties, scrap is split off and listed first, and the rest is sorted
            ' by name. With sort properties, every item is scored by the TOOL entry, which must
            ' exist.
            If sortProperties Is Nothing Then sortProperties = New Dictionary(Of Item.GameItemTypes, String)
            Dim str As New System.Text.StringBuilder
            Dim index As Integer = 0
            Dim itemNum As New Dictionary(Of String, Integer)
            Dim itemIndex As New Dictionary(Of String, Item)

            Dim scrapItems As New ItemCollection
            Dim sortableItems As New ItemCollection
            For Each itm As Item In _internalList
                If itm.PrimaryItemType = ItemManager.Item.GameItemTypes.SCRAP And sortProperties.Count = 0 Then
                    scrapItems.Add(itm)
                Else
                    sortableItems.Add(itm)
                End If
            Next
            If sortProperties.Count > 0 Then
                If sortableItems.Count = 1 Then
                    Dim cc As New ItemCollection.ItemFilterSorterByPropertyName(sortProperties(ItemManager.Item.GameItemTypes.TOOL))
                    ' One item needs no sort, but scoring it still sets its PositiveSortedItem
                    ' flag for the highlight colours.
                    cc.ComputeScore(sortableItems(0))
                Else
                    sortableItems.SortBy(ItemFilters.PropertyValue, sortProperties(ItemManager.Item.GameItemTypes.TOOL))
                End If
            Else
                sortableItems.SortBy(ItemFilters.Name)
            End If
            ' scrapItems now holds the whole ordered list: scrap first, then the sorted items.
            scrapItems.DumbAddRange(sortableItems)

            ' Stacking items count by Quantity and others count as 1. The first item seen under
            ' each name represents the group.
            For Each i As Item In scrapItems
                Dim amount As Integer = 1
                If i.Stacks Then amount = i.Quantity
                If Not itemNum.ContainsKey(i.Name) Then
                    itemNum.Add(i.Name, amount)
                    itemIndex.Add(i.Name, i)
                Else
                    itemNum(i.Name) += amount
                End If
            Next
            index = 0
            For Each i In itemNum.Keys
                Dim lowerI As String = i
                Dim obj = itemIndex(lowerI)
                Dim int As Integer = itemNum(lowerI)
                Dim intname As String = int.ToString
                ' A count of 0 or more than 1 switches to the plural name, and the first letter is
                ' lowercased.
                If int = 0 Or int > 1 Then lowerI = obj.PluralName
                lowerI = lowerI.Substring(0, 1).ToLower + lowerI.Substring(1)
                Dim seperator As String = ", "
                ' For three names this gives "a knife, 2 ropes and an axe": ", " between names, "
                ' and " before the last one, nothing after it.
                If index = itemNum.Count - 2 Then
                    seperator = " and "
                ElseIf index = itemNum.Count - 1 Then
                    seperator = ""
                End If
                If int = 1 Then
                    ' "an" is used when the name starts with a, e, i, o or u.
                    intname = "a "
                    If lowerI.StartsWith("a") Or lowerI.StartsWith("e") Or lowerI.StartsWith("i") Or lowerI.StartsWith("o") Or lowerI.StartsWith("u") Then intname = "an "
                Else
                    intname &= " "
                End If
                ' The highlight starts after the count or article and spans only the name.
                Dim location As Integer = str.Length + intname.Length

                Dim length = lowerI.Length
                str.Append(intname & lowerI & seperator)
                If highLights IsNot Nothing Then
                    If obj.Properties.ContainsKey(ItemManager.Item.GameItemTypes.TOOL) Or obj.Properties.ContainsKey(ItemManager.Item.GameItemTypes.WEAPON) Then
                        ' For tools and weapons, the highlight points at the first item
                        ' GetBestOfItem returns for this collection. worstFirst is passed through
                        ' to it.
                        Dim bestInv As ItemCollection = ItemManager.GetBestOfItem(obj, Me, worstFirst)
                        If bestInv.Count > 0 Then obj = bestInv(0)
                    End If
                    Dim hl As New Widget.Highlight(location, length, System.Drawing.Color.Maroon, System.Drawing.Color.Red, obj, Nothing)
                    If sortProperties.Count > 0 Then
                        ' Items whose score was not positive get grey colours instead of the red
                        ' ones.
                        If Not obj.PositiveSortedItem Then
                            hl.Colour = Color.FromArgb(128, 128, 128)
                            hl.HoverColour = Color.FromArgb(172, 172, 172)
                        End If
                    End If
                    highLights.Add(hl)
                End If
                index += 1
            Next
            Return str.ToString
        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Copies the given items into a new list.
        ''' </summary>
        Public Sub New(ByVal Items As IEnumerable(Of Item))
            _internalList.AddRange(Items)
        End Sub

        ''' <summary>
        ''' Records the source location and starts with an empty list.
        ''' </summary>
        Public Sub New(ByVal sourceLocation As LocationManager.Location)
            _sourceLocation = sourceLocation
        End Sub

    End Class

    ''' <summary>
    ''' Occurs when an <see cref="Item" /> is being junked for a <see cref="Creature.Inventory" />.
    ''' </summary>
    ''' <param name="gameItem">The <see cref="Item" /> being checked.</param>
    ''' <param name="cancelJunking">Informs the system to not junk the <see cref="Creature" />'s item or to consider another item.</param>
    Public Delegate Sub OnPreItemJunkingEventHandler(ByVal gameItem As Item, ByRef cancelJunking As Boolean)
End Class
