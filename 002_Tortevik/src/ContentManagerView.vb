''' <summary>
''' The custom content screen over CustomContentManager: the player's photos with the options
''' that GetCustomSurvivor and the location photos read, the custom jobs of custom_jobs.xml, and
''' the way to the item editor, which lies over this screen while it is open. Creating it reads
''' the saved custom items into the item database, so it is made once at the start and shown
''' for the custom editor; Return to menu hides it again.
''' </summary>
Public Class ContentManagerView

    ''' <summary>
    ''' The one item editor of this view. It is made with the view, added as a child control and
    ''' shown over the view's other controls by btn_ItemEditor.
    ''' </summary>
    Private ItemEditorWindow As New ItemEditorView
    ''' <summary>
    ''' Set while controls are filled from an element or a job, so their change events write
    ''' nothing back.
    ''' </summary>
    Private UpdatingControls As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' The editor gets a reference back to this view and the main window as its parent. Dock
        ' Fill makes it cover the whole view once it is shown.
        ItemEditorWindow.ContentManagerWindow = Me
        ItemEditorWindow.ParentControl = InterfaceManager.MainWindow
        ItemEditorWindow.Dock = DockStyle.Fill
        ItemEditorWindow.Hide()
        Controls.Add(ItemEditorWindow)
        ' A failure to import is only logged, so the screen is still built. RefreshCustomItems
        ' runs whether or not the import succeeded.
        Try
            ItemEditorWindow.ImportItems(Nothing)
        Catch ex As Exception
            DebugManager.Log.Write("The custom items could not be read: " & ex.Message)
        End Try
        ItemEditorWindow.RefreshCustomItems()
    End Sub

    Private Sub ContentManagerView_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The location types are listed by their enum names. StorePhotoOptions stores that name as
        ' LocationType, and SelectText finds it again by the same text.
        cb_LocationType.Items.AddRange([Enum].GetNames(GetType(LocationManager.LocationTypes)))
        cb_Occupation.Items.AddRange(SurvivorManager.OccupationsDatabase.Keys.OrderBy(Function(k) k).ToArray)
        ' With no TaskList, clb_Tasks stays empty, so the task loop in
        ' clb_Jobs_SelectedIndexChanged does nothing.
        If CustomContentManager.TaskList IsNot Nothing Then clb_Tasks.Items.AddRange(CustomContentManager.TaskList.Keys.ToArray)
        lb_Photos.Items.AddRange(CustomContentManager.CustomAssets.Keys.ToArray)
        ' Each job's check box starts from its Enabled value. clb_Jobs_ItemCheck writes the check
        ' state back into Enabled.
        For Each Job As CustomContentManager.CustomOccupation In CustomContentManager.CustomOccupations.Values
            clb_Jobs.Items.Add(Job, Job.Enabled)
        Next
    End Sub

#Region "Photos"

    ''' <summary>
    ''' lb_Photos holds the asset keys (the elements' file names), so the element is looked up in
    ''' CustomAssets by the selected key.
    ''' </summary>
    Private ReadOnly Property SelectedElement As CustomContentManager.CustomContentElement
        Get
            If lb_Photos.SelectedItem Is Nothing Then Return Nothing
            Return CustomContentManager.CustomAssets(lb_Photos.SelectedItem)
        End Get
    End Property

    Private Sub btn_AddPhoto_Click(sender As Object, e As EventArgs) Handles btn_AddPhoto.Click
        Dim DialogWindow As New OpenFileDialog With {.Filter = "Images (*.png;*.jpg;*.jpeg)|*.png;*.jpg;*.jpeg|All files (*.*)|*.*"}
        If DialogWindow.ShowDialog(Me) = DialogResult.OK Then
            Try
                Dim Element As CustomContentManager.CustomContentElement = CustomContentManager.AddNewCustomAsset(CustomContentManager.LoadImage(DialogWindow.FileName), "")
                ' Selecting the index that Add returns raises lb_Photos_SelectedIndexChanged. That
                ' shows the image and fills the controls with defaults before StorePhotoOptions
                ' reads them.
                lb_Photos.SelectedIndex = lb_Photos.Items.Add(Element.Filename)
                ' The new photo gets the options shown for it, so every option it is read for exists.
                StorePhotoOptions(sender, e)
            Catch ex As Exception
                ' Any exception from loading the image or adding the asset ends here. If it came
                ' before the Add above, the list is unchanged.
                MessageBox.Show("An error occurred while trying to load this image. Please make sure it is a valid PNG or JPEG and try again.", "Zafehouse: Diaries", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub btn_DeletePhoto_Click(sender As Object, e As EventArgs) Handles btn_DeletePhoto.Click
        If SelectedElement IsNot Nothing Then
            ' The key is read before the item is removed, because removing the selected item
            ' changes the selection.
            Dim Key As String = lb_Photos.SelectedItem
            lb_Photos.Items.Remove(Key)
            CustomContentManager.DeleteCustomAsset(Key)
        End If
    End Sub

    ''' <summary>
    ''' A missing option gives the default. For example, an element without an "Age" option shows 30
    ''' in nup_Age.
    ''' </summary>
    Private Function GetOption(element As CustomContentManager.CustomContentElement, key As String, defaultValue As String) As String
        Return If(element.Options.ContainsKey(key), element.Options(key), defaultValue)
    End Function

    Private Sub SelectText(c As ComboBox, text As String)
        ' FindStringExact returns -1 for text it cannot find, which Math.Max turns into 0. So an
        ' empty or unknown value selects the first item.
        c.SelectedIndex = Math.Max(0, c.FindStringExact(text))
    End Sub

    Private Sub lb_Photos_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lb_Photos.SelectedIndexChanged
        Dim Element As CustomContentManager.CustomContentElement = SelectedElement
        ' The old picture is disposed before it is replaced. Each photo gets its own Bitmap, so
        ' disposing it frees nothing the element still uses.
        If pb_Photo.Image IsNot Nothing Then pb_Photo.Image.Dispose()
        pb_Photo.Image = Nothing
        pn_PhotoOptions.Enabled = Element IsNot Nothing
        If Element Is Nothing Then Exit Sub

        If Element.Texture IsNot Nothing Then
            ' Image.FromStream needs its stream for as long as the image lives. Copying it into a
            ' new Bitmap lets both the stream and the first image be disposed at End Using.
            Using s As IO.Stream = DX9Renderer.SaveTextureToStream(Element.Texture), Img As Image = Image.FromStream(s)
                pb_Photo.Image = New Bitmap(Img)
            End Using
        End If

        ' Every control set below raises an event that StorePhotoOptions handles. Without this
        ' flag, the first change would clear and rewrite the options from controls that are only
        ' half filled.
        UpdatingControls = True
        rb_LocationPhoto.Checked = Element.ContentType = CustomContentManager.CustomContentElement.ContentTypes.LocationPhoto
        rb_SurvivorPhoto.Checked = Not rb_LocationPhoto.Checked
        tb_Text.Text = Element.AssociatedText
        ' This matches StorePhotoOptions: 1 is UseEveryGame, 2 is UseRandomly, and 0 is neither.
        ' If both options are present, UseEveryGame wins.
        cb_Use.SelectedIndex = If(Element.Options.ContainsKey("UseEveryGame"), 1, If(Element.Options.ContainsKey("UseRandomly"), 2, 0))
        SelectText(cb_LocationType, GetOption(Element, "LocationType", ""))
        SelectText(cb_Gender, GetOption(Element, "Gender", "Random"))
        ' The text is "True" or "False", as Boolean.ToString writes it in StorePhotoOptions.
        check_RandomName.Checked = CBool(GetOption(Element, "RandomName", "True"))
        check_RandomAge.Checked = CBool(GetOption(Element, "RandomAge", "True"))
        nup_Age.Value = CInt(GetOption(Element, "Age", "30"))
        SelectText(cb_Occupation, GetOption(Element, "Occupation", "Random"))
        SelectText(cb_Education, GetOption(Element, "Education", "Random"))
        SelectText(cb_Wealth, GetOption(Element, "Wealth", "Random"))
        SelectText(cb_Ancestry, GetOption(Element, "Ancestry", "Random"))
        SelectText(cb_Orientation, GetOption(Element, "Orientation", "Random"))
        SelectText(cb_VAWGMod, GetOption(Element, "VAWGMod", "None"))
        UpdatingControls = False
        ' This runs after the flag is cleared. It only enables or disables controls and writes
        ' nothing.
        UpdatePhotoControls()
    End Sub

    Private Sub UpdatePhotoControls()
        cb_LocationType.Enabled = rb_LocationPhoto.Checked
        pn_SurvivorOptions.Enabled = rb_SurvivorPhoto.Checked
        nup_Age.Enabled = Not check_RandomAge.Checked
    End Sub

    ''' <summary>
    ''' Writes the shown options back to the selected photo. A location photo keeps only its use
    ''' and location type; a survivor photo every option GetCustomSurvivor reads. Commas are left
    ''' out of the text, since they separate the fields of elements.txt.
    ''' </summary>
    Private Sub StorePhotoOptions(sender As Object, e As EventArgs) Handles rb_SurvivorPhoto.CheckedChanged, tb_Text.TextChanged, cb_Use.SelectedIndexChanged, cb_LocationType.SelectedIndexChanged,
            cb_Gender.SelectedIndexChanged, check_RandomName.CheckedChanged, check_RandomAge.CheckedChanged, nup_Age.ValueChanged, cb_Occupation.SelectedIndexChanged,
            cb_Education.SelectedIndexChanged, cb_Wealth.SelectedIndexChanged, cb_Ancestry.SelectedIndexChanged, cb_Orientation.SelectedIndexChanged, cb_VAWGMod.SelectedIndexChanged
        Dim Element As CustomContentManager.CustomContentElement = SelectedElement
        ' Nothing is written while the controls are being filled or when no photo is selected.
        If UpdatingControls OrElse Element Is Nothing Then Exit Sub
        ' Controls are enabled first, so a change of photo type or of RandomAge shows at once.
        UpdatePhotoControls()

        ' For example, "Tall, quiet" is stored as "Tall quiet".
        Element.AssociatedText = tb_Text.Text.Replace(",", "")
        ' The options are rebuilt from scratch. A photo switched to a location photo therefore
        ' loses Age, Gender and the other survivor options.
        Element.Options.Clear()
        If cb_Use.SelectedIndex = 1 Then Element.Options("UseEveryGame") = "True"
        If cb_Use.SelectedIndex = 2 Then Element.Options("UseRandomly") = "True"
        If rb_LocationPhoto.Checked Then
            Element.ContentType = CustomContentManager.CustomContentElement.ContentTypes.LocationPhoto
            Element.Options("LocationType") = cb_LocationType.Text
        Else
            Element.ContentType = CustomContentManager.CustomContentElement.ContentTypes.SurvivorPhoto
            Element.Options("Gender") = cb_Gender.Text
            Element.Options("RandomName") = check_RandomName.Checked.ToString
            Element.Options("RandomAge") = check_RandomAge.Checked.ToString
            ' The Decimal value is written as whole-number text such as "30", which CInt reads
            ' back in lb_Photos_SelectedIndexChanged.
            Element.Options("Age") = nup_Age.Value.ToString
            Element.Options("Occupation") = cb_Occupation.Text
            Element.Options("Education") = cb_Education.Text
            Element.Options("Wealth") = cb_Wealth.Text
            Element.Options("Ancestry") = cb_Ancestry.Text
            Element.Options("Orientation") = cb_Orientation.Text
            Element.Options("VAWGMod") = cb_VAWGMod.Text
        End If
    End Sub

#End Region

#Region "Jobs"

    Private ReadOnly Property SelectedJob As CustomContentManager.CustomOccupation
        Get
            ' The items of clb_Jobs are the CustomOccupation objects themselves, so the selection
            ' is the job.
            Return clb_Jobs.SelectedItem
        End Get
    End Property

    ''' <summary>
    ''' New jobs take the first free CustomJob key, the form ReadInCustomJobs gives them.
    ''' </summary>
    Private Sub btn_NewJob_Click(sender As Object, e As EventArgs) Handles btn_NewJob.Click
        Dim Number As Integer = 0
        ' Keys are tried from CustomJob0 upwards. If CustomJob0 and CustomJob1 exist, Number stops
        ' at 2 and the key is "CustomJob2".
        While CustomContentManager.CustomOccupations.ContainsKey("CustomJob" & Number.ToString)
            Number += 1
        End While
        Dim Job As New CustomContentManager.CustomOccupation With {.Title = "New job", .MinimumEducation = "Uneducated", .MinimumAge = 18, .MaximumAge = 65}
        Job.RIASECPriorities.AddRange({"Realistic", "Investigative", "Artistic"})
        ' There are four ranks, in the order Vigour, Acumen, Wits, Grit that
        ' clb_Jobs_SelectedIndexChanged and StoreJob use.
        Job.StatPriorities.AddRange({"1", "1", "1", "1"})
        CustomContentManager.CustomOccupations.Add("CustomJob" & Number.ToString, Job)
        ' Selecting the new job raises clb_Jobs_SelectedIndexChanged, which shows its defaults in
        ' the job controls.
        clb_Jobs.SelectedIndex = clb_Jobs.Items.Add(Job, True)
    End Sub

    ''' <summary>
    ''' A deleted job also leaves the occupations of this session.
    ''' </summary>
    Private Sub btn_DeleteJob_Click(sender As Object, e As EventArgs) Handles btn_DeleteJob.Click
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        If Job Is Nothing Then Exit Sub
        ' CustomOccupations is keyed by CustomJob name, not by title, so the entry is found by
        ' reference to the job.
        CustomContentManager.CustomOccupations.Remove(CustomContentManager.CustomOccupations.First(Function(kv) kv.Value Is Job).Key)
        ' Only a custom occupation with this title is removed, so a built-in occupation with the
        ' same title stays.
        If SurvivorManager.OccupationsDatabase.ContainsKey(Job.Title) AndAlso SurvivorManager.OccupationsDatabase(Job.Title).IsCustom Then SurvivorManager.OccupationsDatabase.Remove(Job.Title)
        clb_Jobs.Items.Remove(Job)
    End Sub

    Private Sub clb_Jobs_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clb_Jobs.ItemCheck
        ' ItemCheck fires before the state changes, so the new state is read from e.NewValue.
        CType(clb_Jobs.Items(e.Index), CustomContentManager.CustomOccupation).Enabled = e.NewValue = CheckState.Checked
    End Sub

    Private Sub clb_Jobs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles clb_Jobs.SelectedIndexChanged
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        pn_JobOptions.Enabled = Job IsNot Nothing
        If Job Is Nothing Then Exit Sub

        ' This keeps StoreJob and clb_Tasks_ItemCheck from writing while the job's values are
        ' shown.
        UpdatingControls = True
        tb_JobTitle.Text = Job.Title
        SelectText(cb_JobEducation, Job.MinimumEducation)
        nup_MinAge.Value = Job.MinimumAge
        nup_MaxAge.Value = Job.MaximumAge
        Dim Personalities() As ComboBox = {cb_Personality1, cb_Personality2, cb_Personality3}
        For i As Integer = 0 To 2
            ' A missing priority gives an empty text, which SelectText turns into the first item.
            SelectText(Personalities(i), If(i < Job.RIASECPriorities.Count, Job.RIASECPriorities(i), ""))
        Next
        Dim Stats() As NumericUpDown = {nup_Vigour, nup_Acumen, nup_Wits, nup_Grit}
        For i As Integer = 0 To 3
            ' A missing rank shows as 0.
            Stats(i).Value = If(i < Job.StatPriorities.Count, CInt(Job.StatPriorities(i)), 0)
        Next
        For i As Integer = 0 To clb_Tasks.Items.Count - 1
            ' Tasks are checked where the job has an efficiency for them. Because of the flag,
            ' these checks add or remove nothing.
            clb_Tasks.SetItemChecked(i, Job.TaskEfficiencies.ContainsKey(clb_Tasks.Items(i)))
        Next
        UpdatingControls = False
    End Sub

    ''' <summary>
    ''' Writes the shown job back: three personality types in order of priority, and for
    ''' Vigour, Acumen, Wits and Grit a rank from 0 to 3 that CustomJobToOccupation turns into the
    ''' base statistic.
    ''' </summary>
    Private Sub StoreJob(sender As Object, e As EventArgs) Handles tb_JobTitle.TextChanged, cb_JobEducation.SelectedIndexChanged, nup_MinAge.ValueChanged, nup_MaxAge.ValueChanged,
            cb_Personality1.SelectedIndexChanged, cb_Personality2.SelectedIndexChanged, cb_Personality3.SelectedIndexChanged,
            nup_Vigour.ValueChanged, nup_Acumen.ValueChanged, nup_Wits.ValueChanged, nup_Grit.ValueChanged
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        If UpdatingControls OrElse Job Is Nothing Then Exit Sub
        ' Each change rewrites every field of the job from the controls, not just the one that
        ' changed.
        Job.Title = tb_JobTitle.Text
        Job.MinimumEducation = cb_JobEducation.Text
        Job.MinimumAge = nup_MinAge.Value
        Job.MaximumAge = nup_MaxAge.Value
        Job.RIASECPriorities.Clear()
        Job.RIASECPriorities.AddRange({cb_Personality1.Text, cb_Personality2.Text, cb_Personality3.Text})
        Job.StatPriorities.Clear()
        Job.StatPriorities.AddRange({nup_Vigour.Value.ToString, nup_Acumen.Value.ToString, nup_Wits.Value.ToString, nup_Grit.Value.ToString})
        ' The list is redrawn because its items are the job objects, whose values may have
        ' changed.
        clb_Jobs.Invalidate()
    End Sub

    Private Sub clb_Tasks_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clb_Tasks.ItemCheck
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        If UpdatingControls OrElse Job Is Nothing Then Exit Sub
        Dim Key As String = clb_Tasks.Items(e.Index)
        ' Any old entry is removed first, so checking a task again does not add a duplicate key. A
        ' newly checked task takes the current star value.
        Job.TaskEfficiencies.Remove(Key)
        If e.NewValue = CheckState.Checked Then Job.TaskEfficiencies.Add(Key, nup_TaskStars.Value)
    End Sub

    Private Sub clb_Tasks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles clb_Tasks.SelectedIndexChanged
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        If Job IsNot Nothing AndAlso clb_Tasks.SelectedItem IsNot Nothing AndAlso Job.TaskEfficiencies.ContainsKey(clb_Tasks.SelectedItem) Then
            ' The stored value is clamped to 1 to 5. If the shown value changes,
            ' nup_TaskStars_ValueChanged writes it back. For example, a stored 7 shows as 5 and is
            ' stored as 5.
            nup_TaskStars.Value = Math.Max(1, Math.Min(5, CInt(Job.TaskEfficiencies(clb_Tasks.SelectedItem))))
        End If
    End Sub

    Private Sub nup_TaskStars_ValueChanged(sender As Object, e As EventArgs) Handles nup_TaskStars.ValueChanged
        Dim Job As CustomContentManager.CustomOccupation = SelectedJob
        ' Only a task the job already has is updated. An unchecked task takes the star value when
        ' it is checked, in clb_Tasks_ItemCheck.
        If Job IsNot Nothing AndAlso clb_Tasks.SelectedItem IsNot Nothing AndAlso Job.TaskEfficiencies.ContainsKey(clb_Tasks.SelectedItem) Then
            Job.TaskEfficiencies(clb_Tasks.SelectedItem) = nup_TaskStars.Value
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Saves the photos and jobs, and brings the jobs into the occupations of this session.
    ''' </summary>
    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        ' The content is saved before LoadCustomJobs runs.
        CustomContentManager.SaveCustomContent()
        SurvivorManager.LoadCustomJobs()
    End Sub

    Private Sub btn_ItemEditor_Click(sender As Object, e As EventArgs) Handles btn_ItemEditor.Click
        ItemEditorWindow.Show()
        ' BringToFront places the docked editor above this view's other controls.
        ItemEditorWindow.BringToFront()
    End Sub

    Private Sub btn_Return_Click(sender As Object, e As EventArgs) Handles btn_Return.Click
        ' The view is only hidden, so it and its item editor keep their state until they are shown
        ' again.
        Me.Hide()
    End Sub

End Class
