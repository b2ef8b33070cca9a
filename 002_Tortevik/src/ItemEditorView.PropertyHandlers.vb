' Handles the item editor's change events. Each handler writes one control's value into
' CurrentEditingItem, usually into the property block fetched with GetProperty(Of T), and does
' nothing when no item is being edited or the item lacks that block. Numeric spinners are scaled
' into stored figures, several of them against cached item ratings. Combo boxes are parsed by
' their text into enum members, so their text must match member names exactly. Location rarity
' choices become override distribution rules, and the view also deletes items, rebuilds the global
' item database from checked rows on accept, and exports and imports item packs as XML files
' identified by a pack name.
Partial Public Class ItemEditorView
    Inherits UserControl

#Region "Code"

#End Region

#Region "Weapon Properties"

    ''' <summary>
    ''' The combo text is parsed straight into an AmmunitionTypes member, so it must spell a member
    ''' name exactly or Enum.Parse throws. After the type is stored, the help label is set for the
    ''' four listed types only; any other member, such as None, leaves the label showing whatever
    ''' text it had before.
    ''' </summary>
    Private Sub cb_Ammunition_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_Ammunition.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If WeaponProperties IsNot Nothing Then
                WeaponProperties.AmmunitionType = [Enum].Parse(GetType(ItemManager.Item.WeaponProperties.AmmunitionTypes), cb_Ammunition.Text)
                Select Case WeaponProperties.AmmunitionType
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Pistol
                        lbl_AmmoHelp.Text = "Pistol ammunition does not provide any advantages or disadvantages."
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Rifle
                        lbl_AmmoHelp.Text = "Rifle weapons do additional damage against the living."
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun
                        lbl_AmmoHelp.Text = "Weapons that use shotgun ammunition hit multiple targets with a single shot, making them very efficient."
                    Case ItemManager.Item.WeaponProperties.AmmunitionTypes.Crossbow
                        lbl_AmmoHelp.Text = "Crossbow bolts, or quarrels, do not provide any particular advantages."
                End Select
            End If
        End If
    End Sub

    Private Sub nup_MaxTargets_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_MaxTargets.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If WeaponProperties IsNot Nothing Then
                ' Convert.ToInt32 on the spinner's Decimal value rounds to the nearest integer,
                ' with halves going to the even neighbour, so a value of 2.5 would be stored as 2
                ' if the spinner allowed fractions.
                WeaponProperties.MaxTargets = Convert.ToInt32(nup_MaxTargets.Value)
            End If
        End If
    End Sub

    Private Sub cb_ReloadSpeed_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_ReloadSpeed.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If WeaponProperties IsNot Nothing Then
                ' Same parse rule as the ammunition box: the selected text must be a ReloadSpeeds
                ' member name.
                WeaponProperties.ReloadSpeed = [Enum].Parse(GetType(ItemManager.Item.WeaponProperties.ReloadSpeeds), cb_ReloadSpeed.Text)
            End If
        End If
    End Sub

#End Region

#Region "Tool Properties"

    ''' <summary>
    ''' The spinner works on a scale of fifths of the cached rating for this property: the stored
    ''' bonus is the rating divided by 5, times the spinner value, rounded by CInt. With a rating of
    ''' 20 and a spinner value of 3 the bonus is 20 / 5 * 3 = 12; with a rating of 7 and a value of
    ''' 2 it is 2.8, stored as 3.
    ''' </summary>
    Private Sub nup_MeleeProtection_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_MeleeProtection.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim ToolProperties As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

            If ToolProperties IsNot Nothing Then
                Dim BaseMelee As Integer = ItemManager.GetCachedItemRatingForProperty("MeleeProtectionBonus")
                ToolProperties.MeleeProtectionBonus = CInt(BaseMelee / 5.0R * nup_MeleeProtection.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same fifths scale as melee protection, taken against the cached RangedProtectionBonus
    ''' rating; a spinner value of 5 stores the full rating and 0 stores 0.
    ''' </summary>
    Private Sub nup_RangedProtection_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_RangedProtection.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim ToolProperties As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

            If ToolProperties IsNot Nothing Then
                Dim BaseRanged As Integer = ItemManager.GetCachedItemRatingForProperty("RangedProtectionBonus")
                ToolProperties.RangedProtectionBonus = CInt(BaseRanged / 5.0R * nup_RangedProtection.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same fifths scale again, this time against the cached ConditionBonus rating.
    ''' </summary>
    Private Sub nup_Condition_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_Condition.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim ToolProperties As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

            If ToolProperties IsNot Nothing Then
                Dim BaseCondition As Integer = ItemManager.GetCachedItemRatingForProperty("ConditionBonus")
                ToolProperties.ConditionBonus = CInt(BaseCondition / 5.0R * nup_Condition.Value)
            End If
        End If
    End Sub

    Private Sub cb_WornOnBody_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_WornOnBody.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            ' WornOnBody is set on the item itself rather than on its tool block, so this applies
            ' to any edited item; the combo text must be a BodyLocations member name.
            CurrentEditingItem.WornOnBody = [Enum].Parse(GetType(ItemManager.Item.BodyLocations), cb_WornOnBody.Text)
        End If
    End Sub

    ''' <summary>
    ''' Shared handler with no Handles clause, so it runs only for spinners attached to it with
    ''' AddHandler. Each such sender must be a NumericUpDown whose Tag holds the PropertyInfo of the
    ''' ToolProperties member it edits, because the value is written through reflection as a new
    ''' VariableInteger.
    ''' </summary>
    Private Sub ToolNumericValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If CurrentEditingItem IsNot Nothing Then
            Dim ToolProperties As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

            If ToolProperties IsNot Nothing Then
                Dim NumericTextbox As NumericUpDown = sender
                Dim Property_ As Reflection.PropertyInfo = NumericTextbox.Tag
                If Property_.Name = "CarryingCapacityBonus" Then
                    'CarryingCapacity doesn't work the same as the other tool properties and is presented as a raw figure to the user
                    Property_.SetValue(ToolProperties, New ItemManager.VariableInteger(Convert.ToInt32(NumericTextbox.Value)), Nothing)
                Else
                    ' Every other tool property uses the same fifths scale as the protection
                    ' spinners, with the rating looked up by the property's own name, here in
                    ' Single arithmetic: a rating of 15 with a spinner value of 4 gives 15 / 5 * 4
                    ' = 12.
                    Dim BasePropertyValue As Single = ItemManager.GetCachedItemRatingForProperty(Property_.Name)
                    Property_.SetValue(ToolProperties, New ItemManager.VariableInteger(CInt(BasePropertyValue / 5.0F * NumericTextbox.Value)), Nothing)
                End If
            End If
        End If
    End Sub

#End Region

    Private Sub tb_ItemName_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_ItemName.Leave
        ' When trimming actually changes the text, TextChanged runs and stores the trimmed name on
        ' the item and its list row.
        tb_ItemName.Text = tb_ItemName.Text.Trim()

        ' Validation is skipped when focus moves to either name box, so moving between the
        ' singular and plural boxes does not trigger it. On failure, focus goes back to the box
        ' being left.
        If ActiveControl IsNot tb_ItemName And ActiveControl IsNot tb_ItemNamePlural Then
            If AreNamesValid(False) = False Then tb_ItemName.Focus()
        End If
    End Sub

    Private Sub tb_ItemName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_ItemName.TextChanged
        If CurrentEditingItem IsNot Nothing Then
            ' The item and its list row both take the trimmed text on every keystroke, so the row
            ' label follows the box as the user types; CurrentSelectedListViewItem is expected to
            ' be set whenever CurrentEditingItem is.
            CurrentEditingItem.Name = tb_ItemName.Text.Trim()
            CurrentSelectedListViewItem.Text = CurrentEditingItem.Name.Trim()
        End If
    End Sub

    Private Sub tb_ItemNamePlural_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_ItemNamePlural.Leave
        ' Mirrors the singular box's leave handler, returning focus to the plural box when
        ' validation fails.
        tb_ItemNamePlural.Text = tb_ItemNamePlural.Text.Trim()

        If ActiveControl IsNot tb_ItemName And ActiveControl IsNot tb_ItemNamePlural Then
            If AreNamesValid(False) = False Then tb_ItemNamePlural.Focus()
        End If
    End Sub

    Private Sub tb_ItemNamePlural_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb_ItemNamePlural.TextChanged
        If CurrentEditingItem IsNot Nothing Then
            ' Only the item is updated here; the list row shows the singular name, not the plural.
            CurrentEditingItem.PluralName = tb_ItemNamePlural.Text.Trim()
        End If
    End Sub

    ''' <summary>
    ''' Shared handler for the per-location rarity combo boxes, attached without a Handles clause.
    ''' Each box's Tag must hold its LocationTypes value and its text must be a Rarity member name.
    ''' While PreventRarityUpdate is True, changes are ignored and no rule is created.
    ''' </summary>
    Private Sub LocationRarityChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If CurrentEditingItem IsNot Nothing AndAlso PreventRarityUpdate = False Then
            Dim SourceComboBox As ComboBox = sender
            Dim Location As LocationManager.LocationTypes = SourceComboBox.Tag
            Dim Rarity As ItemManager.Item.ItemDistributionRule.Rarity = [Enum].Parse(GetType(ItemManager.Item.ItemDistributionRule.Rarity), SourceComboBox.Text)

            ' The optional flag is left False here, so the item's ItemRules entry for the location
            ' is updated along with its distribution rules.
            CreateOverrideRarityRule(CurrentEditingItem, Location, Rarity)
        End If
    End Sub

    Private Sub CreateOverrideRarityRule(ByRef item As ItemManager.Item, ByVal locationType As Tortevik.LocationManager.LocationTypes, ByVal rarity As ItemManager.Item.ItemDistributionRule.Rarity, Optional ByVal suppressAlternateRecord As Boolean = False)
        'Removes any existing override rules for the location type, creates a new one to replace it at the specified rarity
        'Adds an alternate record to the item's ItemRules collection unless suppressed (i.e. during the primary pass over all items)
        'Examines and respects the item value when determining the range of amounts of the item people can expect to find in this location type
        'New item rule is added to the item's list of distribution rules.

        For Each ExistingRule As ItemManager.Item.ItemDistributionRule In item.DistributionRules.ToArray
            ' The loop walks a ToArray copy so that removing from DistributionRules does not
            ' disturb the enumeration. Exit For stops after the first override for this location
            ' type, so each call replaces at most one existing override.
            If ExistingRule.UseLocationOverride = True AndAlso ExistingRule.SingleLocationOverride = locationType Then
                item.DistributionRules.Remove(ExistingRule)
                Exit For
            End If
        Next

        ' These defaults of one item, shown Obvious, are what remain when ItemValue matches none
        ' of the cases below.
        Dim MinimumAmount As Integer = 1
        Dim MaximumAmount As Integer = 1
        Dim Visibility As ItemManager.Item.ItemDistributionRule.GameItemVisibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
        ' A single roll decides the visibility for every value tier. Each tier compares it with
        ' two rising thresholds: at or below the first it is Hidden, at or below the second it is
        ' Concealed, and above both it is Obvious.
        Dim Roll As Integer = Core.RND.Next(1, 100)

        ' Higher item values get fewer copies and a larger chance of being Hidden. For example, an
        ' Average item with a roll of 25 is past 20 but within 40, so it becomes Concealed with 2
        ' to 3 copies, while a Fantastic item with the same roll falls within 65 and is Hidden
        ' with 0 to 1.
        Select Case item.ItemValue
            ' Items of no value are always Obvious, whatever the roll.
            Case ItemManager.Item.GameItemValues.None
                Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                MinimumAmount = 2
                MaximumAmount = 4
            Case ItemManager.Item.GameItemValues.VeryLow
                If Roll <= 5 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 15 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 2
                MaximumAmount = 4
            Case ItemManager.Item.GameItemValues.Low
                If Roll <= 10 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 30 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 2
                MaximumAmount = 3
            Case ItemManager.Item.GameItemValues.Average
                If Roll <= 20 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 40 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 2
                MaximumAmount = 3
            Case ItemManager.Item.GameItemValues.Good
                If Roll <= 30 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 50 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 1
                MaximumAmount = 2
            Case ItemManager.Item.GameItemValues.VeryGood
                If Roll <= 45 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 65 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 1
                MaximumAmount = 1
            Case ItemManager.Item.GameItemValues.Great
                If Roll <= 55 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 75 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 0
                MaximumAmount = 1
            Case ItemManager.Item.GameItemValues.Fantastic
                If Roll <= 65 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                ElseIf Roll <= 90 Then
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                Else
                    Visibility = ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                End If
                MinimumAmount = 0
                MaximumAmount = 1
        End Select

        Dim Rule As New ItemManager.Item.ItemDistributionRule
        With Rule
            .MinimumAmount = MinimumAmount
            .MaximumAmount = MaximumAmount

            'Use location override
            .SingleLocationOverride = locationType
            ' The removal loop at the top matches on these two fields, so a later call for the
            ' same location type finds and replaces this rule.
            .UseLocationOverride = True

            ' Exactly one visibility, the one chosen above, is weighted High and the other two are
            ' set Low, so all three entries are written on every path.
            Select Case Visibility
                Case ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                Case ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                Case ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Obvious) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Concealed) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.Low
                    .ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden) = ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight.High
            End Select

            .ItemRarity = rarity
            ' Privacy, purpose and owner are all set to All, so among the fields set here only the
            ' location override narrows where the rule applies.
            .PrivacyLevel = LocationManager.Location.Room.PrivacyLevels.All
            .Purpose = LocationManager.Location.Room.Purposes.All
            .LocationOwner = LocationManager.Location.ZoningTypes.All
        End With
        ' Adding and rating happen together for each checked custom item, after the built-in items
        ' were re-rated above, so the ratings end up covering the built-in items plus the checked
        ' custom ones.
        item.DistributionRules.Add(Rule)

        If suppressAlternateRecord = False Then
            If item.ItemRules.ContainsKey(locationType) = False Then
                'Location type should always exist as a key in the ItemRules collection, but cover for the impossibility.
                item.ItemRules.Add(locationType, rarity)
            End If
            ' This assignment runs whether or not the key was just added, so an existing entry is
            ' overwritten with the new rarity.
            item.ItemRules(locationType) = rarity
        End If
    End Sub

    Private Sub nup_Norishment_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_Norishment.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim FoodProperties As ItemManager.Item.FoodProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.FoodProperties)()

            If FoodProperties IsNot Nothing Then
                ' The spinner is stored in steps of 20: a value of 3 becomes a NourishmentBonus of
                ' 60, with Convert.ToInt32 rounding any fractional product half to even.
                FoodProperties.NourishmentBonus = Convert.ToInt32(nup_Norishment.Value * 20)
            End If
        End If
    End Sub

    Private Sub cb_FoodType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_FoodType.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim FoodProperties As ItemManager.Item.FoodProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.FoodProperties)()

            If FoodProperties IsNot Nothing Then
                ' The combo text must be a FoodTypes member name.
                FoodProperties.FoodType = [Enum].Parse(GetType(ItemManager.Item.FoodProperties.FoodTypes), cb_FoodType.Text)
            End If
        End If
    End Sub

    Private Sub cb_ZombieSuppress_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_ZombieSuppress.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim MedicineProperties As ItemManager.Item.MedicineProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)()

            If MedicineProperties IsNot Nothing Then
                ' The duration comes from the ZombieSuppressLevels table, keyed by the exact combo
                ' text; text that is not a key leaves the stored duration unchanged.
                If ZombieSuppressLevels.ContainsKey(cb_ZombieSuppress.Text) Then MedicineProperties.SuppressZombieInfectionDuration = ZombieSuppressLevels(cb_ZombieSuppress.Text)
            End If
        End If
    End Sub

    Private Sub cb_PainSuppress_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cb_PainSuppress.SelectedIndexChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim MedicineProperties As ItemManager.Item.MedicineProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)()

            If MedicineProperties IsNot Nothing Then
                ' Fixed table of duration and magnitude per level: as the level improves the
                ' magnitude falls from 0.8 to 0.2 and the duration rises from 360 to 720, with
                ' Average and Good sharing 480. Text outside these five labels leaves both values
                ' as they were.
                Select Case cb_PainSuppress.Text
                    Case "None"
                        MedicineProperties.SuppressPainDuration = 0
                        MedicineProperties.SuppressPainMagnitude = 0
                    Case "Poor"
                        MedicineProperties.SuppressPainDuration = 360
                        MedicineProperties.SuppressPainMagnitude = 0.8
                    Case "Average"
                        MedicineProperties.SuppressPainDuration = 480
                        MedicineProperties.SuppressPainMagnitude = 0.6
                    Case "Good"
                        MedicineProperties.SuppressPainDuration = 480
                        MedicineProperties.SuppressPainMagnitude = 0.4
                    Case "Excellent"
                        MedicineProperties.SuppressPainDuration = 720
                        MedicineProperties.SuppressPainMagnitude = 0.2
                End Select
            End If
        End If
    End Sub

    Private Sub nup_Effectiveness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nup_Effectiveness.ValueChanged
        If CurrentEditingItem IsNot Nothing Then
            Dim MedicineProperties As ItemManager.Item.MedicineProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)()

            If MedicineProperties IsNot Nothing Then
                ' The multiplier runs opposite to the spinner: 1 gives five times
                ' MedicineEffectiveness and 5 gives it once. With MedicineEffectiveness at 10, a
                ' spinner value of 2 stores 40. Values outside 1 to 5, or fractional values, match
                ' no case and leave ReducesInjuryDuration unchanged.
                Select Case nup_Effectiveness.Value
                    Case 1
                        MedicineProperties.ReducesInjuryDuration = MedicineEffectiveness * 5
                    Case 2
                        MedicineProperties.ReducesInjuryDuration = MedicineEffectiveness * 4
                    Case 3
                        MedicineProperties.ReducesInjuryDuration = MedicineEffectiveness * 3
                    Case 4
                        MedicineProperties.ReducesInjuryDuration = MedicineEffectiveness * 2
                    Case 5
                        MedicineProperties.ReducesInjuryDuration = MedicineEffectiveness
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wired to KeyUp, as the mouse handler below is wired to MouseUp, so both run on release, once
    ''' the list has toggled the check, and UpdateInjuries reads the new checked set.
    ''' </summary>
    Private Sub lb_Injuries_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lb_Injuries.KeyUp
        UpdateInjuries()
    End Sub

    Private Sub lb_Injuries_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lb_Injuries.MouseUp
        UpdateInjuries()
    End Sub

    ''' <summary>
    ''' Rebuilds TreatsInjuries from scratch out of the checked rows, storing each Injury's name in
    ''' lower case, so after each call the list mirrors the check boxes instead of accumulating
    ''' entries. Every checked entry must be a SurvivorManager.Injury.
    ''' </summary>
    Private Sub UpdateInjuries()
        If CurrentEditingItem IsNot Nothing Then
            Dim MedicineProperties As ItemManager.Item.MedicineProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)()

            If MedicineProperties IsNot Nothing Then
                MedicineProperties.TreatsInjuries.Clear()
                For Each Injury As SurvivorManager.Injury In lb_Injuries.CheckedItems
                    MedicineProperties.TreatsInjuries.Add(Injury.Name.ToLower)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the first selected item only after a Yes answer; No and Cancel both leave everything
    ''' as it was.
    ''' </summary>
    Private Sub btn_DeleteItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_DeleteItem.Click
        If lv_Items.SelectedItems.Count > 0 Then
            Dim OldSelectedIndex As Integer = lv_Items.SelectedIndices(0)
            Dim SelectAnotherPack As Boolean = False

            Dim ToBeDeleted As ItemManager.Item = lv_Items.SelectedItems(0).Tag
            Dim Result As DialogResult = MessageBox.Show("Are you sure you want to delete the item """ & ToBeDeleted.Name & """?", "Zafehouse: Diaries", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
            If Result = Windows.Forms.DialogResult.Yes Then
                CustomItems.Remove(ToBeDeleted)
                ' The item also leaves its source pack's list. A pack emptied this way is dropped
                ' from ItemPacks and from the source filter, and the filter is reset to its first
                ' entry at the very end, after the next row has been selected.
                If String.IsNullOrEmpty(ToBeDeleted.ItemSourcePack) = False AndAlso ItemPacks.ContainsKey(ToBeDeleted.ItemSourcePack) Then
                    ItemPacks.Item(ToBeDeleted.ItemSourcePack).Remove(ToBeDeleted)
                    If ItemPacks(ToBeDeleted.ItemSourcePack).Count = 0 Then
                        ItemPacks.Remove(ToBeDeleted.ItemSourcePack)
                        cb_SourceFilter.Items.Remove(ToBeDeleted.ItemSourcePack)
                        SelectAnotherPack = True
                    End If
                End If
                lv_Items.Items.Remove(lv_Items.SelectedItems(0))

                If lv_Items.Items.Count > 0 Then
                    ' The old index is clamped into the shortened list: deleting the last of five
                    ' rows, at index 4, leaves four rows and selects index 3, while deleting a
                    ' middle row selects the row that moved up into its place.
                    OldSelectedIndex = Math.Min(lv_Items.Items.Count - 1, OldSelectedIndex)
                    OldSelectedIndex = Math.Max(0, OldSelectedIndex)
                    lv_Items.Items(OldSelectedIndex).Selected = True
                    UpdateEditorControls(lv_Items.Items(OldSelectedIndex).Tag)
                Else
                    ' With no rows left, the editing references are cleared and the editing
                    ' controls disabled, so the change handlers above find no item and do nothing.
                    CurrentEditingItem = Nothing
                    CurrentSelectedListViewItem = Nothing
                    tc_Properties.TabPages.Clear()
                    tc_Properties.Enabled = False
                    tb_ItemName.Enabled = False
                    tb_ItemNamePlural.Enabled = False
                End If

                If SelectAnotherPack Then cb_SourceFilter.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' This clears the custom items from the global item database and the ratings first; the
    ''' scripts' built-in items, which load once a run, stay and are rated again. Afterwards, only
    ''' checked rows in lv_Items are added back, so an unchecked row, or one not currently listed,
    ''' ends up absent.
    ''' </summary>
    Public Sub RefreshCustomItems()
        ItemManager.ClearItemRatings()
        For Each Item As ItemManager.Item In ItemManager.ItemDatabase.ToList
            ' ToList takes a copy, so items can be removed from ItemDatabase while iterating.
            If Item.IsBuiltIn Then ItemManager.ProcessItemRatings(Item) Else ItemManager.ItemDatabase.Remove(Item)
        Next

        For Each ListItem As ListViewItem In lv_Items.Items
            If ListItem.Checked Then
                Dim CustomItem As ItemManager.Item = ListItem.Tag
                Dim WeaponProperties As ItemManager.Item.WeaponProperties = CustomItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

                ' A weapon with any melee damage type other than None is treated as melee-only:
                ' its ammunition type is set to None and its far accuracy and far damage to 0
                ' before it is added and rated.
                If WeaponProperties IsNot Nothing AndAlso WeaponProperties.MeleeDamageType <> ItemManager.Item.WeaponProperties.MeleeDamageTypes.None Then
                    WeaponProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.None
                    WeaponProperties.AccuracyFar = 0
                    WeaponProperties.DamageFar = 0
                End If

                ItemManager.ItemDatabase.AddOne(CustomItem)
                ItemManager.ProcessItemRatings(CustomItem)
            End If
        Next
    End Sub

#Region "Exporting and Importing"

    Private Sub btn_Accept_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Accept.Click
        Dim DuplicateItems As String = ""

        ' The filters are reset first so that every custom item is listed in lv_Items, because
        ' only rows present there are checked against built-in names and read by
        ' RefreshCustomItems.
        cb_SourceFilter.SelectedIndex = 0
        cb_TypeFilter.SelectedIndex = 0

        For Each ListViewItem As ListViewItem In lv_Items.Items
            Dim CheckItem As ItemManager.Item = ListViewItem.Tag
            ' Each custom item is compared in lower case against both built-in name sets, crossing
            ' singular and plural, so a custom singular name that equals a built-in plural also
            ' counts as a clash. Each clash adds a "Name / PluralName" line to the message.
            If ItemManager.ItemNames.Contains(CheckItem.Name.ToLower) Or ItemManager.ItemPluralNames.Contains(CheckItem.PluralName.ToLower) Or ItemManager.ItemNames.Contains(CheckItem.PluralName.ToLower) Or ItemManager.ItemPluralNames.Contains(CheckItem.Name.ToLower) Then
                DuplicateItems = DuplicateItems & CheckItem.Name & " / " & CheckItem.PluralName & vbNewLine
            End If
        Next

        If DuplicateItems.Length > 0 Then
            MessageBox.Show("The following custom items share a name or plural name with a built-in item:" & vbNewLine & vbNewLine & DuplicateItems & vbNewLine & "These items must be renamed before you can save changes.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Saving happens only with no clashes and valid names. The database is rebuilt from
            ' checked rows first, then ExportItems is called with no file name and an empty pack
            ' name, and only after that is this view hidden and the content manager window shown.
            If AreNamesValid(False) Then
                RefreshCustomItems()
                ExportItems(Nothing, "")

                Me.Hide()
                ContentManagerWindow.Show()
            End If
        End If

    End Sub

    Private Sub btn_Export_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Export.Click
        Dim ItemPackName As String = ""

' The prompt repeats while the trimmed name is one or two characters long; an empty answer, which
' is also what InputBox returns on Cancel, ends the export.
Begin:
        ItemPackName = InputBox("Please enter a name for this item pack. It must be at least three characters long.", "Export item pack", "")
        ItemPackName = ItemPackName.Trim

        If ItemPackName.Length = 0 Then
            Return
        ElseIf ItemPackName.Length < 3 Then
            GoTo Begin
        End If

        Dim DialogWindow As New SaveFileDialog
        With DialogWindow
            .Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
            ' The suggested file name is the pack name passed through ToSafeFilenameString with
            ' .xml appended; the user may still choose any path.
            .FileName = HelperFunctions.ToSafeFilenameString(ItemPackName) & ".xml"
        End With
        Dim Result As DialogResult = DialogWindow.ShowDialog(Me)

        If Result = Windows.Forms.DialogResult.OK Then
            ' Any exception from ExportItems is reported with one general message, and the success
            ' message appears only if the export returned normally.
            Try
                ExportItems(DialogWindow.FileName, ItemPackName)
                MessageBox.Show("Item pack """ & ItemPackName & """ exported successfully to """ & DialogWindow.FileName & """.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Zafehouse: Diaries was unable to complete the item export. Please make sure you're saving the file to a valid location and try again.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub btn_Import_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_Import.Click
        Dim DialogWindow As New OpenFileDialog
        With DialogWindow
            .Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        End With
        Dim Result As DialogResult = DialogWindow.ShowDialog(Me)

        If Result = Windows.Forms.DialogResult.OK Then
            Try
                ' The pack name is read from the file before importing, so an existing pack of the
                ' same name can be replaced. On Yes, the pack and every custom item tagged with it
                ' are removed and the list is refreshed; any other answer ends the import with
                ' nothing changed.
                Dim ItemPackName As String = GetItemPackName(DialogWindow.FileName)
                If ItemPacks.ContainsKey(ItemPackName) Then
                    Dim ContinueImport As DialogResult = MessageBox.Show("An item pack by the name of """ & ItemPackName & """ already exists. All items from the old pack will be removed and the new ones added." & vbNewLine & vbNewLine & "Do you wish to continue?", "Zafehouse: Diaries", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                    If ContinueImport = Windows.Forms.DialogResult.Yes Then
                        ItemPacks.Remove(ItemPackName)
                        For Each Item As ItemManager.Item In CustomItems.ToList
                            If Item.ItemSourcePack = ItemPackName Then CustomItems.Remove(Item)
                        Next
                        UpdateItemList()
                    Else
                        Exit Sub
                    End If
                End If

                ImportItems(DialogWindow.FileName)

                ' Names in DuplicateItemsInImport are listed one per line after a blank line; the
                ' success message below is shown either way.
                If DuplicateItemsInImport.Count > 0 Then
                    Dim DuplicateItemsString As String = "" & vbNewLine & vbNewLine
                    For Each Dupe In DuplicateItemsInImport
                        DuplicateItemsString = DuplicateItemsString & Dupe & vbNewLine
                    Next
                    DuplicateItemsString = DuplicateItemsString & vbNewLine

                    MessageBox.Show("The following duplicate items were found in the item pack """ & ItemPackName & """:" & DuplicateItemsString & "These items were not imported.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If

                MessageBox.Show("Item pack """ & ItemPackName & """ was imported successfully.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' After an import, the first row of the list, whichever item it holds, becomes the
                ' edited item.
                If lv_Items.Items.Count > 0 Then
                    CurrentEditingItem = lv_Items.Items(0).Tag
                    CurrentSelectedListViewItem = lv_Items.Items(0)
                    UpdateEditorControls(CurrentEditingItem)
                End If

            Catch ex As Exception
                MessageBox.Show("Zafehouse: Diaries could not import this item pack. Please make sure the file is not corrupted and try again.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads only the pack name, without importing anything. The name is the n attribute of the
    ''' root pack element; a missing attribute yields an empty string. A missing root element leaves
    ''' ParentNode as Nothing, so the attribute check throws and the caller's Catch reports the file
    ''' as unreadable.
    ''' </summary>
    Private Function GetItemPackName(InputFilename As String) As String
        Dim XmlDoc As New Xml.XmlDocument()
        ' With XmlResolver set to Nothing, Load does not fetch external DTDs or entities that the
        ' file refers to.
        XmlDoc.XmlResolver = Nothing
        XmlDoc.Load(InputFilename)

        Dim ParentNode As Xml.XmlElement = XmlDoc.SelectSingleNode("ZafehouseDiariesItemPack")
        If ParentNode.HasAttribute("n") Then
            Return ParentNode.Attributes("n").Value
        Else
            Return ""
        End If
    End Function

#End Region

End Class
