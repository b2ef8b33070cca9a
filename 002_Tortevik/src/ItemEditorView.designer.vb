Partial Class ItemEditorView
    Inherits UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lv_Items = New System.Windows.Forms.ListView()
        Me.tb_ItemName = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cb_SourceFilter = New System.Windows.Forms.ComboBox()
        Me.btn_DeleteItem = New System.Windows.Forms.Button()
        Me.btn_NewItem = New System.Windows.Forms.Button()
        Me.btn_Accept = New System.Windows.Forms.Button()
        Me.cb_TypeFilter = New System.Windows.Forms.ComboBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.tb_ItemNamePlural = New System.Windows.Forms.TextBox()
        Me.btn_Export = New System.Windows.Forms.Button()
        Me.btn_Import = New System.Windows.Forms.Button()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.MedicineTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.tc_Properties = New Tortevik.ZafehouseTabControl()
        Me.tp_General = New Tortevik.ZafehouseTabPage()
        Me.cb_SetRarityAll = New System.Windows.Forms.ComboBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.cb_RarityTemplate = New System.Windows.Forms.ComboBox()
        Me.lbl_RarityLabel = New System.Windows.Forms.Label()
        Me.lbl_InGameWeight = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cb_NoiseOnUse = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cb_Weight = New System.Windows.Forms.ComboBox()
        Me.cb_Value = New System.Windows.Forms.ComboBox()
        Me.check_CantJunk = New System.Windows.Forms.CheckBox()
        Me.tp_Weapon = New Tortevik.ZafehouseTabPage()
        Me.lbl_ToolWarning = New System.Windows.Forms.Label()
        Me.pn_Ranged = New System.Windows.Forms.Panel()
        Me.lbl_AmmoHelp = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cb_Ammunition = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.nup_MaxTargets = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cb_ReloadSpeed = New System.Windows.Forms.ComboBox()
        Me.nup_Sniping = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.cb_WieldRating = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cb_MeleeDamageType = New System.Windows.Forms.ComboBox()
        Me.nup_CloseCombat = New System.Windows.Forms.NumericUpDown()
        Me.nup_Assault = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.check_Ranged = New System.Windows.Forms.CheckBox()
        Me.tp_ProtectionGear = New Tortevik.ZafehouseTabPage()
        Me.cb_WornOnBody = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nup_MeleeProtection = New System.Windows.Forms.NumericUpDown()
        Me.nup_RangedProtection = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.nup_Condition = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.tp_Tool = New Tortevik.ZafehouseTabPage()
        Me.check_ToolOnly = New System.Windows.Forms.CheckBox()
        Me.lbl_LabelTemplate = New System.Windows.Forms.Label()
        Me.nup_NumericTemplate = New System.Windows.Forms.NumericUpDown()
        Me.tp_Food = New Tortevik.ZafehouseTabPage()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.nup_Norishment = New System.Windows.Forms.NumericUpDown()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.cb_FoodType = New System.Windows.Forms.ComboBox()
        Me.tp_Medicine = New Tortevik.ZafehouseTabPage()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.nup_Effectiveness = New System.Windows.Forms.NumericUpDown()
        Me.cb_PainSuppress = New System.Windows.Forms.ComboBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.cb_ZombieSuppress = New System.Windows.Forms.ComboBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.lb_Injuries = New System.Windows.Forms.CheckedListBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.tc_Properties.SuspendLayout()
        Me.tp_General.SuspendLayout()
        Me.tp_Weapon.SuspendLayout()
        Me.pn_Ranged.SuspendLayout()
        CType(Me.nup_MaxTargets, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_Sniping, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_CloseCombat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_Assault, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tp_ProtectionGear.SuspendLayout()
        CType(Me.nup_MeleeProtection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_RangedProtection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_Condition, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tp_Tool.SuspendLayout()
        CType(Me.nup_NumericTemplate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tp_Food.SuspendLayout()
        CType(Me.nup_Norishment, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tp_Medicine.SuspendLayout()
        CType(Me.nup_Effectiveness, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lv_Items
        '
        Me.lv_Items.BackColor = System.Drawing.Color.Black
        Me.lv_Items.CheckBoxes = True
        Me.lv_Items.ForeColor = System.Drawing.Color.White
        Me.lv_Items.Location = New System.Drawing.Point(16, 72)
        Me.lv_Items.MultiSelect = False
        Me.lv_Items.Name = "lv_Items"
        Me.lv_Items.OwnerDraw = True
        Me.lv_Items.Size = New System.Drawing.Size(264, 512)
        Me.lv_Items.TabIndex = 0
        Me.lv_Items.UseCompatibleStateImageBehavior = False
        Me.lv_Items.View = System.Windows.Forms.View.List
        '
        'tb_ItemName
        '
        Me.tb_ItemName.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.tb_ItemName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tb_ItemName.Enabled = False
        Me.tb_ItemName.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_ItemName.ForeColor = System.Drawing.Color.White
        Me.tb_ItemName.Location = New System.Drawing.Point(288, 30)
        Me.tb_ItemName.MaxLength = 32
        Me.tb_ItemName.Name = "tb_ItemName"
        Me.tb_ItemName.Size = New System.Drawing.Size(360, 33)
        Me.tb_ItemName.TabIndex = 3
        Me.tb_ItemName.Text = "Enter item name here..."
        Me.tb_ItemName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Location = New System.Drawing.Point(16, 19)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(69, 13)
        Me.Label13.TabIndex = 23
        Me.Label13.Text = "Source filter:"
        '
        'cb_SourceFilter
        '
        Me.cb_SourceFilter.BackColor = System.Drawing.Color.Black
        Me.cb_SourceFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_SourceFilter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cb_SourceFilter.ForeColor = System.Drawing.Color.White
        Me.cb_SourceFilter.FormattingEnabled = True
        Me.cb_SourceFilter.Items.AddRange(New Object() {"All items"})
        Me.cb_SourceFilter.Location = New System.Drawing.Point(88, 16)
        Me.cb_SourceFilter.Name = "cb_SourceFilter"
        Me.cb_SourceFilter.Size = New System.Drawing.Size(192, 21)
        Me.cb_SourceFilter.TabIndex = 22
        '
        'btn_DeleteItem
        '
        Me.btn_DeleteItem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_DeleteItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_DeleteItem.ForeColor = System.Drawing.Color.White
        Me.btn_DeleteItem.Location = New System.Drawing.Point(152, 712)
        Me.btn_DeleteItem.Name = "btn_DeleteItem"
        Me.btn_DeleteItem.Size = New System.Drawing.Size(128, 40)
        Me.btn_DeleteItem.TabIndex = 25
        Me.btn_DeleteItem.Text = "Delete item"
        Me.btn_DeleteItem.UseVisualStyleBackColor = True
        '
        'btn_NewItem
        '
        Me.btn_NewItem.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_NewItem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_NewItem.ForeColor = System.Drawing.Color.White
        Me.btn_NewItem.Location = New System.Drawing.Point(16, 712)
        Me.btn_NewItem.Name = "btn_NewItem"
        Me.btn_NewItem.Size = New System.Drawing.Size(128, 40)
        Me.btn_NewItem.TabIndex = 26
        Me.btn_NewItem.Text = "New item"
        Me.btn_NewItem.UseVisualStyleBackColor = True
        '
        'btn_Accept
        '
        Me.btn_Accept.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_Accept.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Accept.ForeColor = System.Drawing.Color.White
        Me.btn_Accept.Location = New System.Drawing.Point(848, 712)
        Me.btn_Accept.Name = "btn_Accept"
        Me.btn_Accept.Size = New System.Drawing.Size(168, 40)
        Me.btn_Accept.TabIndex = 27
        Me.btn_Accept.Text = "Save changes"
        Me.btn_Accept.UseVisualStyleBackColor = True
        '
        'cb_TypeFilter
        '
        Me.cb_TypeFilter.BackColor = System.Drawing.Color.Black
        Me.cb_TypeFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_TypeFilter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cb_TypeFilter.ForeColor = System.Drawing.Color.White
        Me.cb_TypeFilter.FormattingEnabled = True
        Me.cb_TypeFilter.Items.AddRange(New Object() {"All types", "Weapons", "Tools", "Food", "Medicine", "Furniture", "Protection gear"})
        Me.cb_TypeFilter.Location = New System.Drawing.Point(88, 43)
        Me.cb_TypeFilter.Name = "cb_TypeFilter"
        Me.cb_TypeFilter.Size = New System.Drawing.Size(192, 21)
        Me.cb_TypeFilter.TabIndex = 30
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.ForeColor = System.Drawing.Color.White
        Me.Label15.Location = New System.Drawing.Point(16, 46)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(60, 13)
        Me.Label15.TabIndex = 31
        Me.Label15.Text = "Type filter:"
        '
        'tb_ItemNamePlural
        '
        Me.tb_ItemNamePlural.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.tb_ItemNamePlural.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tb_ItemNamePlural.Enabled = False
        Me.tb_ItemNamePlural.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_ItemNamePlural.ForeColor = System.Drawing.Color.White
        Me.tb_ItemNamePlural.Location = New System.Drawing.Point(656, 30)
        Me.tb_ItemNamePlural.MaxLength = 32
        Me.tb_ItemNamePlural.Name = "tb_ItemNamePlural"
        Me.tb_ItemNamePlural.Size = New System.Drawing.Size(360, 33)
        Me.tb_ItemNamePlural.TabIndex = 32
        Me.tb_ItemNamePlural.Text = "Enter item plural name here..."
        Me.tb_ItemNamePlural.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btn_Export
        '
        Me.btn_Export.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_Export.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Export.ForeColor = System.Drawing.Color.White
        Me.btn_Export.Location = New System.Drawing.Point(16, 616)
        Me.btn_Export.Name = "btn_Export"
        Me.btn_Export.Size = New System.Drawing.Size(264, 40)
        Me.btn_Export.TabIndex = 34
        Me.btn_Export.Text = "Export checked items as pack"
        Me.btn_Export.UseVisualStyleBackColor = True
        '
        'btn_Import
        '
        Me.btn_Import.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btn_Import.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Import.ForeColor = System.Drawing.Color.White
        Me.btn_Import.Location = New System.Drawing.Point(16, 664)
        Me.btn_Import.Name = "btn_Import"
        Me.btn_Import.Size = New System.Drawing.Size(264, 40)
        Me.btn_Import.TabIndex = 35
        Me.btn_Import.Text = "Import item pack"
        Me.btn_Import.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.ForeColor = System.Drawing.Color.PaleGoldenrod
        Me.Label24.Location = New System.Drawing.Point(12, 590)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(245, 13)
        Me.Label24.TabIndex = 36
        Me.Label24.Text = "NOTE: Only checked items are used by the game."
        '
        'MedicineTimer
        '
        Me.MedicineTimer.Enabled = True
        Me.MedicineTimer.Interval = 25
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.ForeColor = System.Drawing.Color.White
        Me.Label25.Location = New System.Drawing.Point(288, 12)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(62, 13)
        Me.Label25.TabIndex = 37
        Me.Label25.Text = "Item name:"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.ForeColor = System.Drawing.Color.White
        Me.Label28.Location = New System.Drawing.Point(660, 12)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(91, 13)
        Me.Label28.TabIndex = 38
        Me.Label28.Text = "Item plural name:"
        '
        'tc_Properties
        '
        Me.tc_Properties.Controls.Add(Me.tp_General)
        Me.tc_Properties.Controls.Add(Me.tp_Weapon)
        Me.tc_Properties.Controls.Add(Me.tp_ProtectionGear)
        Me.tc_Properties.Controls.Add(Me.tp_Tool)
        Me.tc_Properties.Controls.Add(Me.tp_Food)
        Me.tc_Properties.Controls.Add(Me.tp_Medicine)
        Me.tc_Properties.Enabled = False
        Me.tc_Properties.Location = New System.Drawing.Point(288, 80)
        Me.tc_Properties.Name = "tc_Properties"
        Me.tc_Properties.SelectedIndex = 0
        Me.tc_Properties.Size = New System.Drawing.Size(728, 624)
        Me.tc_Properties.TabIndex = 33
        '
        'tp_General
        '
        Me.tp_General.Controls.Add(Me.cb_SetRarityAll)
        Me.tp_General.Controls.Add(Me.Label26)
        Me.tp_General.Controls.Add(Me.cb_RarityTemplate)
        Me.tp_General.Controls.Add(Me.lbl_RarityLabel)
        Me.tp_General.Controls.Add(Me.lbl_InGameWeight)
        Me.tp_General.Controls.Add(Me.Label9)
        Me.tp_General.Controls.Add(Me.cb_NoiseOnUse)
        Me.tp_General.Controls.Add(Me.Label1)
        Me.tp_General.Controls.Add(Me.Label10)
        Me.tp_General.Controls.Add(Me.cb_Weight)
        Me.tp_General.Controls.Add(Me.cb_Value)
        Me.tp_General.Controls.Add(Me.check_CantJunk)
        Me.tp_General.Location = New System.Drawing.Point(4, 22)
        Me.tp_General.Name = "tp_General"
        Me.tp_General.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_General.Size = New System.Drawing.Size(720, 598)
        Me.tp_General.TabIndex = 0
        Me.tp_General.Text = "General"
        Me.tp_General.UseVisualStyleBackColor = True
        '
        'cb_SetRarityAll
        '
        Me.cb_SetRarityAll.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_SetRarityAll.FormattingEnabled = True
        Me.cb_SetRarityAll.Location = New System.Drawing.Point(8, 120)
        Me.cb_SetRarityAll.Name = "cb_SetRarityAll"
        Me.cb_SetRarityAll.Size = New System.Drawing.Size(224, 21)
        Me.cb_SetRarityAll.TabIndex = 34
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.ForeColor = System.Drawing.Color.Black
        Me.Label26.Location = New System.Drawing.Point(8, 104)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(127, 13)
        Me.Label26.TabIndex = 33
        Me.Label26.Text = "Set rarity for all locations"
        '
        'cb_RarityTemplate
        '
        Me.cb_RarityTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_RarityTemplate.FormattingEnabled = True
        Me.cb_RarityTemplate.Location = New System.Drawing.Point(8, 168)
        Me.cb_RarityTemplate.Name = "cb_RarityTemplate"
        Me.cb_RarityTemplate.Size = New System.Drawing.Size(121, 21)
        Me.cb_RarityTemplate.TabIndex = 32
        Me.cb_RarityTemplate.Visible = False
        '
        'lbl_RarityLabel
        '
        Me.lbl_RarityLabel.AutoSize = True
        Me.lbl_RarityLabel.ForeColor = System.Drawing.Color.Black
        Me.lbl_RarityLabel.Location = New System.Drawing.Point(8, 152)
        Me.lbl_RarityLabel.Name = "lbl_RarityLabel"
        Me.lbl_RarityLabel.Size = New System.Drawing.Size(106, 13)
        Me.lbl_RarityLabel.TabIndex = 31
        Me.lbl_RarityLabel.Text = "Rarity: Police station"
        Me.lbl_RarityLabel.Visible = False
        '
        'lbl_InGameWeight
        '
        Me.lbl_InGameWeight.AutoSize = True
        Me.lbl_InGameWeight.ForeColor = System.Drawing.Color.Black
        Me.lbl_InGameWeight.Location = New System.Drawing.Point(8, 56)
        Me.lbl_InGameWeight.Name = "lbl_InGameWeight"
        Me.lbl_InGameWeight.Size = New System.Drawing.Size(86, 13)
        Me.lbl_InGameWeight.TabIndex = 28
        Me.lbl_InGameWeight.Text = "In-game weight:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(296, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(196, 13)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "Noise on use (weapons and tools only):"
        '
        'cb_NoiseOnUse
        '
        Me.cb_NoiseOnUse.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_NoiseOnUse.FormattingEnabled = True
        Me.cb_NoiseOnUse.Location = New System.Drawing.Point(296, 24)
        Me.cb_NoiseOnUse.Name = "cb_NoiseOnUse"
        Me.cb_NoiseOnUse.Size = New System.Drawing.Size(121, 21)
        Me.cb_NoiseOnUse.TabIndex = 26
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(152, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(37, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Value:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(8, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(45, 13)
        Me.Label10.TabIndex = 21
        Me.Label10.Text = "Weight:"
        '
        'cb_Weight
        '
        Me.cb_Weight.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Weight.FormattingEnabled = True
        Me.cb_Weight.Location = New System.Drawing.Point(8, 24)
        Me.cb_Weight.Name = "cb_Weight"
        Me.cb_Weight.Size = New System.Drawing.Size(121, 21)
        Me.cb_Weight.TabIndex = 20
        '
        'cb_Value
        '
        Me.cb_Value.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Value.FormattingEnabled = True
        Me.cb_Value.Location = New System.Drawing.Point(152, 24)
        Me.cb_Value.Name = "cb_Value"
        Me.cb_Value.Size = New System.Drawing.Size(121, 21)
        Me.cb_Value.TabIndex = 22
        '
        'check_CantJunk
        '
        Me.check_CantJunk.AutoSize = True
        Me.check_CantJunk.ForeColor = System.Drawing.Color.Black
        Me.check_CantJunk.Location = New System.Drawing.Point(8, 80)
        Me.check_CantJunk.Name = "check_CantJunk"
        Me.check_CantJunk.Size = New System.Drawing.Size(345, 17)
        Me.check_CantJunk.TabIndex = 20
        Me.check_CantJunk.Text = "Can't be broken down into barricades and scrap via the Supply tab"
        Me.check_CantJunk.UseVisualStyleBackColor = True
        '
        'tp_Weapon
        '
        Me.tp_Weapon.Controls.Add(Me.lbl_ToolWarning)
        Me.tp_Weapon.Controls.Add(Me.pn_Ranged)
        Me.tp_Weapon.Controls.Add(Me.Label16)
        Me.tp_Weapon.Controls.Add(Me.cb_WieldRating)
        Me.tp_Weapon.Controls.Add(Me.Label12)
        Me.tp_Weapon.Controls.Add(Me.Label4)
        Me.tp_Weapon.Controls.Add(Me.cb_MeleeDamageType)
        Me.tp_Weapon.Controls.Add(Me.nup_CloseCombat)
        Me.tp_Weapon.Controls.Add(Me.nup_Assault)
        Me.tp_Weapon.Controls.Add(Me.Label5)
        Me.tp_Weapon.Controls.Add(Me.check_Ranged)
        Me.tp_Weapon.ForeColor = System.Drawing.Color.Black
        Me.tp_Weapon.Location = New System.Drawing.Point(4, 22)
        Me.tp_Weapon.Name = "tp_Weapon"
        Me.tp_Weapon.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_Weapon.Size = New System.Drawing.Size(720, 598)
        Me.tp_Weapon.TabIndex = 1
        Me.tp_Weapon.Text = "Weapon"
        Me.tp_Weapon.UseVisualStyleBackColor = True
        '
        'lbl_ToolWarning
        '
        Me.lbl_ToolWarning.AutoSize = True
        Me.lbl_ToolWarning.ForeColor = System.Drawing.Color.Black
        Me.lbl_ToolWarning.Location = New System.Drawing.Point(8, 280)
        Me.lbl_ToolWarning.Name = "lbl_ToolWarning"
        Me.lbl_ToolWarning.Size = New System.Drawing.Size(185, 13)
        Me.lbl_ToolWarning.TabIndex = 29
        Me.lbl_ToolWarning.Text = "Tools can never be ranged weapons."
        Me.lbl_ToolWarning.Visible = False
        '
        'pn_Ranged
        '
        Me.pn_Ranged.Controls.Add(Me.lbl_AmmoHelp)
        Me.pn_Ranged.Controls.Add(Me.Label6)
        Me.pn_Ranged.Controls.Add(Me.cb_Ammunition)
        Me.pn_Ranged.Controls.Add(Me.Label3)
        Me.pn_Ranged.Controls.Add(Me.nup_MaxTargets)
        Me.pn_Ranged.Controls.Add(Me.Label7)
        Me.pn_Ranged.Controls.Add(Me.cb_ReloadSpeed)
        Me.pn_Ranged.Controls.Add(Me.nup_Sniping)
        Me.pn_Ranged.Controls.Add(Me.Label8)
        Me.pn_Ranged.Location = New System.Drawing.Point(0, 128)
        Me.pn_Ranged.Name = "pn_Ranged"
        Me.pn_Ranged.Size = New System.Drawing.Size(272, 144)
        Me.pn_Ranged.TabIndex = 28
        '
        'lbl_AmmoHelp
        '
        Me.lbl_AmmoHelp.ForeColor = System.Drawing.Color.Black
        Me.lbl_AmmoHelp.Location = New System.Drawing.Point(8, 104)
        Me.lbl_AmmoHelp.Name = "lbl_AmmoHelp"
        Me.lbl_AmmoHelp.Size = New System.Drawing.Size(272, 40)
        Me.lbl_AmmoHelp.TabIndex = 30
        Me.lbl_AmmoHelp.Text = "Pistol ammunition does not provide any advantages or disadvantages."
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Enabled = False
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(8, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(45, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Sniping:"
        '
        'cb_Ammunition
        '
        Me.cb_Ammunition.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Ammunition.Enabled = False
        Me.cb_Ammunition.FormattingEnabled = True
        Me.cb_Ammunition.Location = New System.Drawing.Point(8, 72)
        Me.cb_Ammunition.Name = "cb_Ammunition"
        Me.cb_Ammunition.Size = New System.Drawing.Size(121, 21)
        Me.cb_Ammunition.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Enabled = False
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(8, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(66, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Ammunition:"
        '
        'nup_MaxTargets
        '
        Me.nup_MaxTargets.Enabled = False
        Me.nup_MaxTargets.Location = New System.Drawing.Point(144, 24)
        Me.nup_MaxTargets.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_MaxTargets.Name = "nup_MaxTargets"
        Me.nup_MaxTargets.Size = New System.Drawing.Size(120, 21)
        Me.nup_MaxTargets.TabIndex = 14
        Me.nup_MaxTargets.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Enabled = False
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(144, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(93, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Maximum targets:"
        '
        'cb_ReloadSpeed
        '
        Me.cb_ReloadSpeed.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_ReloadSpeed.Enabled = False
        Me.cb_ReloadSpeed.FormattingEnabled = True
        Me.cb_ReloadSpeed.Location = New System.Drawing.Point(144, 72)
        Me.cb_ReloadSpeed.Name = "cb_ReloadSpeed"
        Me.cb_ReloadSpeed.Size = New System.Drawing.Size(121, 21)
        Me.cb_ReloadSpeed.TabIndex = 16
        '
        'nup_Sniping
        '
        Me.nup_Sniping.Enabled = False
        Me.nup_Sniping.Location = New System.Drawing.Point(8, 24)
        Me.nup_Sniping.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_Sniping.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Sniping.Name = "nup_Sniping"
        Me.nup_Sniping.Size = New System.Drawing.Size(120, 21)
        Me.nup_Sniping.TabIndex = 12
        Me.nup_Sniping.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Enabled = False
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(144, 56)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(76, 13)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Reload speed:"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.ForeColor = System.Drawing.Color.Black
        Me.Label16.Location = New System.Drawing.Point(144, 56)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(68, 13)
        Me.Label16.TabIndex = 27
        Me.Label16.Text = "Wield rating:"
        '
        'cb_WieldRating
        '
        Me.cb_WieldRating.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_WieldRating.FormattingEnabled = True
        Me.cb_WieldRating.Location = New System.Drawing.Point(144, 72)
        Me.cb_WieldRating.Name = "cb_WieldRating"
        Me.cb_WieldRating.Size = New System.Drawing.Size(121, 21)
        Me.cb_WieldRating.TabIndex = 26
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(144, 8)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(105, 13)
        Me.Label12.TabIndex = 21
        Me.Label12.Text = "Melee damage type:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(8, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(75, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Close combat:"
        '
        'cb_MeleeDamageType
        '
        Me.cb_MeleeDamageType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_MeleeDamageType.FormattingEnabled = True
        Me.cb_MeleeDamageType.Location = New System.Drawing.Point(144, 24)
        Me.cb_MeleeDamageType.Name = "cb_MeleeDamageType"
        Me.cb_MeleeDamageType.Size = New System.Drawing.Size(121, 21)
        Me.cb_MeleeDamageType.TabIndex = 20
        '
        'nup_CloseCombat
        '
        Me.nup_CloseCombat.Location = New System.Drawing.Point(8, 24)
        Me.nup_CloseCombat.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_CloseCombat.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_CloseCombat.Name = "nup_CloseCombat"
        Me.nup_CloseCombat.Size = New System.Drawing.Size(120, 21)
        Me.nup_CloseCombat.TabIndex = 8
        Me.nup_CloseCombat.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_Assault
        '
        Me.nup_Assault.Location = New System.Drawing.Point(8, 72)
        Me.nup_Assault.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_Assault.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Assault.Name = "nup_Assault"
        Me.nup_Assault.Size = New System.Drawing.Size(120, 21)
        Me.nup_Assault.TabIndex = 10
        Me.nup_Assault.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(8, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Assault:"
        '
        'check_Ranged
        '
        Me.check_Ranged.AutoSize = True
        Me.check_Ranged.ForeColor = System.Drawing.Color.Black
        Me.check_Ranged.Location = New System.Drawing.Point(8, 112)
        Me.check_Ranged.Name = "check_Ranged"
        Me.check_Ranged.Size = New System.Drawing.Size(104, 17)
        Me.check_Ranged.TabIndex = 0
        Me.check_Ranged.Text = "Ranged weapon"
        Me.check_Ranged.UseVisualStyleBackColor = True
        '
        'tp_ProtectionGear
        '
        Me.tp_ProtectionGear.Controls.Add(Me.cb_WornOnBody)
        Me.tp_ProtectionGear.Controls.Add(Me.Label17)
        Me.tp_ProtectionGear.Controls.Add(Me.Label2)
        Me.tp_ProtectionGear.Controls.Add(Me.nup_MeleeProtection)
        Me.tp_ProtectionGear.Controls.Add(Me.nup_RangedProtection)
        Me.tp_ProtectionGear.Controls.Add(Me.Label11)
        Me.tp_ProtectionGear.Controls.Add(Me.nup_Condition)
        Me.tp_ProtectionGear.Controls.Add(Me.Label14)
        Me.tp_ProtectionGear.Location = New System.Drawing.Point(4, 22)
        Me.tp_ProtectionGear.Name = "tp_ProtectionGear"
        Me.tp_ProtectionGear.Size = New System.Drawing.Size(720, 598)
        Me.tp_ProtectionGear.TabIndex = 5
        Me.tp_ProtectionGear.Text = "Protection gear"
        Me.tp_ProtectionGear.UseVisualStyleBackColor = True
        '
        'cb_WornOnBody
        '
        Me.cb_WornOnBody.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_WornOnBody.FormattingEnabled = True
        Me.cb_WornOnBody.Location = New System.Drawing.Point(144, 24)
        Me.cb_WornOnBody.Name = "cb_WornOnBody"
        Me.cb_WornOnBody.Size = New System.Drawing.Size(121, 21)
        Me.cb_WornOnBody.TabIndex = 20
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.ForeColor = System.Drawing.Color.Black
        Me.Label17.Location = New System.Drawing.Point(144, 8)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(79, 13)
        Me.Label17.TabIndex = 21
        Me.Label17.Text = "Worn on body:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(8, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(123, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Melee protection bonus:"
        '
        'nup_MeleeProtection
        '
        Me.nup_MeleeProtection.Location = New System.Drawing.Point(8, 24)
        Me.nup_MeleeProtection.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_MeleeProtection.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_MeleeProtection.Name = "nup_MeleeProtection"
        Me.nup_MeleeProtection.Size = New System.Drawing.Size(120, 21)
        Me.nup_MeleeProtection.TabIndex = 14
        Me.nup_MeleeProtection.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_RangedProtection
        '
        Me.nup_RangedProtection.Location = New System.Drawing.Point(8, 72)
        Me.nup_RangedProtection.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_RangedProtection.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_RangedProtection.Name = "nup_RangedProtection"
        Me.nup_RangedProtection.Size = New System.Drawing.Size(120, 21)
        Me.nup_RangedProtection.TabIndex = 16
        Me.nup_RangedProtection.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(8, 56)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(132, 13)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "Ranged protection bonus:"
        '
        'nup_Condition
        '
        Me.nup_Condition.Location = New System.Drawing.Point(8, 120)
        Me.nup_Condition.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_Condition.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Condition.Name = "nup_Condition"
        Me.nup_Condition.Size = New System.Drawing.Size(120, 21)
        Me.nup_Condition.TabIndex = 18
        Me.nup_Condition.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.Location = New System.Drawing.Point(8, 104)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(56, 13)
        Me.Label14.TabIndex = 19
        Me.Label14.Text = "Condition:"
        '
        'tp_Tool
        '
        Me.tp_Tool.Controls.Add(Me.check_ToolOnly)
        Me.tp_Tool.Controls.Add(Me.lbl_LabelTemplate)
        Me.tp_Tool.Controls.Add(Me.nup_NumericTemplate)
        Me.tp_Tool.Location = New System.Drawing.Point(4, 22)
        Me.tp_Tool.Name = "tp_Tool"
        Me.tp_Tool.Size = New System.Drawing.Size(720, 598)
        Me.tp_Tool.TabIndex = 2
        Me.tp_Tool.Text = "Tool"
        Me.tp_Tool.UseVisualStyleBackColor = True
        '
        'check_ToolOnly
        '
        Me.check_ToolOnly.AutoSize = True
        Me.check_ToolOnly.ForeColor = System.Drawing.Color.Black
        Me.check_ToolOnly.Location = New System.Drawing.Point(8, 8)
        Me.check_ToolOnly.Name = "check_ToolOnly"
        Me.check_ToolOnly.Size = New System.Drawing.Size(317, 17)
        Me.check_ToolOnly.TabIndex = 18
        Me.check_ToolOnly.Text = "Tool only? (This disables the weapon properties of this item.)"
        Me.check_ToolOnly.UseVisualStyleBackColor = True
        '
        'lbl_LabelTemplate
        '
        Me.lbl_LabelTemplate.AutoSize = True
        Me.lbl_LabelTemplate.ForeColor = System.Drawing.Color.Black
        Me.lbl_LabelTemplate.Location = New System.Drawing.Point(8, 40)
        Me.lbl_LabelTemplate.Name = "lbl_LabelTemplate"
        Me.lbl_LabelTemplate.Size = New System.Drawing.Size(123, 13)
        Me.lbl_LabelTemplate.TabIndex = 17
        Me.lbl_LabelTemplate.Text = "Melee protection bonus:"
        Me.lbl_LabelTemplate.Visible = False
        '
        'nup_NumericTemplate
        '
        Me.nup_NumericTemplate.Location = New System.Drawing.Point(8, 56)
        Me.nup_NumericTemplate.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_NumericTemplate.Name = "nup_NumericTemplate"
        Me.nup_NumericTemplate.Size = New System.Drawing.Size(120, 21)
        Me.nup_NumericTemplate.TabIndex = 16
        Me.nup_NumericTemplate.Visible = False
        '
        'tp_Food
        '
        Me.tp_Food.Controls.Add(Me.Label19)
        Me.tp_Food.Controls.Add(Me.nup_Norishment)
        Me.tp_Food.Controls.Add(Me.Label18)
        Me.tp_Food.Controls.Add(Me.cb_FoodType)
        Me.tp_Food.Location = New System.Drawing.Point(4, 22)
        Me.tp_Food.Name = "tp_Food"
        Me.tp_Food.Size = New System.Drawing.Size(720, 598)
        Me.tp_Food.TabIndex = 3
        Me.tp_Food.Text = "Food"
        Me.tp_Food.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.ForeColor = System.Drawing.Color.Black
        Me.Label19.Location = New System.Drawing.Point(8, 8)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(71, 13)
        Me.Label19.TabIndex = 25
        Me.Label19.Text = "Nourishment:"
        '
        'nup_Norishment
        '
        Me.nup_Norishment.Location = New System.Drawing.Point(8, 24)
        Me.nup_Norishment.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_Norishment.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Norishment.Name = "nup_Norishment"
        Me.nup_Norishment.Size = New System.Drawing.Size(120, 21)
        Me.nup_Norishment.TabIndex = 24
        Me.nup_Norishment.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.ForeColor = System.Drawing.Color.Black
        Me.Label18.Location = New System.Drawing.Point(144, 8)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(60, 13)
        Me.Label18.TabIndex = 23
        Me.Label18.Text = "Food type:"
        '
        'cb_FoodType
        '
        Me.cb_FoodType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_FoodType.FormattingEnabled = True
        Me.cb_FoodType.Location = New System.Drawing.Point(144, 24)
        Me.cb_FoodType.Name = "cb_FoodType"
        Me.cb_FoodType.Size = New System.Drawing.Size(121, 21)
        Me.cb_FoodType.TabIndex = 22
        '
        'tp_Medicine
        '
        Me.tp_Medicine.Controls.Add(Me.Label27)
        Me.tp_Medicine.Controls.Add(Me.Label23)
        Me.tp_Medicine.Controls.Add(Me.nup_Effectiveness)
        Me.tp_Medicine.Controls.Add(Me.cb_PainSuppress)
        Me.tp_Medicine.Controls.Add(Me.Label22)
        Me.tp_Medicine.Controls.Add(Me.cb_ZombieSuppress)
        Me.tp_Medicine.Controls.Add(Me.Label21)
        Me.tp_Medicine.Controls.Add(Me.lb_Injuries)
        Me.tp_Medicine.Controls.Add(Me.Label20)
        Me.tp_Medicine.Location = New System.Drawing.Point(4, 22)
        Me.tp_Medicine.Name = "tp_Medicine"
        Me.tp_Medicine.Size = New System.Drawing.Size(720, 598)
        Me.tp_Medicine.TabIndex = 4
        Me.tp_Medicine.Text = "Medicine"
        Me.tp_Medicine.UseVisualStyleBackColor = True
        '
        'Label27
        '
        Me.Label27.ForeColor = System.Drawing.Color.Black
        Me.Label27.Location = New System.Drawing.Point(344, 8)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(368, 40)
        Me.Label27.TabIndex = 30
        Me.Label27.Text = "Effectiveness only applies to medicine items that treat injuries. Items that supp" & _
    "ress the infection or pain have their effectiveness based on the drop-down lists" & _
    " below."
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.ForeColor = System.Drawing.Color.Black
        Me.Label23.Location = New System.Drawing.Point(216, 8)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(76, 13)
        Me.Label23.TabIndex = 27
        Me.Label23.Text = "Effectiveness:"
        '
        'nup_Effectiveness
        '
        Me.nup_Effectiveness.Location = New System.Drawing.Point(216, 24)
        Me.nup_Effectiveness.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_Effectiveness.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Effectiveness.Name = "nup_Effectiveness"
        Me.nup_Effectiveness.Size = New System.Drawing.Size(120, 21)
        Me.nup_Effectiveness.TabIndex = 26
        Me.nup_Effectiveness.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cb_PainSuppress
        '
        Me.cb_PainSuppress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_PainSuppress.FormattingEnabled = True
        Me.cb_PainSuppress.Items.AddRange(New Object() {"None", "Poor", "Average", "Good", "Excellent"})
        Me.cb_PainSuppress.Location = New System.Drawing.Point(216, 120)
        Me.cb_PainSuppress.Name = "cb_PainSuppress"
        Me.cb_PainSuppress.Size = New System.Drawing.Size(121, 21)
        Me.cb_PainSuppress.TabIndex = 25
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(216, 104)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(91, 13)
        Me.Label22.TabIndex = 24
        Me.Label22.Text = "Pain suppression:"
        '
        'cb_ZombieSuppress
        '
        Me.cb_ZombieSuppress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_ZombieSuppress.FormattingEnabled = True
        Me.cb_ZombieSuppress.Location = New System.Drawing.Point(216, 72)
        Me.cb_ZombieSuppress.Name = "cb_ZombieSuppress"
        Me.cb_ZombieSuppress.Size = New System.Drawing.Size(121, 21)
        Me.cb_ZombieSuppress.TabIndex = 23
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(216, 56)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(178, 13)
        Me.Label21.TabIndex = 3
        Me.Label21.Text = "Suppress zombie infection duration:"
        '
        'lb_Injuries
        '
        Me.lb_Injuries.FormattingEnabled = True
        Me.lb_Injuries.Location = New System.Drawing.Point(8, 27)
        Me.lb_Injuries.Name = "lb_Injuries"
        Me.lb_Injuries.Size = New System.Drawing.Size(200, 564)
        Me.lb_Injuries.TabIndex = 2
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(8, 8)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(79, 13)
        Me.Label20.TabIndex = 1
        Me.Label20.Text = "Treats injuries:"
        '
        'ItemEditorView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.btn_Import)
        Me.Controls.Add(Me.btn_Export)
        Me.Controls.Add(Me.tc_Properties)
        Me.Controls.Add(Me.tb_ItemNamePlural)
        Me.Controls.Add(Me.cb_TypeFilter)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.btn_Accept)
        Me.Controls.Add(Me.btn_NewItem)
        Me.Controls.Add(Me.btn_DeleteItem)
        Me.Controls.Add(Me.cb_SourceFilter)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.tb_ItemName)
        Me.Controls.Add(Me.lv_Items)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.Name = "ItemEditorView"
        Me.Size = New System.Drawing.Size(1024, 768)
        Me.tc_Properties.ResumeLayout(False)
        Me.tp_General.ResumeLayout(False)
        Me.tp_General.PerformLayout()
        Me.tp_Weapon.ResumeLayout(False)
        Me.tp_Weapon.PerformLayout()
        Me.pn_Ranged.ResumeLayout(False)
        Me.pn_Ranged.PerformLayout()
        CType(Me.nup_MaxTargets, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_Sniping, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_CloseCombat, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_Assault, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tp_ProtectionGear.ResumeLayout(False)
        Me.tp_ProtectionGear.PerformLayout()
        CType(Me.nup_MeleeProtection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_RangedProtection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_Condition, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tp_Tool.ResumeLayout(False)
        Me.tp_Tool.PerformLayout()
        CType(Me.nup_NumericTemplate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tp_Food.ResumeLayout(False)
        Me.tp_Food.PerformLayout()
        CType(Me.nup_Norishment, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tp_Medicine.ResumeLayout(False)
        Me.tp_Medicine.PerformLayout()
        CType(Me.nup_Effectiveness, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private components As System.ComponentModel.IContainer

End Class
