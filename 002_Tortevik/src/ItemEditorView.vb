' Edits item definitions in a user control. On load it fills combo boxes from enums and builds
' per-location rarity combos and per-property numeric controls for tools at runtime. It then hides
' every property tab and lists custom items, filtered by type and source pack.
' UpdateEditorControls makes an item the current one, re-adds only the tab pages whose property
' objects that item has, and then calls UpdateTabPages. The tab page fields keep the pages alive
' while they are out of the tab control, and UpdatingControls blocks nested refreshes while
' controls are being filled.
Imports System.Reflection

Partial Public Class ItemEditorView
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents check_ToolOnly As System.Windows.Forms.CheckBox
    Friend WithEvents lbl_AmmoHelp As System.Windows.Forms.Label
    Friend WithEvents cb_SetRarityAll As System.Windows.Forms.ComboBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents MedicineTimer As System.Windows.Forms.Timer
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label

    Public ParentControl As Main = Nothing
    Public ContentManagerWindow As ContentManagerView = Nothing
    Private BuiltInItems As New ItemManager.ItemCollection
    Private CustomItems As New ItemManager.ItemCollection
    ''' <summary>
    ''' Keys become the source filter entries after "All items", and UpdateItemList compares the
    ''' selected text with each item's ItemSourcePack.
    ''' </summary>
    Private ItemPacks As New Dictionary(Of String, ItemManager.ItemCollection)
    ''' <summary>
    ''' Set by UpdateEditorControls and left unchanged when it is given Nothing.
    ''' </summary>
    Private CurrentEditingItem As ItemManager.Item = Nothing
    Private CurrentSelectedListViewItem As ListViewItem = Nothing
    ''' <summary>
    ''' Captured before the tab pages are rebuilt, so it refers to the page that was showing for the
    ''' previous item.
    ''' </summary>
    Private LastActiveTabPage As ZafehouseTabPage = Nothing
    ''' <summary>
    ''' Starts at the same 0.2 that Load writes to ItemManager.CustomMedicineEffectiveness.
    ''' </summary>
    Dim MedicineEffectiveness As Single = 0.2F
    ''' <summary>
    ''' Maps display labels to minutes: "1 week" is 7*24*60 = 10080, "A month" is 28 days (40320)
    ''' and "A year" is 365 days (525600). Load adds the keys in enumeration order, so "None" (0)
    ''' sits at index 0 and is selected by default.
    ''' </summary>
    Private ZombieSuppressLevels As New Dictionary(Of String, Integer) From {
        {"None", 0},
        {"1 hour", 60},
        {"4 hours", 240},
        {"6 hours", 360},
        {"8 hours", 480},
        {"12 hours", 720},
        {"24 hours", 1440},
        {"48 hours", 2880},
        {"72 hours", 4320},
        {"1 week", 10080},
        {"2 weeks", 20160},
        {"3 weeks", 30240},
        {"A month", 40320},
        {"A year", 525600}}
    ''' <summary>
    ''' Field initializers run before the constructor body calls InitializeComponent, so these
    ''' references are only made valid by the reassignment in Load.
    ''' </summary>
    Private GeneralTabPage As ZafehouseTabPage = tp_General
    Private WeaponTabPage As ZafehouseTabPage = tp_Weapon
    Private ToolTabPage As ZafehouseTabPage = tp_Tool
    Private FoodTabPage As ZafehouseTabPage = tp_Food
    Private MedicineTabPage As ZafehouseTabPage = tp_Medicine
    Private ProtectionGearTabPage As ZafehouseTabPage = tp_ProtectionGear

    Public Sub New()
        InitializeComponent()
        ' Double-buffered user painting, so redraws of the control are drawn off-screen before
        ' being shown.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Private Sub ItemEditorView_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The list view's rows are drawn by ItemListDrawItem.
        AddHandler lv_Items.DrawItem, AddressOf Me.ItemListDrawItem

        cb_SourceFilter.SelectedIndex = 0
        cb_TypeFilter.SelectedIndex = 0
        PopulateComboBoxFromEnum(cb_Weight, GetType(ItemManager.Item.GameItemWeights))
        PopulateComboBoxFromEnum(cb_Value, GetType(ItemManager.Item.GameItemValues))
        PopulateComboBoxFromEnum(cb_NoiseOnUse, GetType(MapManager.Loudness))
        PopulateComboBoxFromEnum(cb_Ammunition, GetType(ItemManager.Item.WeaponProperties.AmmunitionTypes))
        PopulateComboBoxFromEnum(cb_MeleeDamageType, GetType(ItemManager.Item.WeaponProperties.MeleeDamageTypes))
        PopulateComboBoxFromEnum(cb_ReloadSpeed, GetType(ItemManager.Item.WeaponProperties.ReloadSpeeds))
        PopulateComboBoxFromEnum(cb_WieldRating, GetType(ItemManager.Item.WeaponProperties.WieldRatings))
        PopulateComboBoxFromEnum(cb_WornOnBody, GetType(ItemManager.Item.BodyLocations))
        PopulateComboBoxFromEnum(cb_FoodType, GetType(ItemManager.Item.FoodProperties.FoodTypes))
        PopulateComboBoxFromEnum(cb_SetRarityAll, GetType(ItemManager.Item.ItemDistributionRule.Rarity))
        For Each z As String In ZombieSuppressLevels.Keys
            cb_ZombieSuppress.Items.Add(z)
        Next
        cb_ZombieSuppress.SelectedIndex = 0
        cb_PainSuppress.SelectedIndex = 0

        ' Removes chosen enum names after population; melee damage loses both "None" and
        ' "Burning", and its selection is then reset to the new first entry.
        cb_MeleeDamageType.Items.Remove("None")
        cb_ReloadSpeed.Items.Remove("Average")
        cb_WornOnBody.Items.Remove("None")
        cb_Value.SelectedIndex = 0
        cb_MeleeDamageType.Items.Remove("Burning")
        cb_MeleeDamageType.SelectedIndex = 0

        ConfigureToolPropertiesPage()
        ConfigureLocationRarities()
        ConfigureMedicinePropertiesPage()

        ' Takes the page references while the pages still exist and before Clear removes them from
        ' the tab control; without this the Add and Remove calls in UpdateEditorControls would
        ' work with the values captured by the field initializers.
        GeneralTabPage = tp_General : WeaponTabPage = tp_Weapon : ToolTabPage = tp_Tool : FoodTabPage = tp_Food : ProtectionGearTabPage = tp_ProtectionGear : MedicineTabPage = tp_Medicine
        ' No property pages show until UpdateEditorControls adds the ones that apply to an item.
        tc_Properties.TabPages.Clear()
        UpdateItemList()
        ItemManager.CustomMedicineEffectiveness = 0.2F

        ' Runs last so the labels and combo boxes created at runtime above also get the font fix.
        InterfaceManager.ApplyFontFixToControl(Me)
    End Sub

    Private Sub UpdateSourceFilters()
        ' Index 0 must stay "All items", because UpdateItemList treats SelectedIndex 0 as no
        ' source filtering.
        cb_SourceFilter.Items.Clear()
        cb_SourceFilter.Items.Add("All items")
        For Each p As String In ItemPacks.Keys
            cb_SourceFilter.Items.Add(p)
        Next
        cb_SourceFilter.SelectedIndex = 0
    End Sub

    'Populates the UI for rarity changes for all of the location types
    Private Sub ConfigureLocationRarities()
        PopulateComboBoxFromEnum(cb_RarityTemplate, GetType(ItemManager.Item.ItemDistributionRule.Rarity))
        ' Layout starts at the template label and fills columns top to bottom.
        Dim Location As New Point(lbl_RarityLabel.Location.X, lbl_RarityLabel.Location.Y)
        For Each l As LocationManager.LocationTypes In [Enum].GetValues(GetType(LocationManager.LocationTypes))
            Select Case l
                ' These location types get no rarity control.
                Case LocationManager.LocationTypes.Prison, LocationManager.LocationTypes.Farm, LocationManager.LocationTypes.Compound     'Don't want this in the rarities
                Case Else
                    ' Inserts a space before a capital that follows a lowercase letter, or before
                    ' a capital (not at the start) that begins a lowercase run, so "ABCHouse"
                    ' becomes "ABC House".
                    Dim LocationName As String = System.Text.RegularExpressions.Regex.Replace(l.ToString, "((?<=\p{Ll})\p{Lu})|((?!\A)\p{Lu}(?>\p{Ll}))", " $0")  'Insert spaces before caps
                    Dim LabelControl As New Label
                    tp_General.Controls.Add(LabelControl)
                    LabelControl.ForeColor = lbl_RarityLabel.ForeColor
                    LabelControl.BackColor = lbl_RarityLabel.BackColor
                    LabelControl.Font = lbl_RarityLabel.Font
                    LabelControl.AutoSize = True

                    Dim NewRarityComboBox As New ComboBox
                    tp_General.Controls.Add(NewRarityComboBox)
                    PopulateComboBoxFromEnum(NewRarityComboBox, GetType(ItemManager.Item.ItemDistributionRule.Rarity))
                    NewRarityComboBox.ForeColor = cb_RarityTemplate.ForeColor
                    NewRarityComboBox.BackColor = cb_RarityTemplate.BackColor
                    NewRarityComboBox.Font = cb_RarityTemplate.Font
                    NewRarityComboBox.DropDownStyle = cb_RarityTemplate.DropDownStyle
                    NewRarityComboBox.Size = cb_RarityTemplate.Size
                    LabelControl.Text = "Rarity: " & LocationName
                    NewRarityComboBox.SelectedIndex = 0
                    LabelControl.Location = Location
                    ' The label sits 16 pixels above its combo box; with the 32 added below, each
                    ' pair takes 48 pixels.
                    Location.Y += 16
                    NewRarityComboBox.Location = Location
                    ' The shared LocationRarityChanged handler reads the location type from the
                    ' Tag to know which location was changed.
                    NewRarityComboBox.Tag = l
                    NewRarityComboBox.BringToFront()
                    AddHandler NewRarityComboBox.SelectedIndexChanged, AddressOf Me.LocationRarityChanged

                    Location.Y += 32       'Vertical separation
                    ' Wraps to a new column 144 pixels to the right when the next pair would reach
                    ' the page bottom. Example: starting at Y=10 on a 200-pixel page, pairs start
                    ' at 10, 58, 106 and 154; then Y becomes 202, 202+32 >= 200, so Y resets to 10
                    ' and X moves right, giving four pairs per column.
                    If Location.Y + 32 >= lbl_RarityLabel.Parent.Height Then Location.Y = lbl_RarityLabel.Location.Y : Location.X += 144
            End Select
        Next
    End Sub

    'Populates the tool page with numeric up/downs for all adjustable numeric values
    Private Sub ConfigureToolPropertiesPage()
        Dim Location As New Point(lbl_LabelTemplate.Location.X, lbl_LabelTemplate.Location.Y)
        Dim controlType As Type = GetType(ItemManager.Item.ToolProperties)
        ' Uses reflection, so only properties marked with VisibleToItemEditor (inherited
        ' attributes count) get a label and numeric control.
        For Each p As PropertyInfo In controlType.GetProperties
            If p.IsDefined(GetType(VisibleToItemEditor), True) Then
                Dim name As String = ItemManager.GetRealNameForProperty(p)
                Dim NewLabel As New Label
                tp_Tool.Controls.Add(NewLabel)
                NewLabel.ForeColor = lbl_LabelTemplate.ForeColor
                NewLabel.BackColor = lbl_LabelTemplate.BackColor
                NewLabel.Font = lbl_LabelTemplate.Font
                NewLabel.AutoSize = True

                Dim NewNud As New NumericUpDown
                tp_Tool.Controls.Add(NewNud)
                NewNud.Minimum = nup_NumericTemplate.Minimum : NewNud.Maximum = nup_NumericTemplate.Maximum
                ' Overrides the template range for this one property, limiting it to 0..100.
                If p.Name = "CarryingCapacityBonus" Then NewNud.Minimum = 0 : NewNud.Maximum = 100
                NewNud.Value = nup_NumericTemplate.Value
                NewNud.Size = nup_NumericTemplate.Size
                NewLabel.Text = name & ":"
                NewLabel.Location = Location
                Location.Y += 16
                NewNud.Location = Location
                ' Holds the PropertyInfo, so the shared ToolNumericValueChanged handler can tell
                ' which tool property the control edits.
                NewNud.Tag = p
                AddHandler NewNud.ValueChanged, AddressOf ToolNumericValueChanged
            End If
            ' Runs for every property, including unmarked ones, so Y moves down by 32 even where
            ' no control was placed.
            Location.Y += 32
        Next
    End Sub

    Private Sub ConfigureMedicinePropertiesPage()
        For Each i As SurvivorManager.Injury In SurvivorManager.InjuryDatabase.Values
            ' The name is lowercased before the check, so "Amputated" entries of any case are left
            ' out.
            If Not i.Name.ToLower.StartsWith("amputated") Then lb_Injuries.Items.Add(i)
        Next
    End Sub

    'Populates a combobox with all the elements of an enumerated type. (Made to be reusable)
    Private Sub PopulateComboBoxFromEnum(c As ComboBox, enumType As Type)
        For Each value In [Enum].GetValues(enumType)
            ' Items are the enum member names as text, in the order GetValues returns them.
            c.Items.Add(value.ToString)
        Next
        ' Setting index 0 on an empty combo box throws, so the enum passed in must have at least
        ' one member.
        c.SelectedIndex = 0
    End Sub

    'Decides if an item is shown in the item list when starting an edit
    Private Function IsBuiltInItemValidForEdit(item As ItemManager.Item) As Boolean
        ' Rejects special items, ammunition, scrap and items whose SpecialUse is "vehicle part" in
        ' any letter case.
        Return Not (item.IsSpecial OrElse
                    item.PrimaryItemType = ItemManager.Item.GameItemTypes.Ammunition OrElse
                    item.PrimaryItemType = ItemManager.Item.GameItemTypes.Scrap OrElse
                    item.SpecialUse.ToLower = "vehicle part")
    End Function

    'Updates the visible list of items
    Private Sub UpdateItemList()
        ' Writes each row's checkbox back to its item before Clear discards the rows; without
        ' this, ticks made since the last refresh would be lost.
        For Each i As ListViewItem In lv_Items.Items
            Dim item As ItemManager.Item = i.Tag
            item.IsActiveCustom = i.Checked
        Next

        ' BeginUpdate and EndUpdate batch the redraw while rows are rebuilt.
        lv_Items.BeginUpdate()
        lv_Items.Clear()

        ' None with FilterProtectionGear False means "show all"; None with it True means
        ' "protection gear only", because that filter has no GameItemTypes value of its own.
        Dim TypeToShow As ItemManager.Item.GameItemTypes = ItemManager.Item.GameItemTypes.None
        Dim FilterProtectionGear As Boolean = False
        Select Case cb_TypeFilter.SelectedIndex
            Case 0      'All
            Case 1      'Weapons
                TypeToShow = ItemManager.Item.GameItemTypes.Weapon
            Case 2      'Tools
                TypeToShow = ItemManager.Item.GameItemTypes.Tool
            Case 3      'Food
                TypeToShow = ItemManager.Item.GameItemTypes.Food
            Case 4      'Medicine
                TypeToShow = ItemManager.Item.GameItemTypes.Medicine
            Case 5      'Furniture
                TypeToShow = ItemManager.Item.GameItemTypes.Furniture
            Case 6      'Protection gear
                TypeToShow = ItemManager.Item.GameItemTypes.None
                FilterProtectionGear = True
        End Select
        For Each Item As ItemManager.Item In CustomItems
            ' Example: with "Tools" selected, TypeToShow is Tool, the first two clauses are false,
            ' and only items whose PrimaryItemType is Tool pass.
            If (TypeToShow = ItemManager.Item.GameItemTypes.None And Not FilterProtectionGear) Or
               (TypeToShow = ItemManager.Item.GameItemTypes.None And FilterProtectionGear And IsProtectionGear(Item)) Or
               (Item.PrimaryItemType = TypeToShow) Then
                ' Once a pack is selected, items with no source pack are dropped, and the rest
                ' must match the pack name exactly.
                If cb_SourceFilter.SelectedIndex = 0 Or (cb_SourceFilter.SelectedIndex > 0 AndAlso Not String.IsNullOrEmpty(Item.ItemSourcePack) AndAlso cb_SourceFilter.Text = Item.ItemSourcePack) Then
                    Dim i As New ListViewItem(Item.Name)
                    i.Tag = Item
                    i.Checked = Item.IsActiveCustom
                    lv_Items.Items.Add(i)
                End If
            End If
        Next

        lv_Items.EndUpdate()
    End Sub

    'Recursively updates the values of the tab control for a specific item
    Private UpdatingControls As Boolean = False
    Private PreventRarityUpdate As Boolean = False
    Private DoValidationCheck As Boolean = False
    Private SuppressSelect As Boolean = False
    Private DuplicateItemsInImport As New List(Of String)

    Private Sub UpdateEditorControls(item As ItemManager.Item)
        ' A nested call made while the flag is set returns at once, so changes raised while this
        ' method fills controls cannot restart it.
        If UpdatingControls = True Then Exit Sub
        UpdatingControls = True

        ' With Nothing, no editor controls or tabs change and only the guard flag is reset at the
        ' end.
        If item IsNot Nothing Then
            CurrentEditingItem = item
            tc_Properties.Enabled = True
            LastActiveTabPage = tc_Properties.SelectedTab
            tb_ItemName.Text = CurrentEditingItem.Name
            tb_ItemNamePlural.Text = CurrentEditingItem.PluralName
            tb_ItemName.Enabled = True
            tb_ItemNamePlural.Enabled = True

            'Rebuilds the tab pages to show the ones that apply for this item
            If Not tc_Properties.TabPages.Contains(GeneralTabPage) Then tc_Properties.TabPages.Add(GeneralTabPage)
            ' Noise and the tool warning are reset first, then re-enabled only by the weapon or
            ' real-tool branches below.
            cb_NoiseOnUse.Enabled = False
            lbl_ToolWarning.Hide()
            If CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties) IsNot Nothing Then
                If Not tc_Properties.TabPages.Contains(WeaponTabPage) Then tc_Properties.TabPages.Add(WeaponTabPage)
                cb_NoiseOnUse.Enabled = True
                ' An item whose primary type is Tool but which has weapon properties cannot be
                ' switched to ranged and shows the tool warning.
                If CurrentEditingItem.PrimaryItemType = ItemManager.Item.GameItemTypes.Tool Then
                    check_Ranged.Enabled = False
                    lbl_ToolWarning.Show()
                Else
                    check_Ranged.Enabled = True
                End If
            ElseIf tc_Properties.TabPages.Contains(WeaponTabPage) Then
                tc_Properties.TabPages.Remove(WeaponTabPage)
            End If
            If CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties) IsNot Nothing Then
                Dim ToolProperties As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)
                ' Only when both protection bonuses are zero is this treated as a real tool.
                If ToolProperties.RangedProtectionBonus = 0 And ToolProperties.MeleeProtectionBonus = 0 Then 'Protection stuff uses toolproperty, but isn't an actual tool
                    If Not tc_Properties.TabPages.Contains(ToolTabPage) Then tc_Properties.TabPages.Add(ToolTabPage)
                    ' Ticked when the tool has no weapon properties.
                    check_ToolOnly.Checked = CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties) Is Nothing
                    cb_NoiseOnUse.Enabled = True
                End If
            ElseIf tc_Properties.TabPages.Contains(ToolTabPage) Then
                tc_Properties.TabPages.Remove(ToolTabPage)
            End If

            Dim ToolProps As ItemManager.Item.ToolProperties = CurrentEditingItem.GetProperty(Of ItemManager.Item.ToolProperties)
            If ToolProps IsNot Nothing Then
                ' The real-tool block above only adds the Tool page, so a Tool page left over from
                ' the previous item is removed here. Example: melee bonus 5 and ranged 0 shows
                ' Protection Gear and no Tool page; if a bonus is negative and neither is
                ' positive, neither page is shown.
                If ToolProps.RangedProtectionBonus > 0 Or ToolProps.MeleeProtectionBonus > 0 Then
                    If Not tc_Properties.TabPages.Contains(ProtectionGearTabPage) Then tc_Properties.TabPages.Add(ProtectionGearTabPage)
                    If tc_Properties.TabPages.Contains(ToolTabPage) Then tc_Properties.TabPages.Remove(ToolTabPage)
                ElseIf tc_Properties.TabPages.Contains(ProtectionGearTabPage) Then
                    tc_Properties.TabPages.Remove(ProtectionGearTabPage)
                End If
            ElseIf tc_Properties.TabPages.Contains(ProtectionGearTabPage) Then
                tc_Properties.TabPages.Remove(ProtectionGearTabPage)
            End If

            If CurrentEditingItem.GetProperty(Of ItemManager.Item.FoodProperties) IsNot Nothing Then
                If Not tc_Properties.TabPages.Contains(FoodTabPage) Then tc_Properties.TabPages.Add(FoodTabPage)
            ElseIf tc_Properties.TabPages.Contains(FoodTabPage) Then
                tc_Properties.TabPages.Remove(FoodTabPage)
            End If

            If CurrentEditingItem.GetProperty(Of ItemManager.Item.MedicineProperties) IsNot Nothing Then
                If Not tc_Properties.TabPages.Contains(MedicineTabPage) Then tc_Properties.TabPages.Add(MedicineTabPage)
            ElseIf tc_Properties.TabPages.Contains(MedicineTabPage) Then
                tc_Properties.TabPages.Remove(MedicineTabPage)
            End If


            ' Runs only after the page set matches the current item.
            UpdateTabPages()
        End If

        ' Cleared on every path, including when item is Nothing, so the next call is not blocked.
        UpdatingControls = False
    End Sub

End Class
