Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The custom editor: photos and jobs through ContentManagerView, items through ItemEditorView.
''' </summary>
<Collection("Game state")>
Public Class EditorTests

    ''' <summary>
    ''' Instance and Static together with Public and NonPublic let Member and Run reach a view's
    ''' private controls and a class's shared fields with the same flags.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>A control, field or property of the program that the tests may not name.</summary>
    Friend Shared Function Member(o As Object, name As String) As Object
        Dim t As Type = If(TypeOf o Is Type, o, o.GetType)
        Dim target As Object = If(TypeOf o Is Type, Nothing, o)
        Dim p As PropertyInfo = t.GetProperty(name, Flags)
        Return If(p IsNot Nothing, p.GetValue(target, Nothing), t.GetField(name, Flags).GetValue(target))
    End Function

    ''' <summary>
    ''' Calls a method by name, using the same Type-or-object rule as Member. Invoke returns the
    ''' method's result, or Nothing for a Sub. GetMethod looks up by name alone, so an overloaded
    ''' name raises AmbiguousMatchException.
    ''' </summary>
    Friend Shared Function Run(o As Object, name As String, ParamArray args() As Object) As Object
        Dim t As Type = If(TypeOf o Is Type, o, o.GetType)
        Return t.GetMethod(name, Flags).Invoke(If(TypeOf o Is Type, Nothing, o), args)
    End Function

    ''' <summary>
    ''' Each call resets the shared custom-content state before a view is built, so a test sees only
    ''' what it makes itself.
    ''' </summary>
    Private Shared Function NewContentManager() As ContentManagerView
        ' A fresh random temp folder per view keeps one test's saved photos and jobs out of the
        ' next.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        DataManager.GameUserDataPath = folder
        ' The content folder is a non-public shared field, so it is set through reflection with a
        ' Nothing target.
        GetType(CustomContentManager).GetField("CustomContentPath", Flags).SetValue(Nothing, folder)
        CustomContentManager.CustomAssets.Clear()
        CustomContentManager.CustomOccupations.Clear()
        ' Barricade is the only task, so it is the one the job test ticks and reads back as an
        ' override.
        CustomContentManager.TaskList = New Dictionary(Of String, TaskManager.Task) From {{"Barricade", New TaskManager.Task}}
        ' The view is built last, after its paths and lists have been reset.
        Return New ContentManagerView
    End Function

    <Fact>
    Public Sub PhotoOptionsAreSavedToElementsAndReadBack()
        Dim view = NewContentManager()
        ' The element exists before Show, so the list box can select it by its Filename.
        Dim element As CustomContentManager.CustomContentElement = CustomContentManager.AddNewCustomAsset(Nothing, "")
        view.Show()
        CType(Member(view, "lb_Photos"), ListBox).SelectedItem = element.Filename
        CType(Member(view, "tb_Text"), TextBox).Text = "Jane, Doe"
        CType(Member(view, "cb_Use"), ComboBox).SelectedIndex = 1
        CType(Member(view, "cb_Gender"), ComboBox).SelectedItem = "Female"
        CType(Member(view, "btn_Save"), Button).PerformClick()
        view.Dispose()

        ' Clearing the in-memory assets and reading the folder again tests what was written to
        ' disk. The comma typed in the name is expected to be gone, and the Occupation that was
        ' never chosen reads back as Random.
        CustomContentManager.CustomAssets.Clear()
        Run(GetType(CustomContentManager), "ReadInCustomElements")
        Dim readBack = CustomContentManager.CustomAssets(element.Filename)
        Assert.Equal("Jane Doe", readBack.AssociatedText)
        Assert.Equal("Female", readBack.Options("Gender"))
        Assert.Equal("Random", readBack.Options("Occupation"))
        Assert.True(readBack.Options.ContainsKey("UseEveryGame"))
        ' One element marked for every game is enough for the availability check to report
        ' MustUse.
        Assert.Equal(CustomContentManager.AvailableState.MustUse, CustomContentManager.AreCustomSurvivorsAvailable())
    End Sub

    <Fact>
    Public Sub ARandomFirstNameRepeatsOnceEveryOneOfThatSexIsTaken()
        ' Without the game's data the name lists announce their failure in a message box.
        Dim dismiss = DebugTests.DismissMessageBoxes()
        ' The call that may raise the message box sits between DismissMessageBoxes and the Dispose
        ' that ends the dismissal.
        RandomNameGenerator.CustomNames.Clear()
        dismiss.Dispose()
        Dim pools = {RandomNameGenerator.RandomFirstNamesF, RandomNameGenerator.RandomLastNames, RandomNameGenerator.GeneratedNames}
        ' Copies are taken with ToList before clearing. Finally puts them back into the same list
        ' objects, so the shared pools are restored in place for later tests.
        Dim saved = pools.Select(Function(p) p.ToList).ToArray
        Try
            For Each p In pools
                p.Clear()
                ' Each pool ends with one name, Lee for last names and Ann for the others. Ann is
                ' then both the only female first name and already among the generated names.
                p.Add(If(p Is RandomNameGenerator.RandomLastNames, "Lee", "Ann"))
            Next
            ' Every female first name has already been generated, and GenerateName is still
            ' expected to give Ann.
            Assert.Equal("Ann", RandomNameGenerator.GenerateName(False))
            Dim custom As New SurvivorManager.Survivor With {.Gender = SurvivorManager.Gender.Female}
            ' A survivor set as female draws from the same one-name pool and is expected to get
            ' Ann too.
            SurvivorManager.GenerateNameForSurvivor(custom, True, False)
            Assert.Equal("Ann", custom.FirstName)
        Finally
            For i = 0 To pools.Length - 1
                pools(i).Clear()
                pools(i).AddRange(saved(i))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub CustomJobSavedToCustomJobsBecomesAnOccupation()
        Dim view = NewContentManager()
        view.Show()
        CType(Member(view, "btn_NewJob"), Button).PerformClick()
        CType(Member(view, "tb_JobTitle"), TextBox).Text = "Blacksmith"
        ' Five stars on the ticked task, item 0, are what the read-back expects as the Barricade
        ' override.
        CType(Member(view, "nup_TaskStars"), NumericUpDown).Value = 5
        CType(Member(view, "clb_Tasks"), CheckedListBox).SetItemChecked(0, True)
        CType(Member(view, "btn_Save"), Button).PerformClick()
        view.Dispose()

        ' Both stores are cleared, so the job found below can only come from the file that
        ' ReadInCustomJobs reads and LoadCustomJobs then turns into an occupation.
        CustomContentManager.CustomOccupations.Clear()
        SurvivorManager.OccupationsDatabase.Clear()
        Run(GetType(CustomContentManager), "ReadInCustomJobs")
        SurvivorManager.LoadCustomJobs()
        Dim job = SurvivorManager.OccupationsDatabase("Blacksmith")
        Assert.True(job.IsCustom)
        Assert.False(job.ExcludeFromGame)
        Assert.Equal(5, job.TaskOverrides("Barricade"))
    End Sub

    ''' <summary>
    ''' An item editor on a form, with a new item made through New item and its dialog's type button.
    ''' </summary>
    Private Shared Function EditorWithNewItem(typeButton As String) As ItemEditorView
        Dim editor As New ItemEditorView
        ' The host form, sized to the editor, gives it a window to be shown in.
        Dim host As New Form With {.ClientSize = editor.Size}
        host.Controls.Add(editor)
        host.Show()
        ' The timer is started before btn_NewItem is clicked. While the New item dialog is open,
        ' each 50 ms tick looks through the open forms. On finding the dialog it stops the timer,
        ' so only one click is made, and presses the requested type button.
        Dim chooser As New Timer With {.Interval = 50}
        AddHandler chooser.Tick, Sub()
                                     For Each f As Form In Application.OpenForms
                                         If TypeOf f Is NewItemDialog Then chooser.Stop() : CType(Member(f, typeButton), Button).PerformClick() : Exit For
                                     Next
                                 End Sub
        chooser.Start()
        ' After this click, the item the dialog made is CustomItems(0).
        CType(Member(editor, "btn_NewItem"), Button).PerformClick()
        Return editor
    End Function

    <Fact>
    Public Sub NewWeaponExportedAsPackImportsBackTheSame()
        Dim editor = EditorWithNewItem("btn_Weapon")
        CType(Member(editor, "tb_ItemName"), TextBox).Text = "Test spear"
        CType(Member(editor, "tb_ItemNamePlural"), TextBox).Text = "Test spears"
        CType(Member(editor, "nup_CloseCombat"), NumericUpDown).Value = 4
        ' The original item is kept so its distribution rules can be compared with the imported
        ' copy, which comes from the file alone.
        Dim made As ItemManager.Item = CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0)
        Dim file As String = IO.Path.GetTempFileName()
        ' Writes the one custom item to the temp file under the pack name that the import is
        ' expected to return as ItemSourcePack.
        Run(editor, "ExportItems", file, "Spear pack")

        Dim other As New ItemEditorView
        ' The same file is imported twice. The second pass adds nothing, leaving one item, and
        ' records its name once in DuplicateItemsInImport.
        Run(other, "ImportItems", file)
        Run(other, "ImportItems", file)
        Dim imported As ItemManager.ItemCollection = Member(other, "CustomItems")
        Assert.Equal(1, imported.Count)
        Assert.Single(CType(Member(other, "DuplicateItemsInImport"), List(Of String)))
        Dim item = imported(0)
        Assert.Equal("Test spears", item.PluralName)
        Assert.Equal("Spear pack", item.ItemSourcePack)
        Assert.Equal(ItemManager.Item.GameItemTypes.Weapon, item.PrimaryItemType)
        Dim weapon = item.GetProperty(Of ItemManager.Item.WeaponProperties)()
        ' The accuracy and the Crushing damage are not set above; they are what the new weapon is
        ' expected to carry through the export.
        Assert.Equal(80, weapon.AccuracyClose.Value)
        Assert.Equal(ItemManager.Item.WeaponProperties.MeleeDamageTypes.Crushing, weapon.MeleeDamageType)
        Assert.Equal(made.DistributionRules.Count, item.DistributionRules.Count)
        Assert.Equal(made.DistributionRules(0).ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden),
                     item.DistributionRules(0).ItemVisibilities(ItemManager.Item.ItemDistributionRule.GameItemVisibility.Hidden))
    End Sub

    <Fact>
    Public Sub SettingRarityForAllLocationsSetsEveryLocation()
        Dim editor = EditorWithNewItem("btn_Weapon")
        CType(Member(editor, "cb_SetRarityAll"), ComboBox).SelectedItem = "Rare"
        Dim item As ItemManager.Item = CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0)
        ' Choosing one rarity for all makes a rule for each location type but three, and every
        ' rule is Rare.
        Assert.Equal([Enum].GetValues(GetType(LocationManager.LocationTypes)).Length - 3, item.DistributionRules.Count)
        Assert.All(item.DistributionRules, Sub(r) Assert.Equal(ItemManager.Item.ItemDistributionRule.Rarity.Rare, r.ItemRarity))
    End Sub

    <Fact>
    Public Sub NewToolsToolOnlyBoxSwitchesItsWeaponPart()
        Dim editor = EditorWithNewItem("btn_Tool")
        Dim item As ItemManager.Item = CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0)
        ' The item is read once, and the checks see that same object change, so the box edits the
        ' item in place.
        CType(Member(editor, "check_ToolOnly"), CheckBox).Checked = True
        Assert.Null(item.GetProperty(Of ItemManager.Item.WeaponProperties)())
        CType(Member(editor, "check_ToolOnly"), CheckBox).Checked = False
        Assert.NotNull(item.GetProperty(Of ItemManager.Item.WeaponProperties)())
    End Sub

    <Fact>
    Public Sub NewWeaponTickedRangedTakesAmmunitionAndUntickedIsMeleeAgain()
        Dim editor = EditorWithNewItem("btn_Weapon")
        Dim weapon = CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0).GetProperty(Of ItemManager.Item.WeaponProperties)()
        Dim ranged As CheckBox = Member(editor, "check_Ranged")
        ranged.Checked = True
        CType(Member(editor, "cb_Ammunition"), ComboBox).SelectedItem = "Shotgun"
        ' Ticking Ranged clears the melee type and takes the ammunition from the combo box.
        ' Unticking gives back some melee type, whichever it is, and clears the ammunition.
        Assert.Equal(ItemManager.Item.WeaponProperties.MeleeDamageTypes.None, weapon.MeleeDamageType)
        Assert.Equal(ItemManager.Item.WeaponProperties.AmmunitionTypes.Shotgun, weapon.AmmunitionType)
        ranged.Checked = False
        Assert.NotEqual(ItemManager.Item.WeaponProperties.MeleeDamageTypes.None, weapon.MeleeDamageType)
        Assert.Equal(ItemManager.Item.WeaponProperties.AmmunitionTypes.None, weapon.AmmunitionType)
    End Sub

    ''' <summary>Save changes writes the custom items file, which the editor made at the next start reads.</summary>
    <Fact>
    Public Sub SavedMedicineKeepsItsInjuriesAfterARestart()
        ' A new user data path keeps this run's saved custom items apart from any earlier file.
        DataManager.GameUserDataPath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Dim editor = EditorWithNewItem("btn_Medicine")
        CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0).GetProperty(Of ItemManager.Item.MedicineProperties)().TreatsInjuries.AddRange({"broken arm", "burn"})
        ' Passing Nothing as the file, rather than a path, is what sends the export to the custom
        ' items file.
        Run(editor, "ExportItems", Nothing, "")

        Dim other As New ItemEditorView
        ' CType(Nothing, String) makes one String argument. A bare Nothing would be taken as the
        ' ParamArray itself, passing no arguments at all.
        Run(other, "ImportItems", CType(Nothing, String))
        Dim medicine = CType(Member(other, "CustomItems"), ItemManager.ItemCollection)(0).GetProperty(Of ItemManager.Item.MedicineProperties)()
        Assert.Equal({"broken arm", "burn"}, medicine.TreatsInjuries)
    End Sub

    ''' <summary>The scripts' items, which the first game loaded, stay for the next when the custom items are saved.</summary>
    <Fact>
    Public Sub SavingCustomItemsKeepsTheBuiltInItems()
        Dim builtIn As New ItemManager.Item("9mm round", "9mm rounds") With {.IsBuiltIn = True}
        ' A built-in item goes into the shared database first; RefreshCustomItems must then add
        ' the custom item without dropping it.
        ItemManager.ItemDatabase.AddOne(builtIn)
        Dim editor = EditorWithNewItem("btn_Weapon")
        editor.RefreshCustomItems()
        Assert.Contains(builtIn, ItemManager.ItemDatabase)
        Assert.Contains(CType(Member(editor, "CustomItems"), ItemManager.ItemCollection)(0), ItemManager.ItemDatabase)
    End Sub

End Class
