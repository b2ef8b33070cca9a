' Loads the item being edited into the property tab pages and writes each control edit back into
' that item. UpdateTabPages turns stored numbers into 1 to 5 ratings, mostly by integer division
' by 20 or by scaling against a cached maximum rating, and the change handlers reverse this by
' multiplying by 20. AreNamesValid gates list selection changes and new-item creation, using
' DoValidationCheck as a guard that every exit path clears. btn_NewItem_Click builds an item with
' its property objects, rarity rules and defaults, then adds it to lv_Items and CustomItems. While
' controls are filled from code, PreventRarityUpdate is raised or event handlers are detached, so
' those writes are not taken as user edits.
Imports System.Reflection

Partial Public Class ItemEditorView
    Inherits UserControl

    ''' <summary>
    ''' Visits every tab page in tc_Properties and fills only the pages it recognises, each from its
    ''' own property object on CurrentEditingItem. It does nothing when no item is being edited.
    ''' </summary>
    Private Sub UpdateTabPages()
        If Not CurrentEditingItem Is Nothing Then
            For Each tp As ZafehouseTabPage In tc_Properties.TabPages

                If tp Is GeneralTabPage Then
                    cb_Weight.Text = CurrentEditingItem.Weight.ToString()
                    cb_Value.Text = CurrentEditingItem.ItemValue.ToString()
                    cb_NoiseOnUse.Text = CurrentEditingItem.NoiseOnUse.ToString()
                    check_CantJunk.Checked = CurrentEditingItem.CannotBeJunked

                    ' Raised only while the rarity combo boxes below are written, then lowered
                    ' again, so code that checks the flag can tell these writes apart from user
                    ' changes.
                    PreventRarityUpdate = True

                    For Each Rarity As Control In GeneralTabPage.Controls
                        ' Only combo boxes whose Tag is a LocationTypes value count as rarity
                        ' selectors. Each one starts at "Always" and is then overwritten by any
                        ' rule with a location override for that location. If several rules match,
                        ' the last one wins.
                        If TypeOf Rarity Is ComboBox AndAlso TypeOf Rarity.Tag Is LocationManager.LocationTypes Then
                            Dim dd As ComboBox = DirectCast(Rarity, ComboBox)
                            Rarity.Text = "Always"

                            For Each rule As ItemManager.Item.ItemDistributionRule In CurrentEditingItem.DistributionRules
                                If rule.UseLocationOverride AndAlso Rarity.Tag = rule.SingleLocationOverride Then
                                    dd.Text = rule.ItemRarity.ToString()
                                End If
                            Next
                        End If
                    Next

                    PreventRarityUpdate = False

                    lbl_InGameWeight.Text = "In-game weight: " & CurrentEditingItem.ItemWeightInGameUnits.ToString() & " units"
                ElseIf tp Is WeaponTabPage Then
                    Dim WeaponProps As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

                    ' Stored accuracy is integer-divided by 20 and raised to at least 1 to give
                    ' the rating. For example, 60 gives 3, and 10 gives 0, which becomes 1. The
                    ' ValueChanged handlers multiply by 20 again.
                    nup_CloseCombat.Value = Math.Max(1, WeaponProps.AccuracyClose \ 20)
                    nup_Assault.Value = Math.Max(1, WeaponProps.AccuracyNear \ 20)
                    cb_WieldRating.Text = WeaponProps.WieldRating.ToString

                    ' Detached so that setting check_Ranged.Checked does not run
                    ' check_Ranged_CheckedChanged, which would copy half-loaded control values
                    ' back into WeaponProps. It is reattached after both branches.
                    RemoveHandler check_Ranged.CheckedChanged, AddressOf check_Ranged_CheckedChanged

                    ' A MeleeDamageType of None is the marker for a ranged weapon.
                    ' check_Ranged_CheckedChanged sets the same marker when the box is ticked.
                    If WeaponProps.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.None Then    ' if is ranged
                        check_Ranged.Checked = True
                        For Each Ctrl As Control In pn_Ranged.Controls
                            Ctrl.Enabled = True
                        Next
                        cb_MeleeDamageType.Enabled = False

                        nup_Sniping.Value = Math.Max(1, WeaponProps.AccuracyFar \ 20)
                        nup_MaxTargets.Value = WeaponProps.MaxTargets
                        cb_Ammunition.Text = WeaponProps.AmmunitionType.ToString
                        cb_ReloadSpeed.Text = WeaponProps.ReloadSpeed.ToString
                    Else    ' if is melee
                        check_Ranged.Checked = False
                        For Each Ctrl As Control In pn_Ranged.Controls
                            Ctrl.Enabled = False
                        Next
                        cb_MeleeDamageType.Enabled = True
                        cb_Ammunition.Text = "None"

                        ' Setting nup_Sniping to 1 can raise nup_Sniping_ValueChanged, which
                        ' writes 20 into AccuracyFar and DamageFar. The two lines after it run
                        ' later and set both back to 0, so simply loading a melee weapon leaves
                        ' its far values at zero.
                        nup_Sniping.Value = 1
                        WeaponProps.AccuracyFar = 0
                        WeaponProps.DamageFar = 0

                        cb_MeleeDamageType.Text = WeaponProps.MeleeDamageType.ToString()
                    End If


                    AddHandler check_Ranged.CheckedChanged, AddressOf check_Ranged_CheckedChanged
                ElseIf tp Is ToolTabPage Then
                    Dim ToolProps As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

                    Dim prType As Type = GetType(ItemManager.Item.ToolProperties)
                    ' On the tool page, each NumericUpDown whose Tag is a PropertyInfo is bound by
                    ' reflection to that property of ToolProperties. The property's value is read
                    ' as a VariableInteger.
                    For Each ctrl As Control In tp.Controls
                        If TypeOf ctrl Is NumericUpDown AndAlso TypeOf ctrl.Tag Is PropertyInfo Then
                            Dim Nud As NumericUpDown = CType(ctrl, NumericUpDown)
                            Dim ToSetProp As PropertyInfo = ctrl.Tag

                            Dim PropValue As ItemManager.VariableInteger = CType(CType(ToSetProp.GetValue(ToolProps, Nothing), Object), ItemManager.VariableInteger)

                            PropValue = ToSetProp.GetValue(ToolProps, Nothing)

                            ' CarryingCapacityBonus is shown as its raw value. Every other bound
                            ' property is scaled against its cached maximum rating.
                            If ToSetProp.Name = "CarryingCapacityBonus" Then    ' CC capacity doesn't need to be clamped!
                                Nud.Value = PropValue.Value
                            Else
                                Dim MaxPropValue As Single = ItemManager.GetCachedItemRatingForProperty(ToSetProp.Name)

                                ' The rating is value divided by maximum, times 5, clamped with
                                ' bounds 5 and 1. For example, 30 against a maximum of 60 gives
                                ' 2.5 before clamping, and 0 is raised to the lower bound.
                                Nud.Value = Tortevik.HelperFunctions.Clamp(((PropValue.Value / MaxPropValue) * 5), 5, 1)

                                ' A value above the cached maximum is replaced on the item by a
                                ' new VariableInteger built from that maximum. Opening this page
                                ' can therefore change the item.
                                If PropValue.Value > MaxPropValue Then
                                    Dim NewVal As ItemManager.VariableInteger = New ItemManager.VariableInteger(MaxPropValue)
                                    ToSetProp.SetValue(ToolProps, NewVal, Nothing)
                                End If
                            End If
                        End If
                    Next
                ElseIf tp Is ProtectionGearTabPage Then
                    ' Protection gear uses the same ToolProperties object as tools. Each of its
                    ' three bonuses is scaled into a 1 to 5 rating the same way as on the tool
                    ' page.
                    Dim ProtGear As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)()

                    ' Without ToolProperties, the three protection controls keep whatever they
                    ' showed before, but WornOnBody is still written below.
                    If Not ProtGear Is Nothing Then
                        Dim MaxRRating As Single = ItemManager.GetCachedItemRatingForProperty("RangedProtectionBonus")
                        Dim MaxMRating As Single = ItemManager.GetCachedItemRatingForProperty("MeleeProtectionBonus")
                        Dim MaxCRating As Single = ItemManager.GetCachedItemRatingForProperty("ConditionBonus")

                        Dim RProt As Integer = Tortevik.HelperFunctions.Clamp(((ProtGear.RangedProtectionBonus / MaxRRating) * 5), 5, 1)
                        Dim MProt As Integer = Tortevik.HelperFunctions.Clamp(((ProtGear.MeleeProtectionBonus / MaxMRating) * 5), 5, 1)
                        Dim Condition As Integer = Tortevik.HelperFunctions.Clamp(((ProtGear.ConditionBonus / MaxCRating) * 5), 5, 1)

                        nup_RangedProtection.Value = RProt
                        nup_MeleeProtection.Value = MProt
                        nup_Condition.Value = Condition
                    End If

                    cb_WornOnBody.Text = CurrentEditingItem.WornOnBody.ToString()
                ElseIf tp Is FoodTabPage Then
                    Dim FoodProps As ItemManager.Item.FoodProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.FoodProperties)()

                    If Not FoodProps Is Nothing Then
                        ' Nourishment uses the same divide-by-20 rating as weapon accuracy, with a
                        ' floor of 1.
                        nup_Norishment.Value = Math.Max(1, FoodProps.NourishmentBonus \ 20)
                        cb_FoodType.Text = FoodProps.FoodType.ToString()
                    End If
                ElseIf tp Is MedicineTabPage Then
                    Dim MedProps As ItemManager.Item.MedicineProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)()

                    If Not MedProps Is Nothing Then
                        ' Each injury in the checklist is ticked only when its lowercased name is
                        ' in TreatsInjuries. Every other injury is explicitly unticked, so nothing
                        ' from a previous item carries over.
                        For i As Integer = 0 To lb_Injuries.Items.Count - 1
                            Dim Inj As SurvivorManager.Injury = lb_Injuries.Items(i)
                            Dim InjName As String = Inj.Name

                            If MedProps.TreatsInjuries.Contains(InjName.ToLower()) Then
                                lb_Injuries.SetItemChecked(i, True)
                            Else
                                lb_Injuries.SetItemChecked(i, False)
                            End If
                        Next

                        ' ZombieSuppressLevels maps display text to a duration. The first key
                        ' whose duration equals the stored one is selected. If none matches, the
                        ' combo box keeps its previous text.
                        For Each KVP As String In ZombieSuppressLevels.Keys
                            Dim Value As Integer = ZombieSuppressLevels(KVP)

                            If MedProps.SuppressZombieInfectionDuration = Value Then
                                cb_ZombieSuppress.Text = KVP
                                Exit For
                            End If
                        Next

                        ' The rating comes only from an exact multiple of MedicineEffectiveness,
                        ' and a shorter reduction ranks higher. One times gives 5 and five times
                        ' gives 1. Any other value leaves nup_Effectiveness unchanged.
                        Select Case MedProps.ReducesInjuryDuration
                            Case MedicineEffectiveness
                                nup_Effectiveness.Value = 5
                            Case (MedicineEffectiveness * 2)
                                nup_Effectiveness.Value = 4
                            Case (MedicineEffectiveness * 3)
                                nup_Effectiveness.Value = 3
                            Case (MedicineEffectiveness * 4)
                                nup_Effectiveness.Value = 2
                            Case (MedicineEffectiveness * 5)
                                nup_Effectiveness.Value = 1
                        End Select

                        ' Each pain preset is a fixed pair of duration and magnitude, compared
                        ' exactly. A pair that matches no preset leaves cb_PainSuppress unchanged.
                        If MedProps.SuppressPainDuration = 0 AndAlso MedProps.SuppressPainMagnitude = 0.0F Then
                            cb_PainSuppress.Text = "None"
                        ElseIf MedProps.SuppressPainDuration = 360 AndAlso MedProps.SuppressPainMagnitude = 0.8F Then
                            cb_PainSuppress.Text = "Poor"
                        ElseIf MedProps.SuppressPainDuration = 480 AndAlso MedProps.SuppressPainMagnitude = 0.6F Then
                            cb_PainSuppress.Text = "Average"
                        ElseIf MedProps.SuppressPainDuration = 480 AndAlso MedProps.SuppressPainMagnitude = 0.4F Then
                            cb_PainSuppress.Text = "Good"
                        ElseIf MedProps.SuppressPainDuration = 720 AndAlso MedProps.SuppressPainMagnitude = 0.2F Then
                            cb_PainSuppress.Text = "Excellent"
                        End If

                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Accepts a name whose trimmed length is at least 3. For example, " ab " trims to "ab" and
    ''' fails, while "abc" passes.
    ''' </summary>
    Private Function CheckName(name As String) As Boolean
        Dim text As String = name.Trim()

        If text.Length < 3 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True without checking when no item is being edited, or while a check is already
    ''' running (DoValidationCheck set). Otherwise it sets the guard, runs the length,
    ''' placeholder-plural and uniqueness checks in that order, and clears the guard on every return
    ''' path. Names are compared lowercased.
    ''' </summary>
    Private Function AreNamesValid(Optional suppressMessage As Boolean = False) As Boolean
        If Not CurrentEditingItem Is Nothing AndAlso Not DoValidationCheck Then
            DoValidationCheck = True

            Dim Name As String = tb_ItemName.Text.ToLower()
            Dim PluralName As String = tb_ItemNamePlural.Text.ToLower()

            ' Or evaluates both CheckName calls. Either name being too short fails the whole
            ' check.
            If Not CheckName(Name) Or Not CheckName(PluralName) Then
                If Not suppressMessage Then
                    MessageBox.Show("Names for items must contain more than three charaters. Please give this item a longer name before continuing.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                DoValidationCheck = False
                Return False
            End If

            ' Rejects a plural that is exactly "untitled" in any letter case.
            If PluralName = "untitled" Then
                If Not suppressMessage Then
                    MessageBox.Show("It looks like you haven't given this item a plural name. This should be entered in the right-hand textbox at the top of the window." & vbCrLf & vbCrLf &
                                    "For example, if your item name is ""Sword"", the plural name should be ""Swords"".", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                DoValidationCheck = False
                Return False
            End If

            ' see if we share a name with anything else
            For Each LVI As ListViewItem In lv_Items.Items
                ' Each list entry's Tag holds the Item it shows.
                Dim Item As ItemManager.Item = LVI.Tag

                ' The edited item is skipped by reference, then compared crosswise with every
                ' other listed item. A singular equal to another item's plural fails too, and so
                ' does the reverse.
                If Not CurrentEditingItem Is Item Then  ' if this isn't the current item
                    If Item.Name.ToLower() = Name Or Item.PluralName.ToLower() = PluralName Or Item.Name.ToLower() = PluralName Or Item.PluralName.ToLower() = Name Then
                        If Not suppressMessage Then
                            MessageBox.Show("The item currently being edited shares a name or plural name with another custom item. Please address this before continuing.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        DoValidationCheck = False
                        Return False
                    End If
                End If
            Next

            DoValidationCheck = False
        End If

        Return True
    End Function

    Private Sub lv_Items_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lv_Items.ItemSelectionChanged
        ' Detached for the duration of the handler, so selection changes made while loading the
        ' editor do not re-enter it. It is reattached at the end whatever happens.
        RemoveHandler lv_Items.ItemSelectionChanged, AddressOf lv_Items_ItemSelectionChanged

        ' Validation runs silently here. If the current names are invalid, the list selection
        ' still moves, but the editor stays on the current item.
        If AreNamesValid(True) = True Then
            If lv_Items.SelectedItems.Count > 0 Then
                ' we already know we have selected something at this point
                Dim Item As ItemManager.Item = CType(lv_Items.SelectedItems(0).Tag, ItemManager.Item)

                CurrentSelectedListViewItem = lv_Items.SelectedItems(0)
                UpdateEditorControls(Item)
            End If
        End If

        AddHandler lv_Items.ItemSelectionChanged, AddressOf lv_Items_ItemSelectionChanged
    End Sub

    ''' <summary>
    ''' Counts an item as protection gear when the maximum of its RangedProtectionBonus or
    ''' MeleeProtectionBonus VariableInteger is above 0. The Tool property is fetched through the
    ''' GameItemTypes overload of GetProperty.
    ''' </summary>
    Private Function IsProtectionGear(ByVal item As ItemManager.Item) As Boolean
        If Not item Is Nothing Then
            Dim ToolProps As ItemManager.Item.ToolProperties = item.GetProperty(ItemManager.Item.GameItemTypes.Tool)

            If Not ToolProps Is Nothing Then
                Dim MaxRangedValue As Integer = 0
                Dim MinRangedValue As Integer = 0
                Dim MaxMeleeValue As Integer = 0
                Dim MinMeleeValue As Integer = 0

                ' The min and max locals start at 0 because GetMinMaxForVariableInteger leaves
                ' them untouched when the field is not found.
                Me.GetMinMaxForVariableInteger(ToolProps, "RangedProtectionBonus", MinRangedValue, MaxRangedValue)

                Me.GetMinMaxForVariableInteger(ToolProps, "MeleeProtectionBonus", MinMeleeValue, MaxMeleeValue)

                If MaxRangedValue > 0 Or MaxMeleeValue > 0 Then ' if we are protection gear then our ranges will never be zero!
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Either filter combo box rebuilds the item list.
    ''' </summary>
    Private Sub FiltersChanged(sender As System.Object, e As System.EventArgs) Handles cb_SourceFilter.SelectedIndexChanged, cb_TypeFilter.SelectedIndexChanged
        UpdateItemList()
    End Sub

    ''' <summary>
    ''' Finds the named instance field, or failing that a field named with a leading underscore. The
    ''' field may be public or non-public. Only a field of type VariableInteger copies its MinValue
    ''' and MaxValue into the ByRef arguments. Otherwise min and max keep the caller's values.
    ''' </summary>
    Private Sub GetMinMaxForVariableInteger(ByVal prop As ItemManager.Item.ItemProperty, ByVal name As String, ByRef min As Integer, ByRef max As Integer)
        Dim Info As FieldInfo = prop.GetType().GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

        If Info Is Nothing Then
            Info = prop.GetType().GetField("_" & name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        End If

        If Not Info Is Nothing AndAlso Info.FieldType Is GetType(ItemManager.VariableInteger) Then
            Dim Value As ItemManager.VariableInteger = CType(Info.GetValue(prop), ItemManager.VariableInteger)

            min = Value.MinValue
            max = Value.MaxValue
        End If
    End Sub

    ''' <summary>
    ''' Produces a name that matches no list entry's text, ignoring case. Changed actually means
    ''' that no clash was found in the pass. Each clash renames the candidate and rescans from the
    ''' start. For example, with "Untitled item" and "Untitled item #1" listed, the passes go to
    ''' "#1", then "#2", then return "Untitled item #2".
    ''' </summary>
    Private Function GetValidItemName() As String
        Dim Changed As Boolean
        Dim BaseName As String = "Untitled item"
        Dim CurrentNumber As Integer = 1

        Do
            Changed = True
            For Each LVI As ListViewItem In lv_Items.Items
                If LVI.Text.ToLower() = BaseName.ToLower() Then
                    BaseName = "Untitled item #" & CurrentNumber.ToString()
                    CurrentNumber += 1
                    Changed = False
                    Exit For
                End If
            Next
        Loop Until Changed

        Return BaseName
    End Function

    Private Sub btn_NewItem_Click(sender As System.Object, e As System.EventArgs) Handles btn_NewItem.Click
        ' The current item must pass validation, with messages shown, before a new one is created.
        ' A dialog result of None leaves everything as it was.
        If AreNamesValid() Then
            Dim Dialog As New NewItemDialog
            Dialog.ShowDialog(Me)

            If Not Dialog.ItemTypeResult = NewItemDialog.ItemTypes.None Then
                Dim Properties As New List(Of ItemManager.Item.ItemProperty)
                Dim ItemName As String = GetValidItemName()

                ' The plural is made by replacing lowercase "item" with "items". For example,
                ' "Untitled item #2" becomes "Untitled items #2".
                Me.CurrentEditingItem = New ItemManager.Item(ItemName, ItemName.Replace("item", "items"))

                Select Case Dialog.ItemTypeResult
                    Case NewItemDialog.ItemTypes.Weapon
                        Properties.Add(New ItemManager.Item.WeaponProperties())
                        Exit Select

                    ' Tools get both ToolProperties and WeaponProperties. This is why the weapon
                    ' defaults below also apply to the Tool type.
                    Case NewItemDialog.ItemTypes.Tool
                        Properties.Add(New ItemManager.Item.ToolProperties())
                        Properties.Add(New ItemManager.Item.WeaponProperties())
                        Exit Select

                    Case NewItemDialog.ItemTypes.Food
                        Properties.Add(New ItemManager.Item.FoodProperties())
                        Exit Select

                    Case NewItemDialog.ItemTypes.Medicine
                        Properties.Add(New ItemManager.Item.MedicineProperties())
                        Exit Select

                    Case NewItemDialog.ItemTypes.ProtectionGear
                        Properties.Add(New ItemManager.Item.ToolProperties())
                End Select

                ' run initializers on the variable classes
                For Each prop As ItemManager.Item.ItemProperty In Properties
                    ' InitialiseVariableIntegersForObject takes an Object. The property is
                    ' therefore passed through an Object local and cast back before it is added to
                    ' the item.
                    Dim obj As Object = prop
                    ItemManager.InitialiseVariableIntegersForObject(obj)
                    prop = DirectCast(obj, ItemManager.Item.ItemProperty)
                    CurrentEditingItem.AddProperty(prop)
                Next

                ' set up rarities
                For Each rar As LocationManager.LocationTypes In System.Enum.GetValues(GetType(LocationManager.LocationTypes))
                    Select Case rar   ' ignore these and don't set them
                        Case LocationManager.LocationTypes.Prison, LocationManager.LocationTypes.Farm, _
                             LocationManager.LocationTypes.Compound
                        Case Else
                            Me.CreateOverrideRarityRule(CurrentEditingItem, rar, ItemManager.Item.ItemDistributionRule.Rarity.Always, False)
                    End Select
                Next

                ' set default properties for the item type
                Select Case Dialog.ItemTypeResult
                    ' Per-type defaults are applied after the property objects exist. GetProperty
                    ' would not find WeaponProperties or ToolProperties for the other types.
                    Case NewItemDialog.ItemTypes.Weapon, NewItemDialog.ItemTypes.Tool
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)().MaxTargets = 1
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)().MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing
                    Case NewItemDialog.ItemTypes.ProtectionGear
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)().RangedProtectionBonus = 1
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)().MeleeProtectionBonus = 1
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)().ConditionBonus = 1
                    Case NewItemDialog.ItemTypes.Medicine
                        CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties)().ReducesInjuryDuration = 0.16F
                End Select

                ' The entry's Tag carries the item so that selection and validation can find it.
                ' Selecting the entry can raise ItemSelectionChanged. The explicit assignment and
                ' the UpdateEditorControls call that follow make the editor show the new item
                ' either way.
                Dim ListViewItem As New ListViewItem(CurrentEditingItem.Name)
                ListViewItem.Tag = Me.CurrentEditingItem
                lv_Items.Items.Add(ListViewItem)
                ListViewItem.Selected = True
                CurrentSelectedListViewItem = ListViewItem

                ' The new item is registered in CustomItems as well as in the list.
                CustomItems.AddOne(Me.CurrentEditingItem)

                Me.UpdateEditorControls(CurrentEditingItem)
                ListViewItem.Checked = True
            End If

            ' The dialog is disposed whether or not an item was created.
            Dialog.Dispose()
        End If
    End Sub

    Private Sub cb_Weight_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cb_Weight.SelectedIndexChanged
        If Not CurrentEditingItem Is Nothing Then
            ' cb_Weight.Text must be the name of a GameItemWeights value, otherwise Enum.Parse
            ' throws. The in-game weight label is refreshed because it is derived from ItemWeight.
            CurrentEditingItem.ItemWeight = System.Enum.Parse(GetType(ItemManager.Item.GameItemWeights), cb_Weight.Text)
            lbl_InGameWeight.Text = "In-game weight: " & CurrentEditingItem.ItemWeightInGameUnits.ToString() & " units"
        End If
    End Sub

    Private Sub cb_Value_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cb_Value.SelectedIndexChanged
        If Not CurrentEditingItem Is Nothing Then
            ' Parses the combo box text as a GameItemValues name. Text that is not a value name
            ' makes Enum.Parse throw.
            CurrentEditingItem.ItemValue = System.Enum.Parse(GetType(ItemManager.Item.GameItemValues), cb_Value.Text)
        End If
    End Sub

    Private Sub check_CantJunk_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles check_CantJunk.CheckedChanged
        If Not CurrentEditingItem Is Nothing Then
            CurrentEditingItem.CannotBeJunked = check_CantJunk.Checked
        End If
    End Sub

    Private Sub cb_NoiseOnUse_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cb_NoiseOnUse.SelectedIndexChanged
        If Not CurrentEditingItem Is Nothing Then
            ' The combo box text is parsed as a MapManager.Loudness name.
            CurrentEditingItem.NoiseOnUse = System.Enum.Parse(GetType(MapManager.Loudness), cb_NoiseOnUse.Text)
        End If
    End Sub

    ''' <summary>
    ''' Switches the weapon between ranged and melee. Ticking the box sets MeleeDamageType to None
    ''' as the ranged marker, enables the ranged panel and copies its controls into the weapon. For
    ''' example, a sniping rating of 3 gives 60 for both AccuracyFar and DamageFar. Unticking it
    ''' reads the melee type from its combo box, zeroes the near and far accuracy, and resets
    ''' targets to 1 and ammunition to None.
    ''' </summary>
    Private Sub check_Ranged_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles check_Ranged.CheckedChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                Select Case check_Ranged.Checked
                    Case True   ' we are becoming a ranged weapon
                        For Each ctrl As Control In pn_Ranged.Controls
                            ctrl.Enabled = True
                        Next
                        WeaponProperties.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.None
                        WeaponProperties.AccuracyFar = nup_Sniping.Value * 20
                        WeaponProperties.DamageFar = nup_Sniping.Value * 20
                        WeaponProperties.MaxTargets = nup_MaxTargets.Value
                        ' Both ranged combo boxes must hold valid enum names, or Enum.Parse
                        ' throws.
                        WeaponProperties.AmmunitionType = System.Enum.Parse(GetType(ItemManager.Item.WeaponProperties.AmmunitionTypes), cb_Ammunition.Text)
                        WeaponProperties.ReloadSpeed = System.Enum.Parse(GetType(ItemManager.Item.WeaponProperties.ReloadSpeeds), cb_ReloadSpeed.Text)

                        cb_MeleeDamageType.Enabled = False
                    Case False  ' we are becoming a melee weapon
                        For Each ctrl As Control In pn_Ranged.Controls
                            ctrl.Enabled = False
                        Next

                        WeaponProperties.MeleeDamageType = System.Enum.Parse(GetType(ItemManager.Item.WeaponProperties.MeleeDamageTypes), cb_MeleeDamageType.Text)
                        WeaponProperties.AccuracyNear = 0
                        WeaponProperties.AccuracyFar = 0
                        WeaponProperties.MaxTargets = 1
                        WeaponProperties.AmmunitionType = ItemManager.Item.WeaponProperties.AmmunitionTypes.None
                        cb_MeleeDamageType.Enabled = True
                End Select
            End If
        End If
    End Sub

    Private Sub nup_CloseCombat_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nup_CloseCombat.ValueChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                ' A rating is stored as rating times 20 in both accuracy and damage. For example,
                ' 4 gives 80. UpdateTabPages reverses this with integer division by 20.
                WeaponProperties.AccuracyClose = nup_CloseCombat.Value * 20
                WeaponProperties.DamageClose = nup_CloseCombat.Value * 20
            End If
        End If
    End Sub

    Private Sub nup_Assault_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nup_Assault.ValueChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                ' Near accuracy and damage use the same times-20 scale, so an assault rating of 2
                ' stores 40 in each.
                WeaponProperties.AccuracyNear = nup_Assault.Value * 20
                WeaponProperties.DamageNear = nup_Assault.Value * 20
            End If
        End If
    End Sub

    Private Sub nup_Sniping_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nup_Sniping.ValueChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                ' Far accuracy and damage use the same times-20 scale. UpdateTabPages can raise
                ' this handler when it resets nup_Sniping for melee weapons.
                WeaponProperties.AccuracyFar = nup_Sniping.Value * 20
                WeaponProperties.DamageFar = nup_Sniping.Value * 20
            End If
        End If
    End Sub

    Private Sub cb_MeleeDamageType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cb_MeleeDamageType.SelectedIndexChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                ' The selected text must be a MeleeDamageTypes name. The value written here is
                ' what check_Ranged_CheckedChanged tests against None.
                WeaponProperties.MeleeDamageType = System.Enum.Parse(GetType(ItemManager.Item.WeaponProperties.MeleeDamageTypes), cb_MeleeDamageType.Text)
            End If
        End If
    End Sub

    Private Sub cb_WieldRating_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cb_WieldRating.SelectedIndexChanged
        If Not CurrentEditingItem Is Nothing Then
            Dim WeaponProperties As ItemManager.Item.WeaponProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)()

            If Not WeaponProperties Is Nothing Then
                ' Parses the combo box text as a WieldRatings name. Other text makes Enum.Parse
                ' throw.
                WeaponProperties.WieldRating = System.Enum.Parse(GetType(ItemManager.Item.WeaponProperties.WieldRatings), cb_WieldRating.Text)
            End If
        End If
    End Sub

End Class
