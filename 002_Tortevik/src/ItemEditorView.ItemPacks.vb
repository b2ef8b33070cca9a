Imports System.Reflection
Imports System.Globalization

Partial Public Class ItemEditorView
    Inherits UserControl

    ''' <summary>
    ''' The player's own custom items, written by Save changes and read back when the editor is
    ''' created.
    ''' </summary>
    Private ReadOnly Property CustomItemsFile As String
        Get
            Return DataManager.GameUserDataPath & "\Custom\custom_items.xml"
        End Get
    End Property

    ''' <summary>
    ''' The designer's components, MedicineTimer among them, go with the editor.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' lv_Items is owner-drawn: each row is its check box and name, white when the item is used
    ''' by the game and grey when not, on a highlight while selected.
    ''' </summary>
    Private Sub ItemListDrawItem(sender As Object, e As DrawListViewItemEventArgs)
        e.Graphics.FillRectangle(If(e.Item.Selected, Brushes.DimGray, Brushes.Black), e.Bounds)
        CheckBoxRenderer.DrawCheckBox(e.Graphics, New Point(e.Bounds.X + 2, e.Bounds.Y + (e.Bounds.Height - 13) \ 2),
                                      If(e.Item.Checked, VisualStyles.CheckBoxState.CheckedNormal, VisualStyles.CheckBoxState.UncheckedNormal))
        TextRenderer.DrawText(e.Graphics, e.Item.Text, lv_Items.Font, New Rectangle(e.Bounds.X + 18, e.Bounds.Y, e.Bounds.Width - 18, e.Bounds.Height),
                              If(e.Item.Checked, Color.White, Color.Gray), TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' Writes an item pack: the root ZafehouseDiariesItemPack carries the pack name in n, and
    ''' each item is an item element holding its saved values, one child per item property (the
    ''' primary one first, so it stays primary on import) and one rule child per distribution
    ''' rule. With no file name every listed item goes to the player's custom items file;
    ''' otherwise only the checked ones are exported.
    ''' </summary>
    Private Sub ExportItems(fileName As String, packName As String)
        Dim XmlDoc As New Xml.XmlDocument()
        Dim Root As Xml.XmlElement = XmlDoc.AppendChild(XmlDoc.CreateElement("ZafehouseDiariesItemPack"))
        Root.SetAttribute("n", packName)

        For Each ListItem As ListViewItem In lv_Items.Items
            If fileName Is Nothing OrElse ListItem.Checked Then
                Dim Item As ItemManager.Item = ListItem.Tag
                Item.IsActiveCustom = ListItem.Checked
                Dim ItemNode As Xml.XmlElement = Root.AppendChild(XmlDoc.CreateElement("item"))
                WriteItemValues(ItemNode, Item)
                For Each Prop As ItemManager.Item.ItemProperty In Item.Properties.Values.OrderBy(Function(p) p IsNot Item.GetProperty(Item.PrimaryItemType))
                    WriteItemValues(ItemNode.AppendChild(XmlDoc.CreateElement(Prop.GetType.Name)), Prop)
                Next
                For Each Rule As ItemManager.Item.ItemDistributionRule In Item.DistributionRules
                    Dim RuleNode As Xml.XmlElement = ItemNode.AppendChild(XmlDoc.CreateElement("rule"))
                    WriteItemValues(RuleNode, Rule)
                    For Each v As ItemManager.Item.ItemDistributionRule.GameItemVisibility In [Enum].GetValues(GetType(ItemManager.Item.ItemDistributionRule.GameItemVisibility))
                        RuleNode.SetAttribute(v.ToString, Rule(v).ToString)
                    Next
                Next
            End If
        Next

        If fileName Is Nothing Then
            fileName = CustomItemsFile
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
        End If
        XmlDoc.Save(fileName)
    End Sub

    ''' <summary>
    ''' Reads an item pack written by ExportItems into the custom items. Items take the pack's
    ''' name as their source pack, or keep their own when the pack has none (the player's custom
    ''' items file). An item whose name or plural name is already used by a custom item is left
    ''' out and listed in DuplicateItemsInImport. With no file name the player's custom items
    ''' file is read, if it exists.
    ''' </summary>
    Friend Sub ImportItems(fileName As String)
        DuplicateItemsInImport.Clear()
        If fileName Is Nothing Then
            fileName = CustomItemsFile
            If Not IO.File.Exists(fileName) Then Exit Sub
        End If
        Dim PackName As String = GetItemPackName(fileName)
        Dim XmlDoc As New Xml.XmlDocument()
        XmlDoc.XmlResolver = Nothing
        XmlDoc.Load(fileName)

        For Each ItemNode As Xml.XmlElement In XmlDoc.DocumentElement.SelectNodes("item")
            Dim Item As New ItemManager.Item
            ReadItemValues(ItemNode, Item)
            For Each Child As Xml.XmlElement In ItemNode.ChildNodes
                If Child.Name = "rule" Then
                    Dim Rule As New ItemManager.Item.ItemDistributionRule
                    ReadItemValues(Child, Rule)
                    For Each v As ItemManager.Item.ItemDistributionRule.GameItemVisibility In [Enum].GetValues(GetType(ItemManager.Item.ItemDistributionRule.GameItemVisibility))
                        Rule(v) = [Enum].Parse(GetType(ItemManager.Item.ItemDistributionRule.GameItemVisibilityWeight), Child.GetAttribute(v.ToString))
                    Next
                    Item.DistributionRules.Add(Rule)
                    If Rule.UseLocationOverride Then Item.ItemRules(Rule.SingleLocationOverride) = Rule.ItemRarity
                Else
                    Dim Prop As Object = Activator.CreateInstance(GetType(ItemManager.Item).GetNestedType(Child.Name))
                    ReadItemValues(Child, Prop)
                    ItemManager.InitialiseVariableIntegersForObject(Prop)
                    Item.AddProperty(Prop)
                End If
            Next

            Dim IsDuplicate As Boolean = False
            For Each Existing As ItemManager.Item In CustomItems
                Dim Names() As String = {Existing.Name.ToLower, Existing.PluralName.ToLower}
                If Names.Contains(Item.Name.ToLower) Or Names.Contains(Item.PluralName.ToLower) Then IsDuplicate = True
            Next
            If IsDuplicate Then
                DuplicateItemsInImport.Add(Item.Name & " / " & Item.PluralName)
                Continue For
            End If

            If PackName.Length > 0 Then Item.ItemSourcePack = PackName
            If Not String.IsNullOrEmpty(Item.ItemSourcePack) Then
                If Not ItemPacks.ContainsKey(Item.ItemSourcePack) Then ItemPacks.Add(Item.ItemSourcePack, New ItemManager.ItemCollection)
                ItemPacks(Item.ItemSourcePack).AddOne(Item)
            End If
            CustomItems.AddOne(Item)
        Next

        UpdateSourceFilters()
        UpdateItemList()
    End Sub

    ''' <summary>
    ''' Writes an object's plain values as attributes: those marked Save on items and item
    ''' properties, every writable one on distribution rules. Values left as Nothing are skipped.
    ''' </summary>
    Private Sub WriteItemValues(node As Xml.XmlElement, obj As Object)
        For Each p As PropertyInfo In obj.GetType.GetProperties
            If p.CanWrite AndAlso p.GetIndexParameters.Length = 0 AndAlso (TypeOf obj Is ItemManager.Item.ItemDistributionRule OrElse p.IsDefined(GetType(Core.Save), True)) Then
                Dim Value As Object = p.GetValue(obj, Nothing)
                If TypeOf Value Is List(Of String) Then
                    node.SetAttribute(p.Name, String.Join("|", CType(Value, List(Of String))))
                ElseIf Value IsNot Nothing AndAlso (TypeOf Value Is String OrElse TypeOf Value Is ItemManager.VariableInteger OrElse Value.GetType.IsPrimitive OrElse Value.GetType.IsEnum) Then
                    node.SetAttribute(p.Name, Convert.ToString(Value, CultureInfo.InvariantCulture))
                End If
            End If
        Next
    End Sub

    Private Sub ReadItemValues(node As Xml.XmlElement, obj As Object)
        For Each Attribute As Xml.XmlAttribute In node.Attributes
            Dim p As PropertyInfo = obj.GetType.GetProperty(Attribute.Name)
            If p Is Nothing OrElse Not p.CanWrite Then Continue For
            Dim Value As Object
            If p.PropertyType Is GetType(ItemManager.VariableInteger) Then
                Value = New ItemManager.VariableInteger(CInt(Attribute.Value))
            ElseIf p.PropertyType.IsEnum Then
                Value = [Enum].Parse(p.PropertyType, Attribute.Value)
            ElseIf p.PropertyType Is GetType(List(Of String)) Then
                Value = New List(Of String)(Attribute.Value.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
            Else
                Value = Convert.ChangeType(Attribute.Value, p.PropertyType, CultureInfo.InvariantCulture)
            End If
            p.SetValue(obj, Value, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Keeps the treated injuries in step with the check boxes of lb_Injuries.
    ''' </summary>
    Private Sub MedicineTimer_Tick(sender As Object, e As EventArgs) Handles MedicineTimer.Tick
        UpdateInjuries()
    End Sub

    ''' <summary>
    ''' Sets every location's rarity combo box, and so its override rule, to the chosen rarity.
    ''' </summary>
    Private Sub cb_SetRarityAll_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_SetRarityAll.SelectedIndexChanged
        If CurrentEditingItem Is Nothing Then Exit Sub
        For Each Rarity As Control In tp_General.Controls
            If TypeOf Rarity Is ComboBox AndAlso TypeOf Rarity.Tag Is LocationManager.LocationTypes Then Rarity.Text = cb_SetRarityAll.Text
        Next
    End Sub

    ''' <summary>
    ''' A tool only has no weapon properties. Unticking gives it new ones with the same defaults
    ''' as a new tool.
    ''' </summary>
    Private Sub check_ToolOnly_CheckedChanged(sender As Object, e As EventArgs) Handles check_ToolOnly.CheckedChanged
        If CurrentEditingItem Is Nothing OrElse UpdatingControls Then Exit Sub
        If check_ToolOnly.Checked Then
            CurrentEditingItem.RemoveProperty(ItemManager.Item.GameItemTypes.Weapon)
        ElseIf CurrentEditingItem.GetProperty(Of ItemManager.Item.WeaponProperties)() Is Nothing Then
            Dim Weapon As Object = New ItemManager.Item.WeaponProperties()
            ItemManager.InitialiseVariableIntegersForObject(Weapon)
            Weapon.MaxTargets = 1
            Weapon.MeleeDamageType = ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing
            CurrentEditingItem.AddProperty(Weapon)
        End If
        UpdateEditorControls(CurrentEditingItem)
    End Sub

End Class
