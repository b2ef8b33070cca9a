Partial Public Class ItemManager

    Partial Public Class Item

        ''' <summary>
        ''' Adds a rule whose visibility weights keep the default of a new rule, High for every
        ''' visibility.
        ''' </summary>
        Public Sub AddNewDistributionRule(ByVal zoneType As LocationManager.Location.ZoningTypes,
                                          ByVal roomPurpose As LocationManager.Location.Room.Purposes,
                                          ByVal itemRarity As ItemManager.Item.ItemDistributionRule.Rarity,
                                          ByVal minimumAmount As Integer,
                                          ByVal maximumAmount As Integer)
            Dim high = ItemDistributionRule.GameItemVisibilityWeight.High
            AddNewDistributionRule(zoneType, roomPurpose, itemRarity, minimumAmount, maximumAmount, high, high, high)
        End Sub

    End Class

    Partial Public Class ItemCollection

        ''' <summary>
        ''' The items that are not worn on the body.
        ''' </summary>
        Public Function FilterOutProtectionGear() As ItemCollection
            Return New ItemCollection(_internalList.Where(Function(i) i.WornOnBody = ItemManager.Item.BodyLocations.None))
        End Function

        ''' <summary>
        ''' The weapons and ammunition by name, with the number of each (stacks count their
        ''' quantity).
        ''' </summary>
        Public Function GetWeaponLoadoutSummary() As Dictionary(Of String, Integer)
            Dim summary As New Dictionary(Of String, Integer)
            For Each i In _internalList
                If Not (i.Properties.ContainsKey(ItemManager.Item.GameItemTypes.Weapon) Or i.Properties.ContainsKey(ItemManager.Item.GameItemTypes.Ammunition)) Then Continue For
                If Not summary.ContainsKey(i.Name) Then summary.Add(i.Name, 0)
                summary(i.Name) += If(i.Stacks, i.Quantity, 1)
            Next
            Return summary
        End Function

    End Class

End Class
