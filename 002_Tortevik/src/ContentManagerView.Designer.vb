<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ContentManagerView
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        'Custom photos
        Me.lb_Photos = New ListBox With {.Location = New Point(16, 40), .Size = New Size(264, 355), .BackColor = Color.Black, .ForeColor = Color.White}
        Me.btn_AddPhoto = NewButton("Add photo...", 16, 408, 128)
        Me.btn_DeletePhoto = NewButton("Delete photo", 152, 408, 128)
        Me.pb_Photo = New PictureBox With {.Location = New Point(296, 40), .Size = New Size(256, 320), .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle}
        Me.pn_PhotoOptions = New Panel With {.Location = New Point(568, 32), .Size = New Size(448, 408), .Enabled = False}
        Me.rb_SurvivorPhoto = New RadioButton With {.Text = "Survivor photo", .Location = New Point(8, 8), .AutoSize = True, .Checked = True}
        Me.rb_LocationPhoto = New RadioButton With {.Text = "Location photo", .Location = New Point(168, 8), .AutoSize = True}
        Me.tb_Text = New TextBox With {.Location = New Point(136, 36), .Size = New Size(296, 21), .BackColor = Color.FromArgb(64, 64, 64), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Me.cb_Use = NewComboBox(136, 64, 296, "Don't use", "Use in every game", "Use randomly")
        Me.cb_LocationType = NewComboBox(136, 92, 296)
        Me.pn_SurvivorOptions = New Panel With {.Location = New Point(0, 120), .Size = New Size(448, 288)}
        Me.cb_Gender = NewComboBox(136, 0, 296, "Random", "Male", "Female")
        Me.check_RandomName = New CheckBox With {.Text = "Random name", .Location = New Point(8, 28), .AutoSize = True}
        Me.check_RandomAge = New CheckBox With {.Text = "Random age", .Location = New Point(168, 28), .AutoSize = True}
        Me.nup_Age = New NumericUpDown With {.Location = New Point(136, 56), .Size = New Size(80, 21), .Minimum = 1, .Maximum = 120, .Value = 30}
        Me.cb_Occupation = NewComboBox(136, 84, 296, "Random")
        Me.cb_Education = NewComboBox(136, 112, 296, "Random", "Uneducated", "High school", "University")
        Me.cb_Wealth = NewComboBox(136, 140, 296, "Random", "Rich", "Middle-class", "Poor")
        Me.cb_Ancestry = NewComboBox(136, 168, 296, "Random", "Ancestry 1", "Ancestry 2", "Ancestry 3", "Ancestry 4", "Ancestry 5", "Ancestry 6")
        Me.cb_Orientation = NewComboBox(136, 196, 296, "Random", "Straight", "Gay")
        Me.cb_VAWGMod = NewComboBox(136, 224, 296, "None", "Random", "Strong", "Perceptive", "Smart", "Resilient")
        Me.pn_SurvivorOptions.Controls.AddRange({NewLabel("Gender:", 8, 3), cb_Gender, check_RandomName, check_RandomAge, NewLabel("Age:", 8, 59), nup_Age,
                                                 NewLabel("Occupation:", 8, 87), cb_Occupation, NewLabel("Education:", 8, 115), cb_Education, NewLabel("Wealth:", 8, 143), cb_Wealth,
                                                 NewLabel("Ancestry:", 8, 171), cb_Ancestry, NewLabel("Orientation:", 8, 199), cb_Orientation, NewLabel("Extra statistic point:", 8, 227), cb_VAWGMod})
        Me.pn_PhotoOptions.Controls.AddRange({rb_SurvivorPhoto, rb_LocationPhoto, NewLabel("Name or caption:", 8, 39), tb_Text, NewLabel("Use:", 8, 67), cb_Use,
                                              NewLabel("Location type:", 8, 95), cb_LocationType, pn_SurvivorOptions})
        'Custom jobs
        Me.clb_Jobs = New CheckedListBox With {.Location = New Point(16, 480), .Size = New Size(264, 196), .BackColor = Color.Black, .ForeColor = Color.White, .CheckOnClick = True}
        Me.btn_NewJob = NewButton("New job", 16, 688, 128)
        Me.btn_DeleteJob = NewButton("Delete job", 152, 688, 128)
        Me.pn_JobOptions = New Panel With {.Location = New Point(288, 472), .Size = New Size(720, 224), .Enabled = False}
        Me.tb_JobTitle = New TextBox With {.Location = New Point(128, 8), .Size = New Size(136, 21), .BackColor = Color.FromArgb(64, 64, 64), .ForeColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        Me.cb_JobEducation = NewComboBox(128, 36, 136, "Uneducated", "High school", "University")
        Me.nup_MinAge = New NumericUpDown With {.Location = New Point(128, 64), .Size = New Size(64, 21), .Maximum = 120}
        Me.nup_MaxAge = New NumericUpDown With {.Location = New Point(200, 64), .Size = New Size(64, 21), .Maximum = 120}
        Dim Personalities() As String = {"Realistic", "Investigative", "Artistic", "Social", "Enterprising", "Conventional"}
        Me.cb_Personality1 = NewComboBox(128, 92, 136, Personalities)
        Me.cb_Personality2 = NewComboBox(128, 120, 136, Personalities)
        Me.cb_Personality3 = NewComboBox(128, 148, 136, Personalities)
        Me.nup_Vigour = New NumericUpDown With {.Location = New Point(8, 196), .Size = New Size(56, 21), .Maximum = 3}
        Me.nup_Acumen = New NumericUpDown With {.Location = New Point(72, 196), .Size = New Size(56, 21), .Maximum = 3}
        Me.nup_Wits = New NumericUpDown With {.Location = New Point(136, 196), .Size = New Size(56, 21), .Maximum = 3}
        Me.nup_Grit = New NumericUpDown With {.Location = New Point(200, 196), .Size = New Size(56, 21), .Maximum = 3}
        Me.clb_Tasks = New CheckedListBox With {.Location = New Point(288, 24), .Size = New Size(256, 196), .CheckOnClick = True}
        Me.nup_TaskStars = New NumericUpDown With {.Location = New Point(552, 24), .Size = New Size(56, 21), .Minimum = 1, .Maximum = 5, .Value = 3}
        Me.pn_JobOptions.Controls.AddRange({NewLabel("Title:", 8, 11), tb_JobTitle, NewLabel("Minimum education:", 8, 39), cb_JobEducation, NewLabel("Age range:", 8, 67), nup_MinAge, nup_MaxAge,
                                            NewLabel("Personality:", 8, 95), cb_Personality1, cb_Personality2, cb_Personality3,
                                            NewLabel("Vigour, acumen, wits and grit (0 to 3):", 8, 178), nup_Vigour, nup_Acumen, nup_Wits, nup_Grit,
                                            NewLabel("Task overrides (ticked tasks use the stars):", 288, 6), clb_Tasks, NewLabel("Stars:", 552, 6), nup_TaskStars})
        Me.btn_ItemEditor = NewButton("Custom items...", 576, 712, 136)
        Me.btn_Save = NewButton("Save changes", 720, 712, 136)
        Me.btn_Return = NewButton("Return to menu", 864, 712, 144)
        Me.Controls.AddRange({NewLabel("Custom photos:", 16, 16), lb_Photos, btn_AddPhoto, btn_DeletePhoto, pb_Photo, pn_PhotoOptions,
                              NewLabel("Custom jobs (ticked jobs are used by the game):", 16, 456), clb_Jobs, btn_NewJob, btn_DeleteJob, pn_JobOptions,
                              btn_ItemEditor, btn_Save, btn_Return})
        Me.BackColor = Color.Black
        Me.ForeColor = Color.White
        Me.Font = New Font("Tahoma", 8.25!)
        Me.ClientSize = New Size(1024, 768)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Custom content"
        Me.ResumeLayout(False)
    End Sub

    Private Function NewLabel(text As String, x As Integer, y As Integer) As Label
        Return New Label With {.Text = text, .Location = New Point(x, y), .AutoSize = True}
    End Function
    Private Function NewButton(text As String, x As Integer, y As Integer, width As Integer) As Button
        Return New Button With {.Text = text, .Location = New Point(x, y), .Size = New Size(width, 40), .FlatStyle = FlatStyle.Flat, .Font = New Font("Tahoma", 8.25!, FontStyle.Bold)}
    End Function
    Private Function NewComboBox(x As Integer, y As Integer, width As Integer, ParamArray items() As String) As ComboBox
        Dim c As New ComboBox With {.Location = New Point(x, y), .Size = New Size(width, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        c.Items.AddRange(items)
        Return c
    End Function

    Friend WithEvents lb_Photos As ListBox
    Friend WithEvents btn_AddPhoto As Button
    Friend WithEvents btn_DeletePhoto As Button
    Friend WithEvents pb_Photo As PictureBox
    Friend WithEvents pn_PhotoOptions As Panel
    Friend WithEvents rb_SurvivorPhoto As RadioButton
    Friend WithEvents rb_LocationPhoto As RadioButton
    Friend WithEvents tb_Text As TextBox
    Friend WithEvents cb_Use As ComboBox
    Friend WithEvents cb_LocationType As ComboBox
    Friend WithEvents pn_SurvivorOptions As Panel
    Friend WithEvents cb_Gender As ComboBox
    Friend WithEvents check_RandomName As CheckBox
    Friend WithEvents check_RandomAge As CheckBox
    Friend WithEvents nup_Age As NumericUpDown
    Friend WithEvents cb_Occupation As ComboBox
    Friend WithEvents cb_Education As ComboBox
    Friend WithEvents cb_Wealth As ComboBox
    Friend WithEvents cb_Ancestry As ComboBox
    Friend WithEvents cb_Orientation As ComboBox
    Friend WithEvents cb_VAWGMod As ComboBox
    Friend WithEvents clb_Jobs As CheckedListBox
    Friend WithEvents btn_NewJob As Button
    Friend WithEvents btn_DeleteJob As Button
    Friend WithEvents pn_JobOptions As Panel
    Friend WithEvents tb_JobTitle As TextBox
    Friend WithEvents cb_JobEducation As ComboBox
    Friend WithEvents nup_MinAge As NumericUpDown
    Friend WithEvents nup_MaxAge As NumericUpDown
    Friend WithEvents cb_Personality1 As ComboBox
    Friend WithEvents cb_Personality2 As ComboBox
    Friend WithEvents cb_Personality3 As ComboBox
    Friend WithEvents nup_Vigour As NumericUpDown
    Friend WithEvents nup_Acumen As NumericUpDown
    Friend WithEvents nup_Wits As NumericUpDown
    Friend WithEvents nup_Grit As NumericUpDown
    Friend WithEvents clb_Tasks As CheckedListBox
    Friend WithEvents nup_TaskStars As NumericUpDown
    Friend WithEvents btn_ItemEditor As Button
    Friend WithEvents btn_Save As Button
    Friend WithEvents btn_Return As Button

End Class
