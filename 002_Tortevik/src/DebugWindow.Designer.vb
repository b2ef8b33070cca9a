Partial Class DebugWindow
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btn_MagicDebug = New System.Windows.Forms.Button
        Me.tb_Debug_Old = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.btn_AddFood = New System.Windows.Forms.Button
        Me.tc_DebugOptions = New System.Windows.Forms.TabControl
        Me.tp_Stats = New System.Windows.Forms.TabPage
        Me.tv_Debug = New Tortevik.DoubleBufferedTreeView
        Me.cms_Debug = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CollapseAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExpandAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tp_Tasks = New System.Windows.Forms.TabPage
        Me.tv_Location = New Tortevik.DoubleBufferedTreeView
        Me.tp_Cheats = New System.Windows.Forms.TabPage
        Me.nup_AddItemCount = New System.Windows.Forms.NumericUpDown
        Me.cb_AddItemList = New System.Windows.Forms.ComboBox
        Me.btn_AddItem = New System.Windows.Forms.Button
        Me.cb_DisableInjuries = New System.Windows.Forms.CheckBox
        Me.cb_WidgetDebug = New System.Windows.Forms.CheckBox
        Me.cb_DisableLogOutput = New System.Windows.Forms.CheckBox
        Me.cb_MagicDebug = New System.Windows.Forms.ComboBox
        Me.Button8 = New System.Windows.Forms.Button
        Me.cb_Injuries = New System.Windows.Forms.ComboBox
        Me.Button7 = New System.Windows.Forms.Button
        Me.Button6 = New System.Windows.Forms.Button
        Me.cb_Dilemmas = New System.Windows.Forms.ComboBox
        Me.btn_TriggerDilemma = New System.Windows.Forms.Button
        Me.cb_DisableDebugWindowUpdates = New System.Windows.Forms.CheckBox
        Me.cb_DisableDilemmas = New System.Windows.Forms.CheckBox
        Me.cb_DisableCombat = New System.Windows.Forms.CheckBox
        Me.btn_PauseResume = New System.Windows.Forms.Button
        Me.btn_AddZombiesToLocation = New System.Windows.Forms.Button
        Me.btn_PositionSurvivorsForCombat = New System.Windows.Forms.Button
        Me.cb_DisableBattleMap = New System.Windows.Forms.CheckBox
        Me.btn_SetBarricades = New System.Windows.Forms.Button
        Me.cb_DisableEvents = New System.Windows.Forms.CheckBox
        Me.cb_OneTickOnly = New System.Windows.Forms.CheckBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Button5 = New System.Windows.Forms.Button
        Me.Button4 = New System.Windows.Forms.Button
        Me.btn_Debug = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.tp_Output = New System.Windows.Forms.TabPage
        Me.tb_Debug = New System.Windows.Forms.RichTextBox
        Me.tp_TownMap = New System.Windows.Forms.TabPage
        Me.cb_MapSymbols = New System.Windows.Forms.CheckBox
        Me.cb_PlotCircle = New System.Windows.Forms.CheckBox
        Me.cb_SpotAllZombies = New System.Windows.Forms.CheckBox
        Me.cb_DrawGroups = New System.Windows.Forms.CheckBox
        Me.cb_MakeNoise = New System.Windows.Forms.CheckBox
        Me.cb_DrawNoise = New System.Windows.Forms.CheckBox
        Me.cb_DrawZombies = New System.Windows.Forms.CheckBox
        Me.cb_DrawAdjacentTownBits = New System.Windows.Forms.CheckBox
        Me.cb_DrawCollision = New System.Windows.Forms.CheckBox
        Me.tp_Relationships = New System.Windows.Forms.TabPage
        Me.lv_Relationships = New System.Windows.Forms.ListView
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.tp_Battle = New System.Windows.Forms.TabPage
        Me.pn_BattleLocationFrame = New Tortevik.DoubleBufferedPanel
        Me.tp_BattleResults = New System.Windows.Forms.TabPage
        Me.tb_BattleResults = New System.Windows.Forms.TextBox
        Me.tp_Diary = New System.Windows.Forms.TabPage
        Me.tv_DiaryEntries = New Tortevik.DoubleBufferedTreeView
        Me.tp_Renderer = New System.Windows.Forms.TabPage
        Me.cb_Assets = New System.Windows.Forms.ComboBox
        Me.tb_ShaderErrors = New System.Windows.Forms.TextBox
        Me.Button9 = New System.Windows.Forms.Button
        Me.cb_Shaders = New System.Windows.Forms.ComboBox
        Me.rtb_ShaderCode = New System.Windows.Forms.RichTextBox
        Me.pn_TestShader = New Tortevik.DoubleBufferedPanel
        Me.tp_Impromptu = New System.Windows.Forms.TabPage
        Me.nup_SimHandicap = New System.Windows.Forms.NumericUpDown
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.nup_SimGritMax = New System.Windows.Forms.NumericUpDown
        Me.nup_SimWitsMax = New System.Windows.Forms.NumericUpDown
        Me.nup_SimAcumenMax = New System.Windows.Forms.NumericUpDown
        Me.nup_SimVigourMax = New System.Windows.Forms.NumericUpDown
        Me.nup_SimRelationshipsMax = New System.Windows.Forms.NumericUpDown
        Me.nup_SimDuration = New System.Windows.Forms.NumericUpDown
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.nup_SimGrit = New System.Windows.Forms.NumericUpDown
        Me.Label9 = New System.Windows.Forms.Label
        Me.chk_SimVigourRandom = New System.Windows.Forms.CheckBox
        Me.nup_SimPercentRanged = New System.Windows.Forms.NumericUpDown
        Me.nup_SimWits = New System.Windows.Forms.NumericUpDown
        Me.chk_SimAcumenRandom = New System.Windows.Forms.CheckBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.lb_WeaponsAndAmmo = New System.Windows.Forms.ListBox
        Me.chk_SimWitsRandom = New System.Windows.Forms.CheckBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.tb_SimResults = New System.Windows.Forms.TextBox
        Me.chk_SimGritRandom = New System.Windows.Forms.CheckBox
        Me.cb_SimEnemyWeaponQuality = New System.Windows.Forms.ComboBox
        Me.nup_SimAcumen = New System.Windows.Forms.NumericUpDown
        Me.lbl_SimState = New System.Windows.Forms.Label
        Me.btn_RunImpromptuSim = New System.Windows.Forms.Button
        Me.nup_SimEnemySurvivors = New System.Windows.Forms.NumericUpDown
        Me.Label6 = New System.Windows.Forms.Label
        Me.cb_WeaponsAndAmmo = New System.Windows.Forms.ComboBox
        Me.nup_Iterations = New System.Windows.Forms.NumericUpDown
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.btn_AddWeapon = New System.Windows.Forms.Button
        Me.Label10 = New System.Windows.Forms.Label
        Me.nup_SimSurvivors = New System.Windows.Forms.NumericUpDown
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.chk_SimRelationshipsRandom = New System.Windows.Forms.CheckBox
        Me.nup_SimVigour = New System.Windows.Forms.NumericUpDown
        Me.nup_SimRelationships = New System.Windows.Forms.NumericUpDown
        Me.BattleResultTimer = New System.Windows.Forms.Timer(Me.components)
        Me.pn_BattleLocation = New Tortevik.DoubleBufferedPanel
        Me.tc_DebugOptions.SuspendLayout()
        Me.tp_Stats.SuspendLayout()
        Me.cms_Debug.SuspendLayout()
        Me.tp_Tasks.SuspendLayout()
        Me.tp_Cheats.SuspendLayout()
        CType(Me.nup_AddItemCount, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.tp_Output.SuspendLayout()
        Me.tp_TownMap.SuspendLayout()
        Me.tp_Relationships.SuspendLayout()
        Me.tp_Battle.SuspendLayout()
        Me.tp_BattleResults.SuspendLayout()
        Me.tp_Diary.SuspendLayout()
        Me.tp_Renderer.SuspendLayout()
        Me.tp_Impromptu.SuspendLayout()
        CType(Me.nup_SimHandicap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimGritMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimWitsMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimAcumenMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimVigourMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimRelationshipsMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimDuration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimGrit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimPercentRanged, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimWits, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimAcumen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimEnemySurvivors, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_Iterations, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimSurvivors, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimVigour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nup_SimRelationships, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btn_MagicDebug
        '
        Me.btn_MagicDebug.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_MagicDebug.Location = New System.Drawing.Point(0, 487)
        Me.btn_MagicDebug.Name = "btn_MagicDebug"
        Me.btn_MagicDebug.Size = New System.Drawing.Size(899, 32)
        Me.btn_MagicDebug.TabIndex = 3
        Me.btn_MagicDebug.Text = "Magic debug button"
        Me.btn_MagicDebug.UseVisualStyleBackColor = True
        Me.btn_MagicDebug.Visible = False
        '
        'tb_Debug_Old
        '
        Me.tb_Debug_Old.BackColor = System.Drawing.Color.White
        Me.tb_Debug_Old.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_Debug_Old.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_Debug_Old.Location = New System.Drawing.Point(0, 0)
        Me.tb_Debug_Old.Multiline = True
        Me.tb_Debug_Old.Name = "tb_Debug_Old"
        Me.tb_Debug_Old.ReadOnly = True
        Me.tb_Debug_Old.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_Debug_Old.Size = New System.Drawing.Size(891, 490)
        Me.tb_Debug_Old.TabIndex = 4
        Me.tb_Debug_Old.Visible = False
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(8, 64)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(392, 48)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Add barricades"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btn_AddFood
        '
        Me.btn_AddFood.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_AddFood.Location = New System.Drawing.Point(8, 8)
        Me.btn_AddFood.Name = "btn_AddFood"
        Me.btn_AddFood.Size = New System.Drawing.Size(392, 48)
        Me.btn_AddFood.TabIndex = 0
        Me.btn_AddFood.Text = "Add food"
        Me.btn_AddFood.UseVisualStyleBackColor = True
        '
        'tc_DebugOptions
        '
        Me.tc_DebugOptions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Stats)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Tasks)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Cheats)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Output)
        Me.tc_DebugOptions.Controls.Add(Me.tp_TownMap)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Relationships)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Battle)
        Me.tc_DebugOptions.Controls.Add(Me.tp_BattleResults)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Diary)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Renderer)
        Me.tc_DebugOptions.Controls.Add(Me.tp_Impromptu)
        Me.tc_DebugOptions.Location = New System.Drawing.Point(0, 0)
        Me.tc_DebugOptions.Multiline = True
        Me.tc_DebugOptions.Name = "tc_DebugOptions"
        Me.tc_DebugOptions.SelectedIndex = 0
        Me.tc_DebugOptions.Size = New System.Drawing.Size(899, 516)
        Me.tc_DebugOptions.TabIndex = 7
        Me.tc_DebugOptions.TabStop = False
        '
        'tp_Stats
        '
        Me.tp_Stats.Controls.Add(Me.tv_Debug)
        Me.tp_Stats.Location = New System.Drawing.Point(4, 22)
        Me.tp_Stats.Name = "tp_Stats"
        Me.tp_Stats.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_Stats.Size = New System.Drawing.Size(891, 490)
        Me.tp_Stats.TabIndex = 0
        Me.tp_Stats.Text = "Stats"
        Me.tp_Stats.UseVisualStyleBackColor = True
        '
        'tv_Debug
        '
        Me.tv_Debug.ContextMenuStrip = Me.cms_Debug
        Me.tv_Debug.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv_Debug.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tv_Debug.Location = New System.Drawing.Point(3, 3)
        Me.tv_Debug.Name = "tv_Debug"
        Me.tv_Debug.Size = New System.Drawing.Size(885, 484)
        Me.tv_Debug.TabIndex = 2
        '
        'cms_Debug
        '
        Me.cms_Debug.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CollapseAllToolStripMenuItem, Me.ExpandAllToolStripMenuItem})
        Me.cms_Debug.Name = "cms_Debug"
        Me.cms_Debug.Size = New System.Drawing.Size(135, 48)
        '
        'CollapseAllToolStripMenuItem
        '
        Me.CollapseAllToolStripMenuItem.Name = "CollapseAllToolStripMenuItem"
        Me.CollapseAllToolStripMenuItem.Size = New System.Drawing.Size(134, 22)
        Me.CollapseAllToolStripMenuItem.Text = "Collapse all"
        '
        'ExpandAllToolStripMenuItem
        '
        Me.ExpandAllToolStripMenuItem.Name = "ExpandAllToolStripMenuItem"
        Me.ExpandAllToolStripMenuItem.Size = New System.Drawing.Size(134, 22)
        Me.ExpandAllToolStripMenuItem.Text = "Expand all"
        '
        'tp_Tasks
        '
        Me.tp_Tasks.Controls.Add(Me.tv_Location)
        Me.tp_Tasks.Location = New System.Drawing.Point(4, 22)
        Me.tp_Tasks.Name = "tp_Tasks"
        Me.tp_Tasks.Size = New System.Drawing.Size(891, 490)
        Me.tp_Tasks.TabIndex = 5
        Me.tp_Tasks.Text = "Location"
        Me.tp_Tasks.UseVisualStyleBackColor = True
        '
        'tv_Location
        '
        Me.tv_Location.ContextMenuStrip = Me.cms_Debug
        Me.tv_Location.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv_Location.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tv_Location.Location = New System.Drawing.Point(0, 0)
        Me.tv_Location.Name = "tv_Location"
        Me.tv_Location.Size = New System.Drawing.Size(891, 490)
        Me.tv_Location.TabIndex = 0
        '
        'tp_Cheats
        '
        Me.tp_Cheats.Controls.Add(Me.nup_AddItemCount)
        Me.tp_Cheats.Controls.Add(Me.cb_AddItemList)
        Me.tp_Cheats.Controls.Add(Me.btn_AddItem)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableInjuries)
        Me.tp_Cheats.Controls.Add(Me.cb_WidgetDebug)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableLogOutput)
        Me.tp_Cheats.Controls.Add(Me.cb_MagicDebug)
        Me.tp_Cheats.Controls.Add(Me.Button8)
        Me.tp_Cheats.Controls.Add(Me.cb_Injuries)
        Me.tp_Cheats.Controls.Add(Me.Button7)
        Me.tp_Cheats.Controls.Add(Me.Button6)
        Me.tp_Cheats.Controls.Add(Me.cb_Dilemmas)
        Me.tp_Cheats.Controls.Add(Me.btn_TriggerDilemma)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableDebugWindowUpdates)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableDilemmas)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableCombat)
        Me.tp_Cheats.Controls.Add(Me.btn_PauseResume)
        Me.tp_Cheats.Controls.Add(Me.btn_AddZombiesToLocation)
        Me.tp_Cheats.Controls.Add(Me.btn_PositionSurvivorsForCombat)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableBattleMap)
        Me.tp_Cheats.Controls.Add(Me.btn_SetBarricades)
        Me.tp_Cheats.Controls.Add(Me.cb_DisableEvents)
        Me.tp_Cheats.Controls.Add(Me.cb_OneTickOnly)
        Me.tp_Cheats.Controls.Add(Me.Panel1)
        Me.tp_Cheats.Controls.Add(Me.Button3)
        Me.tp_Cheats.Location = New System.Drawing.Point(4, 22)
        Me.tp_Cheats.Name = "tp_Cheats"
        Me.tp_Cheats.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_Cheats.Size = New System.Drawing.Size(891, 490)
        Me.tp_Cheats.TabIndex = 1
        Me.tp_Cheats.Text = "Cheats"
        Me.tp_Cheats.UseVisualStyleBackColor = True
        '
        'nup_AddItemCount
        '
        Me.nup_AddItemCount.Location = New System.Drawing.Point(200, 176)
        Me.nup_AddItemCount.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nup_AddItemCount.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_AddItemCount.Name = "nup_AddItemCount"
        Me.nup_AddItemCount.Size = New System.Drawing.Size(80, 21)
        Me.nup_AddItemCount.TabIndex = 31
        Me.nup_AddItemCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.nup_AddItemCount.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cb_AddItemList
        '
        Me.cb_AddItemList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_AddItemList.FormattingEnabled = True
        Me.cb_AddItemList.Location = New System.Drawing.Point(8, 176)
        Me.cb_AddItemList.Name = "cb_AddItemList"
        Me.cb_AddItemList.Size = New System.Drawing.Size(184, 21)
        Me.cb_AddItemList.TabIndex = 30
        '
        'btn_AddItem
        '
        Me.btn_AddItem.Location = New System.Drawing.Point(288, 176)
        Me.btn_AddItem.Name = "btn_AddItem"
        Me.btn_AddItem.Size = New System.Drawing.Size(112, 23)
        Me.btn_AddItem.TabIndex = 29
        Me.btn_AddItem.Text = "Add items"
        Me.btn_AddItem.UseVisualStyleBackColor = True
        '
        'cb_DisableInjuries
        '
        Me.cb_DisableInjuries.AutoSize = True
        Me.cb_DisableInjuries.Location = New System.Drawing.Point(296, 56)
        Me.cb_DisableInjuries.Name = "cb_DisableInjuries"
        Me.cb_DisableInjuries.Size = New System.Drawing.Size(97, 17)
        Me.cb_DisableInjuries.TabIndex = 28
        Me.cb_DisableInjuries.Text = "Disable injuries"
        Me.cb_DisableInjuries.UseVisualStyleBackColor = True
        '
        'cb_WidgetDebug
        '
        Me.cb_WidgetDebug.AutoSize = True
        Me.cb_WidgetDebug.Location = New System.Drawing.Point(296, 32)
        Me.cb_WidgetDebug.Name = "cb_WidgetDebug"
        Me.cb_WidgetDebug.Size = New System.Drawing.Size(93, 17)
        Me.cb_WidgetDebug.TabIndex = 27
        Me.cb_WidgetDebug.Text = "Widget debug"
        Me.cb_WidgetDebug.UseVisualStyleBackColor = True
        '
        'cb_DisableLogOutput
        '
        Me.cb_DisableLogOutput.AutoSize = True
        Me.cb_DisableLogOutput.Location = New System.Drawing.Point(296, 8)
        Me.cb_DisableLogOutput.Name = "cb_DisableLogOutput"
        Me.cb_DisableLogOutput.Size = New System.Drawing.Size(95, 17)
        Me.cb_DisableLogOutput.TabIndex = 26
        Me.cb_DisableLogOutput.Text = "Disable output"
        Me.cb_DisableLogOutput.UseVisualStyleBackColor = True
        '
        'cb_MagicDebug
        '
        Me.cb_MagicDebug.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_MagicDebug.FormattingEnabled = True
        Me.cb_MagicDebug.Location = New System.Drawing.Point(200, 304)
        Me.cb_MagicDebug.Name = "cb_MagicDebug"
        Me.cb_MagicDebug.Size = New System.Drawing.Size(200, 21)
        Me.cb_MagicDebug.TabIndex = 25
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(8, 272)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(184, 23)
        Me.Button8.TabIndex = 24
        Me.Button8.Text = "Treat random, 1st survivor"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'cb_Injuries
        '
        Me.cb_Injuries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Injuries.FormattingEnabled = True
        Me.cb_Injuries.Location = New System.Drawing.Point(200, 240)
        Me.cb_Injuries.Name = "cb_Injuries"
        Me.cb_Injuries.Size = New System.Drawing.Size(200, 21)
        Me.cb_Injuries.TabIndex = 23
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(8, 240)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(184, 23)
        Me.Button7.TabIndex = 22
        Me.Button7.Text = "Inflict injury, 1st survivor"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(8, 144)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(392, 23)
        Me.Button6.TabIndex = 21
        Me.Button6.Text = "Reveal all items at location"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'cb_Dilemmas
        '
        Me.cb_Dilemmas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Dilemmas.FormattingEnabled = True
        Me.cb_Dilemmas.Location = New System.Drawing.Point(200, 208)
        Me.cb_Dilemmas.Name = "cb_Dilemmas"
        Me.cb_Dilemmas.Size = New System.Drawing.Size(200, 21)
        Me.cb_Dilemmas.TabIndex = 20
        '
        'btn_TriggerDilemma
        '
        Me.btn_TriggerDilemma.Location = New System.Drawing.Point(8, 208)
        Me.btn_TriggerDilemma.Name = "btn_TriggerDilemma"
        Me.btn_TriggerDilemma.Size = New System.Drawing.Size(184, 23)
        Me.btn_TriggerDilemma.TabIndex = 19
        Me.btn_TriggerDilemma.Text = "Trigger dilemma"
        Me.btn_TriggerDilemma.UseVisualStyleBackColor = True
        '
        'cb_DisableDebugWindowUpdates
        '
        Me.cb_DisableDebugWindowUpdates.AutoSize = True
        Me.cb_DisableDebugWindowUpdates.Location = New System.Drawing.Point(120, 56)
        Me.cb_DisableDebugWindowUpdates.Name = "cb_DisableDebugWindowUpdates"
        Me.cb_DisableDebugWindowUpdates.Size = New System.Drawing.Size(174, 17)
        Me.cb_DisableDebugWindowUpdates.TabIndex = 18
        Me.cb_DisableDebugWindowUpdates.Text = "Disable debug window updates"
        Me.cb_DisableDebugWindowUpdates.UseVisualStyleBackColor = True
        '
        'cb_DisableDilemmas
        '
        Me.cb_DisableDilemmas.AutoSize = True
        Me.cb_DisableDilemmas.Location = New System.Drawing.Point(8, 56)
        Me.cb_DisableDilemmas.Name = "cb_DisableDilemmas"
        Me.cb_DisableDilemmas.Size = New System.Drawing.Size(106, 17)
        Me.cb_DisableDilemmas.TabIndex = 17
        Me.cb_DisableDilemmas.Text = "Disable dilemmas"
        Me.cb_DisableDilemmas.UseVisualStyleBackColor = True
        '
        'cb_DisableCombat
        '
        Me.cb_DisableCombat.AutoSize = True
        Me.cb_DisableCombat.Location = New System.Drawing.Point(8, 32)
        Me.cb_DisableCombat.Name = "cb_DisableCombat"
        Me.cb_DisableCombat.Size = New System.Drawing.Size(98, 17)
        Me.cb_DisableCombat.TabIndex = 16
        Me.cb_DisableCombat.Text = "Disable combat"
        Me.cb_DisableCombat.UseVisualStyleBackColor = True
        '
        'btn_PauseResume
        '
        Me.btn_PauseResume.Location = New System.Drawing.Point(216, 360)
        Me.btn_PauseResume.Name = "btn_PauseResume"
        Me.btn_PauseResume.Size = New System.Drawing.Size(184, 23)
        Me.btn_PauseResume.TabIndex = 15
        Me.btn_PauseResume.Text = "Pause / resume simulation"
        Me.btn_PauseResume.UseVisualStyleBackColor = True
        Me.btn_PauseResume.Visible = False
        '
        'btn_AddZombiesToLocation
        '
        Me.btn_AddZombiesToLocation.Location = New System.Drawing.Point(208, 112)
        Me.btn_AddZombiesToLocation.Name = "btn_AddZombiesToLocation"
        Me.btn_AddZombiesToLocation.Size = New System.Drawing.Size(192, 23)
        Me.btn_AddZombiesToLocation.TabIndex = 14
        Me.btn_AddZombiesToLocation.Text = "Add zombies to location"
        Me.btn_AddZombiesToLocation.UseVisualStyleBackColor = True
        '
        'btn_PositionSurvivorsForCombat
        '
        Me.btn_PositionSurvivorsForCombat.Location = New System.Drawing.Point(8, 112)
        Me.btn_PositionSurvivorsForCombat.Name = "btn_PositionSurvivorsForCombat"
        Me.btn_PositionSurvivorsForCombat.Size = New System.Drawing.Size(192, 23)
        Me.btn_PositionSurvivorsForCombat.TabIndex = 13
        Me.btn_PositionSurvivorsForCombat.Text = "Position survivors for combat"
        Me.btn_PositionSurvivorsForCombat.UseVisualStyleBackColor = True
        '
        'cb_DisableBattleMap
        '
        Me.cb_DisableBattleMap.AutoSize = True
        Me.cb_DisableBattleMap.Location = New System.Drawing.Point(120, 32)
        Me.cb_DisableBattleMap.Name = "cb_DisableBattleMap"
        Me.cb_DisableBattleMap.Size = New System.Drawing.Size(114, 17)
        Me.cb_DisableBattleMap.TabIndex = 12
        Me.cb_DisableBattleMap.Text = "Disable battle map"
        Me.cb_DisableBattleMap.UseVisualStyleBackColor = True
        '
        'btn_SetBarricades
        '
        Me.btn_SetBarricades.Location = New System.Drawing.Point(8, 80)
        Me.btn_SetBarricades.Name = "btn_SetBarricades"
        Me.btn_SetBarricades.Size = New System.Drawing.Size(392, 23)
        Me.btn_SetBarricades.TabIndex = 11
        Me.btn_SetBarricades.Text = "Set all starting location barricades to 50%"
        Me.btn_SetBarricades.UseVisualStyleBackColor = True
        '
        'cb_DisableEvents
        '
        Me.cb_DisableEvents.AutoSize = True
        Me.cb_DisableEvents.Location = New System.Drawing.Point(120, 8)
        Me.cb_DisableEvents.Name = "cb_DisableEvents"
        Me.cb_DisableEvents.Size = New System.Drawing.Size(96, 17)
        Me.cb_DisableEvents.TabIndex = 10
        Me.cb_DisableEvents.Text = "Disable events"
        Me.cb_DisableEvents.UseVisualStyleBackColor = True
        '
        'cb_OneTickOnly
        '
        Me.cb_OneTickOnly.AutoSize = True
        Me.cb_OneTickOnly.Location = New System.Drawing.Point(8, 8)
        Me.cb_OneTickOnly.Name = "cb_OneTickOnly"
        Me.cb_OneTickOnly.Size = New System.Drawing.Size(106, 17)
        Me.cb_OneTickOnly.TabIndex = 9
        Me.cb_OneTickOnly.Text = "One tick only sim"
        Me.cb_OneTickOnly.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btn_AddFood)
        Me.Panel1.Controls.Add(Me.Button5)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Controls.Add(Me.Button4)
        Me.Panel1.Controls.Add(Me.btn_Debug)
        Me.Panel1.Controls.Add(Me.Button2)
        Me.Panel1.Location = New System.Drawing.Point(384, 328)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(16, 12)
        Me.Panel1.TabIndex = 8
        Me.Panel1.Visible = False
        '
        'Button5
        '
        Me.Button5.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button5.Location = New System.Drawing.Point(120, 136)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(160, 48)
        Me.Button5.TabIndex = 6
        Me.Button5.Text = "Debug"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button4.Location = New System.Drawing.Point(224, 200)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(160, 48)
        Me.Button4.TabIndex = 5
        Me.Button4.Text = "build loc"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'btn_Debug
        '
        Me.btn_Debug.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Debug.Location = New System.Drawing.Point(240, 272)
        Me.btn_Debug.Name = "btn_Debug"
        Me.btn_Debug.Size = New System.Drawing.Size(160, 48)
        Me.btn_Debug.TabIndex = 2
        Me.btn_Debug.Text = "Debug"
        Me.btn_Debug.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(8, 264)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(160, 48)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Make Map"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.Location = New System.Drawing.Point(8, 304)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(184, 24)
        Me.Button3.TabIndex = 4
        Me.Button3.Text = "Magic debug button"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'tp_Output
        '
        Me.tp_Output.Controls.Add(Me.tb_Debug)
        Me.tp_Output.Controls.Add(Me.tb_Debug_Old)
        Me.tp_Output.Location = New System.Drawing.Point(4, 22)
        Me.tp_Output.Name = "tp_Output"
        Me.tp_Output.Size = New System.Drawing.Size(891, 490)
        Me.tp_Output.TabIndex = 4
        Me.tp_Output.Text = "Output"
        Me.tp_Output.UseVisualStyleBackColor = True
        '
        'tb_Debug
        '
        Me.tb_Debug.BackColor = System.Drawing.Color.White
        Me.tb_Debug.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.tb_Debug.DetectUrls = False
        Me.tb_Debug.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_Debug.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_Debug.Location = New System.Drawing.Point(0, 0)
        Me.tb_Debug.Name = "tb_Debug"
        Me.tb_Debug.ReadOnly = True
        Me.tb_Debug.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.tb_Debug.Size = New System.Drawing.Size(891, 490)
        Me.tb_Debug.TabIndex = 5
        Me.tb_Debug.Text = ""
        '
        'tp_TownMap
        '
        Me.tp_TownMap.Controls.Add(Me.cb_MapSymbols)
        Me.tp_TownMap.Controls.Add(Me.cb_PlotCircle)
        Me.tp_TownMap.Controls.Add(Me.cb_SpotAllZombies)
        Me.tp_TownMap.Controls.Add(Me.cb_DrawGroups)
        Me.tp_TownMap.Controls.Add(Me.cb_MakeNoise)
        Me.tp_TownMap.Controls.Add(Me.cb_DrawNoise)
        Me.tp_TownMap.Controls.Add(Me.cb_DrawZombies)
        Me.tp_TownMap.Controls.Add(Me.cb_DrawAdjacentTownBits)
        Me.tp_TownMap.Controls.Add(Me.cb_DrawCollision)
        Me.tp_TownMap.Location = New System.Drawing.Point(4, 22)
        Me.tp_TownMap.Name = "tp_TownMap"
        Me.tp_TownMap.Size = New System.Drawing.Size(891, 490)
        Me.tp_TownMap.TabIndex = 6
        Me.tp_TownMap.Text = "Town map"
        Me.tp_TownMap.UseVisualStyleBackColor = True
        '
        'cb_MapSymbols
        '
        Me.cb_MapSymbols.AutoSize = True
        Me.cb_MapSymbols.Location = New System.Drawing.Point(304, 56)
        Me.cb_MapSymbols.Name = "cb_MapSymbols"
        Me.cb_MapSymbols.Size = New System.Drawing.Size(105, 17)
        Me.cb_MapSymbols.TabIndex = 8
        Me.cb_MapSymbols.Text = "Set map symbols"
        Me.cb_MapSymbols.UseVisualStyleBackColor = True
        '
        'cb_PlotCircle
        '
        Me.cb_PlotCircle.AutoSize = True
        Me.cb_PlotCircle.Location = New System.Drawing.Point(304, 32)
        Me.cb_PlotCircle.Name = "cb_PlotCircle"
        Me.cb_PlotCircle.Size = New System.Drawing.Size(72, 17)
        Me.cb_PlotCircle.TabIndex = 7
        Me.cb_PlotCircle.Text = "Plot circle"
        Me.cb_PlotCircle.UseVisualStyleBackColor = True
        '
        'cb_SpotAllZombies
        '
        Me.cb_SpotAllZombies.AutoSize = True
        Me.cb_SpotAllZombies.Location = New System.Drawing.Point(8, 128)
        Me.cb_SpotAllZombies.Name = "cb_SpotAllZombies"
        Me.cb_SpotAllZombies.Size = New System.Drawing.Size(102, 17)
        Me.cb_SpotAllZombies.TabIndex = 6
        Me.cb_SpotAllZombies.Text = "Spot all zombies"
        Me.cb_SpotAllZombies.UseVisualStyleBackColor = True
        '
        'cb_DrawGroups
        '
        Me.cb_DrawGroups.AutoSize = True
        Me.cb_DrawGroups.Location = New System.Drawing.Point(8, 104)
        Me.cb_DrawGroups.Name = "cb_DrawGroups"
        Me.cb_DrawGroups.Size = New System.Drawing.Size(155, 17)
        Me.cb_DrawGroups.TabIndex = 5
        Me.cb_DrawGroups.Text = "Draw survivor move groups"
        Me.cb_DrawGroups.UseVisualStyleBackColor = True
        '
        'cb_MakeNoise
        '
        Me.cb_MakeNoise.AutoSize = True
        Me.cb_MakeNoise.Location = New System.Drawing.Point(304, 8)
        Me.cb_MakeNoise.Name = "cb_MakeNoise"
        Me.cb_MakeNoise.Size = New System.Drawing.Size(81, 17)
        Me.cb_MakeNoise.TabIndex = 4
        Me.cb_MakeNoise.Text = "Make noise"
        Me.cb_MakeNoise.UseVisualStyleBackColor = True
        '
        'cb_DrawNoise
        '
        Me.cb_DrawNoise.AutoSize = True
        Me.cb_DrawNoise.Location = New System.Drawing.Point(8, 80)
        Me.cb_DrawNoise.Name = "cb_DrawNoise"
        Me.cb_DrawNoise.Size = New System.Drawing.Size(79, 17)
        Me.cb_DrawNoise.TabIndex = 3
        Me.cb_DrawNoise.Text = "Draw noise"
        Me.cb_DrawNoise.UseVisualStyleBackColor = True
        '
        'cb_DrawZombies
        '
        Me.cb_DrawZombies.AutoSize = True
        Me.cb_DrawZombies.Location = New System.Drawing.Point(8, 56)
        Me.cb_DrawZombies.Name = "cb_DrawZombies"
        Me.cb_DrawZombies.Size = New System.Drawing.Size(92, 17)
        Me.cb_DrawZombies.TabIndex = 2
        Me.cb_DrawZombies.Text = "Draw zombies"
        Me.cb_DrawZombies.UseVisualStyleBackColor = True
        '
        'cb_DrawAdjacentTownBits
        '
        Me.cb_DrawAdjacentTownBits.AutoSize = True
        Me.cb_DrawAdjacentTownBits.Location = New System.Drawing.Point(8, 32)
        Me.cb_DrawAdjacentTownBits.Name = "cb_DrawAdjacentTownBits"
        Me.cb_DrawAdjacentTownBits.Size = New System.Drawing.Size(140, 17)
        Me.cb_DrawAdjacentTownBits.TabIndex = 1
        Me.cb_DrawAdjacentTownBits.Text = "Draw adjacent town bits"
        Me.cb_DrawAdjacentTownBits.UseVisualStyleBackColor = True
        '
        'cb_DrawCollision
        '
        Me.cb_DrawCollision.AutoSize = True
        Me.cb_DrawCollision.Location = New System.Drawing.Point(8, 8)
        Me.cb_DrawCollision.Name = "cb_DrawCollision"
        Me.cb_DrawCollision.Size = New System.Drawing.Size(91, 17)
        Me.cb_DrawCollision.TabIndex = 0
        Me.cb_DrawCollision.Text = "Draw collision"
        Me.cb_DrawCollision.UseVisualStyleBackColor = True
        '
        'tp_Relationships
        '
        Me.tp_Relationships.Controls.Add(Me.lv_Relationships)
        Me.tp_Relationships.Location = New System.Drawing.Point(4, 22)
        Me.tp_Relationships.Name = "tp_Relationships"
        Me.tp_Relationships.Size = New System.Drawing.Size(891, 490)
        Me.tp_Relationships.TabIndex = 7
        Me.tp_Relationships.Text = "Relationships"
        Me.tp_Relationships.UseVisualStyleBackColor = True
        '
        'lv_Relationships
        '
        Me.lv_Relationships.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lv_Relationships.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lv_Relationships.GridLines = True
        Me.lv_Relationships.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lv_Relationships.Location = New System.Drawing.Point(0, 0)
        Me.lv_Relationships.MultiSelect = False
        Me.lv_Relationships.Name = "lv_Relationships"
        Me.lv_Relationships.Size = New System.Drawing.Size(891, 490)
        Me.lv_Relationships.SmallImageList = Me.ImageList1
        Me.lv_Relationships.StateImageList = Me.ImageList1
        Me.lv_Relationships.TabIndex = 0
        Me.lv_Relationships.UseCompatibleStateImageBehavior = False
        Me.lv_Relationships.View = System.Windows.Forms.View.Details
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(1, 32)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'tp_Battle
        '
        Me.tp_Battle.Controls.Add(Me.pn_BattleLocationFrame)
        Me.tp_Battle.Location = New System.Drawing.Point(4, 22)
        Me.tp_Battle.Name = "tp_Battle"
        Me.tp_Battle.Size = New System.Drawing.Size(891, 490)
        Me.tp_Battle.TabIndex = 8
        Me.tp_Battle.Text = "Battle map"
        Me.tp_Battle.UseVisualStyleBackColor = True
        '
        'pn_BattleLocationFrame
        '
        Me.pn_BattleLocationFrame.AltBackground = False
        Me.pn_BattleLocationFrame.AutoScroll = True
        Me.pn_BattleLocationFrame.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pn_BattleLocationFrame.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pn_BattleLocationFrame.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pn_BattleLocationFrame.Location = New System.Drawing.Point(0, 0)
        Me.pn_BattleLocationFrame.Name = "pn_BattleLocationFrame"
        Me.pn_BattleLocationFrame.NewBackgroundRendering = False
        Me.pn_BattleLocationFrame.NormalBackgroundRendering = True
        Me.pn_BattleLocationFrame.Size = New System.Drawing.Size(891, 490)
        Me.pn_BattleLocationFrame.SuppressPainting = False
        Me.pn_BattleLocationFrame.TabIndex = 0
        '
        'tp_BattleResults
        '
        Me.tp_BattleResults.Controls.Add(Me.tb_BattleResults)
        Me.tp_BattleResults.Location = New System.Drawing.Point(4, 22)
        Me.tp_BattleResults.Name = "tp_BattleResults"
        Me.tp_BattleResults.Size = New System.Drawing.Size(891, 490)
        Me.tp_BattleResults.TabIndex = 10
        Me.tp_BattleResults.Text = "Battle results"
        Me.tp_BattleResults.UseVisualStyleBackColor = True
        '
        'tb_BattleResults
        '
        Me.tb_BattleResults.BackColor = System.Drawing.Color.White
        Me.tb_BattleResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_BattleResults.Location = New System.Drawing.Point(0, 0)
        Me.tb_BattleResults.Multiline = True
        Me.tb_BattleResults.Name = "tb_BattleResults"
        Me.tb_BattleResults.ReadOnly = True
        Me.tb_BattleResults.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_BattleResults.Size = New System.Drawing.Size(891, 490)
        Me.tb_BattleResults.TabIndex = 1
        '
        'tp_Diary
        '
        Me.tp_Diary.Controls.Add(Me.tv_DiaryEntries)
        Me.tp_Diary.Location = New System.Drawing.Point(4, 22)
        Me.tp_Diary.Name = "tp_Diary"
        Me.tp_Diary.Size = New System.Drawing.Size(891, 490)
        Me.tp_Diary.TabIndex = 9
        Me.tp_Diary.Text = "Diary"
        Me.tp_Diary.UseVisualStyleBackColor = True
        '
        'tv_DiaryEntries
        '
        Me.tv_DiaryEntries.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv_DiaryEntries.Location = New System.Drawing.Point(0, 0)
        Me.tv_DiaryEntries.Name = "tv_DiaryEntries"
        Me.tv_DiaryEntries.Size = New System.Drawing.Size(891, 490)
        Me.tv_DiaryEntries.TabIndex = 0
        '
        'tp_Renderer
        '
        Me.tp_Renderer.Controls.Add(Me.cb_Assets)
        Me.tp_Renderer.Controls.Add(Me.tb_ShaderErrors)
        Me.tp_Renderer.Controls.Add(Me.Button9)
        Me.tp_Renderer.Controls.Add(Me.cb_Shaders)
        Me.tp_Renderer.Controls.Add(Me.rtb_ShaderCode)
        Me.tp_Renderer.Controls.Add(Me.pn_TestShader)
        Me.tp_Renderer.Location = New System.Drawing.Point(4, 22)
        Me.tp_Renderer.Name = "tp_Renderer"
        Me.tp_Renderer.Size = New System.Drawing.Size(891, 490)
        Me.tp_Renderer.TabIndex = 11
        Me.tp_Renderer.Text = "Shaders"
        Me.tp_Renderer.UseVisualStyleBackColor = True
        '
        'cb_Assets
        '
        Me.cb_Assets.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cb_Assets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Assets.FormattingEnabled = True
        Me.cb_Assets.Location = New System.Drawing.Point(445, 40)
        Me.cb_Assets.Name = "cb_Assets"
        Me.cb_Assets.Size = New System.Drawing.Size(440, 21)
        Me.cb_Assets.TabIndex = 5
        Me.cb_Assets.TabStop = False
        '
        'tb_ShaderErrors
        '
        Me.tb_ShaderErrors.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tb_ShaderErrors.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_ShaderErrors.Location = New System.Drawing.Point(8, 412)
        Me.tb_ShaderErrors.Multiline = True
        Me.tb_ShaderErrors.Name = "tb_ShaderErrors"
        Me.tb_ShaderErrors.ReadOnly = True
        Me.tb_ShaderErrors.Size = New System.Drawing.Size(428, 72)
        Me.tb_ShaderErrors.TabIndex = 4
        Me.tb_ShaderErrors.TabStop = False
        '
        'Button9
        '
        Me.Button9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button9.Location = New System.Drawing.Point(823, 8)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(64, 23)
        Me.Button9.TabIndex = 2
        Me.Button9.TabStop = False
        Me.Button9.Text = "Save"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'cb_Shaders
        '
        Me.cb_Shaders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cb_Shaders.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_Shaders.FormattingEnabled = True
        Me.cb_Shaders.Location = New System.Drawing.Point(8, 8)
        Me.cb_Shaders.Name = "cb_Shaders"
        Me.cb_Shaders.Size = New System.Drawing.Size(807, 21)
        Me.cb_Shaders.TabIndex = 1
        Me.cb_Shaders.TabStop = False
        '
        'rtb_ShaderCode
        '
        Me.rtb_ShaderCode.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtb_ShaderCode.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtb_ShaderCode.Location = New System.Drawing.Point(8, 40)
        Me.rtb_ShaderCode.Name = "rtb_ShaderCode"
        Me.rtb_ShaderCode.Size = New System.Drawing.Size(430, 364)
        Me.rtb_ShaderCode.TabIndex = 0
        Me.rtb_ShaderCode.TabStop = False
        Me.rtb_ShaderCode.Text = ""
        '
        'pn_TestShader
        '
        Me.pn_TestShader.AltBackground = False
        Me.pn_TestShader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pn_TestShader.Location = New System.Drawing.Point(446, 64)
        Me.pn_TestShader.Name = "pn_TestShader"
        Me.pn_TestShader.NewBackgroundRendering = False
        Me.pn_TestShader.NormalBackgroundRendering = True
        Me.pn_TestShader.Size = New System.Drawing.Size(439, 420)
        Me.pn_TestShader.SuppressPainting = False
        Me.pn_TestShader.TabIndex = 3
        '
        'tp_Impromptu
        '
        Me.tp_Impromptu.Controls.Add(Me.nup_SimHandicap)
        Me.tp_Impromptu.Controls.Add(Me.Label17)
        Me.tp_Impromptu.Controls.Add(Me.Label16)
        Me.tp_Impromptu.Controls.Add(Me.Label1)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimGritMax)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimWitsMax)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimAcumenMax)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimVigourMax)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimRelationshipsMax)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimDuration)
        Me.tp_Impromptu.Controls.Add(Me.Label3)
        Me.tp_Impromptu.Controls.Add(Me.Label15)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimGrit)
        Me.tp_Impromptu.Controls.Add(Me.Label9)
        Me.tp_Impromptu.Controls.Add(Me.chk_SimVigourRandom)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimPercentRanged)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimWits)
        Me.tp_Impromptu.Controls.Add(Me.chk_SimAcumenRandom)
        Me.tp_Impromptu.Controls.Add(Me.Label14)
        Me.tp_Impromptu.Controls.Add(Me.Label8)
        Me.tp_Impromptu.Controls.Add(Me.lb_WeaponsAndAmmo)
        Me.tp_Impromptu.Controls.Add(Me.chk_SimWitsRandom)
        Me.tp_Impromptu.Controls.Add(Me.Label13)
        Me.tp_Impromptu.Controls.Add(Me.Label7)
        Me.tp_Impromptu.Controls.Add(Me.tb_SimResults)
        Me.tp_Impromptu.Controls.Add(Me.chk_SimGritRandom)
        Me.tp_Impromptu.Controls.Add(Me.cb_SimEnemyWeaponQuality)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimAcumen)
        Me.tp_Impromptu.Controls.Add(Me.lbl_SimState)
        Me.tp_Impromptu.Controls.Add(Me.btn_RunImpromptuSim)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimEnemySurvivors)
        Me.tp_Impromptu.Controls.Add(Me.Label6)
        Me.tp_Impromptu.Controls.Add(Me.cb_WeaponsAndAmmo)
        Me.tp_Impromptu.Controls.Add(Me.nup_Iterations)
        Me.tp_Impromptu.Controls.Add(Me.Label12)
        Me.tp_Impromptu.Controls.Add(Me.Label5)
        Me.tp_Impromptu.Controls.Add(Me.btn_AddWeapon)
        Me.tp_Impromptu.Controls.Add(Me.Label10)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimSurvivors)
        Me.tp_Impromptu.Controls.Add(Me.Label4)
        Me.tp_Impromptu.Controls.Add(Me.Label2)
        Me.tp_Impromptu.Controls.Add(Me.Label11)
        Me.tp_Impromptu.Controls.Add(Me.chk_SimRelationshipsRandom)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimVigour)
        Me.tp_Impromptu.Controls.Add(Me.nup_SimRelationships)
        Me.tp_Impromptu.Location = New System.Drawing.Point(4, 22)
        Me.tp_Impromptu.Name = "tp_Impromptu"
        Me.tp_Impromptu.Size = New System.Drawing.Size(891, 490)
        Me.tp_Impromptu.TabIndex = 12
        Me.tp_Impromptu.Text = "Impromptu sim"
        Me.tp_Impromptu.UseVisualStyleBackColor = True
        '
        'nup_SimHandicap
        '
        Me.nup_SimHandicap.DecimalPlaces = 2
        Me.nup_SimHandicap.Increment = New Decimal(New Integer() {5, 0, 0, 131072})
        Me.nup_SimHandicap.Location = New System.Drawing.Point(297, 375)
        Me.nup_SimHandicap.Maximum = New Decimal(New Integer() {100, 0, 0, 65536})
        Me.nup_SimHandicap.Minimum = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.nup_SimHandicap.Name = "nup_SimHandicap"
        Me.nup_SimHandicap.Size = New System.Drawing.Size(67, 21)
        Me.nup_SimHandicap.TabIndex = 51
        Me.nup_SimHandicap.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(294, 355)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(51, 13)
        Me.Label17.TabIndex = 50
        Me.Label17.Text = "Handicap"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(294, 9)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(27, 13)
        Me.Label16.TabIndex = 49
        Me.Label16.Text = "Max"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(241, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(23, 13)
        Me.Label1.TabIndex = 48
        Me.Label1.Text = "Min"
        '
        'nup_SimGritMax
        '
        Me.nup_SimGritMax.Location = New System.Drawing.Point(297, 116)
        Me.nup_SimGritMax.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimGritMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimGritMax.Name = "nup_SimGritMax"
        Me.nup_SimGritMax.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimGritMax.TabIndex = 46
        Me.nup_SimGritMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimWitsMax
        '
        Me.nup_SimWitsMax.Location = New System.Drawing.Point(297, 87)
        Me.nup_SimWitsMax.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimWitsMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimWitsMax.Name = "nup_SimWitsMax"
        Me.nup_SimWitsMax.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimWitsMax.TabIndex = 45
        Me.nup_SimWitsMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimAcumenMax
        '
        Me.nup_SimAcumenMax.Location = New System.Drawing.Point(297, 58)
        Me.nup_SimAcumenMax.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimAcumenMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimAcumenMax.Name = "nup_SimAcumenMax"
        Me.nup_SimAcumenMax.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimAcumenMax.TabIndex = 44
        Me.nup_SimAcumenMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimVigourMax
        '
        Me.nup_SimVigourMax.Location = New System.Drawing.Point(297, 29)
        Me.nup_SimVigourMax.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimVigourMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimVigourMax.Name = "nup_SimVigourMax"
        Me.nup_SimVigourMax.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimVigourMax.TabIndex = 43
        Me.nup_SimVigourMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimRelationshipsMax
        '
        Me.nup_SimRelationshipsMax.Location = New System.Drawing.Point(297, 166)
        Me.nup_SimRelationshipsMax.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimRelationshipsMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimRelationshipsMax.Name = "nup_SimRelationshipsMax"
        Me.nup_SimRelationshipsMax.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimRelationshipsMax.TabIndex = 47
        Me.nup_SimRelationshipsMax.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimDuration
        '
        Me.nup_SimDuration.Location = New System.Drawing.Point(169, 442)
        Me.nup_SimDuration.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimDuration.Name = "nup_SimDuration"
        Me.nup_SimDuration.Size = New System.Drawing.Size(112, 21)
        Me.nup_SimDuration.TabIndex = 42
        Me.nup_SimDuration.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Enabled = False
        Me.Label3.Location = New System.Drawing.Point(8, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(92, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Friendly survivors"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(166, 422)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(48, 13)
        Me.Label15.TabIndex = 41
        Me.Label15.Text = "Duration"
        '
        'nup_SimGrit
        '
        Me.nup_SimGrit.Location = New System.Drawing.Point(240, 116)
        Me.nup_SimGrit.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimGrit.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimGrit.Name = "nup_SimGrit"
        Me.nup_SimGrit.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimGrit.TabIndex = 23
        Me.nup_SimGrit.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(138, 119)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(24, 13)
        Me.Label9.TabIndex = 22
        Me.Label9.Text = "Grit"
        '
        'chk_SimVigourRandom
        '
        Me.chk_SimVigourRandom.AutoSize = True
        Me.chk_SimVigourRandom.Enabled = False
        Me.chk_SimVigourRandom.Location = New System.Drawing.Point(400, 32)
        Me.chk_SimVigourRandom.Name = "chk_SimVigourRandom"
        Me.chk_SimVigourRandom.Size = New System.Drawing.Size(15, 14)
        Me.chk_SimVigourRandom.TabIndex = 24
        Me.chk_SimVigourRandom.UseVisualStyleBackColor = True
        '
        'nup_SimPercentRanged
        '
        Me.nup_SimPercentRanged.Location = New System.Drawing.Point(377, 375)
        Me.nup_SimPercentRanged.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimPercentRanged.Name = "nup_SimPercentRanged"
        Me.nup_SimPercentRanged.Size = New System.Drawing.Size(67, 21)
        Me.nup_SimPercentRanged.TabIndex = 40
        Me.nup_SimPercentRanged.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimWits
        '
        Me.nup_SimWits.Location = New System.Drawing.Point(240, 87)
        Me.nup_SimWits.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimWits.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimWits.Name = "nup_SimWits"
        Me.nup_SimWits.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimWits.TabIndex = 21
        Me.nup_SimWits.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'chk_SimAcumenRandom
        '
        Me.chk_SimAcumenRandom.AutoSize = True
        Me.chk_SimAcumenRandom.Enabled = False
        Me.chk_SimAcumenRandom.Location = New System.Drawing.Point(400, 61)
        Me.chk_SimAcumenRandom.Name = "chk_SimAcumenRandom"
        Me.chk_SimAcumenRandom.Size = New System.Drawing.Size(15, 14)
        Me.chk_SimAcumenRandom.TabIndex = 25
        Me.chk_SimAcumenRandom.UseVisualStyleBackColor = True
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(374, 355)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(55, 13)
        Me.Label14.TabIndex = 39
        Me.Label14.Text = "% ranged"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(138, 90)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(28, 13)
        Me.Label8.TabIndex = 20
        Me.Label8.Text = "Wits"
        '
        'lb_WeaponsAndAmmo
        '
        Me.lb_WeaponsAndAmmo.Font = New System.Drawing.Font("Tahoma", 7.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_WeaponsAndAmmo.FormattingEnabled = True
        Me.lb_WeaponsAndAmmo.ItemHeight = 12
        Me.lb_WeaponsAndAmmo.Location = New System.Drawing.Point(8, 219)
        Me.lb_WeaponsAndAmmo.MultiColumn = True
        Me.lb_WeaponsAndAmmo.Name = "lb_WeaponsAndAmmo"
        Me.lb_WeaponsAndAmmo.Size = New System.Drawing.Size(438, 88)
        Me.lb_WeaponsAndAmmo.TabIndex = 5
        '
        'chk_SimWitsRandom
        '
        Me.chk_SimWitsRandom.AutoSize = True
        Me.chk_SimWitsRandom.Enabled = False
        Me.chk_SimWitsRandom.Location = New System.Drawing.Point(400, 90)
        Me.chk_SimWitsRandom.Name = "chk_SimWitsRandom"
        Me.chk_SimWitsRandom.Size = New System.Drawing.Size(15, 14)
        Me.chk_SimWitsRandom.TabIndex = 26
        Me.chk_SimWitsRandom.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(126, 355)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(82, 13)
        Me.Label13.TabIndex = 38
        Me.Label13.Text = "Weapon quality"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(376, 10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "Random?"
        '
        'tb_SimResults
        '
        Me.tb_SimResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tb_SimResults.Font = New System.Drawing.Font("Courier New", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_SimResults.Location = New System.Drawing.Point(452, 30)
        Me.tb_SimResults.Multiline = True
        Me.tb_SimResults.Name = "tb_SimResults"
        Me.tb_SimResults.ReadOnly = True
        Me.tb_SimResults.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tb_SimResults.Size = New System.Drawing.Size(417, 434)
        Me.tb_SimResults.TabIndex = 3
        '
        'chk_SimGritRandom
        '
        Me.chk_SimGritRandom.AutoSize = True
        Me.chk_SimGritRandom.Enabled = False
        Me.chk_SimGritRandom.Location = New System.Drawing.Point(400, 119)
        Me.chk_SimGritRandom.Name = "chk_SimGritRandom"
        Me.chk_SimGritRandom.Size = New System.Drawing.Size(15, 14)
        Me.chk_SimGritRandom.TabIndex = 27
        Me.chk_SimGritRandom.UseVisualStyleBackColor = True
        '
        'cb_SimEnemyWeaponQuality
        '
        Me.cb_SimEnemyWeaponQuality.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_SimEnemyWeaponQuality.FormattingEnabled = True
        Me.cb_SimEnemyWeaponQuality.Location = New System.Drawing.Point(129, 375)
        Me.cb_SimEnemyWeaponQuality.Name = "cb_SimEnemyWeaponQuality"
        Me.cb_SimEnemyWeaponQuality.Size = New System.Drawing.Size(148, 21)
        Me.cb_SimEnemyWeaponQuality.TabIndex = 37
        '
        'nup_SimAcumen
        '
        Me.nup_SimAcumen.Location = New System.Drawing.Point(240, 58)
        Me.nup_SimAcumen.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimAcumen.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimAcumen.Name = "nup_SimAcumen"
        Me.nup_SimAcumen.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimAcumen.TabIndex = 18
        Me.nup_SimAcumen.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lbl_SimState
        '
        Me.lbl_SimState.AutoSize = True
        Me.lbl_SimState.Location = New System.Drawing.Point(451, 9)
        Me.lbl_SimState.Name = "lbl_SimState"
        Me.lbl_SimState.Size = New System.Drawing.Size(58, 13)
        Me.lbl_SimState.TabIndex = 4
        Me.lbl_SimState.Text = "Sim results"
        '
        'btn_RunImpromptuSim
        '
        Me.btn_RunImpromptuSim.Location = New System.Drawing.Point(288, 441)
        Me.btn_RunImpromptuSim.Name = "btn_RunImpromptuSim"
        Me.btn_RunImpromptuSim.Size = New System.Drawing.Size(155, 23)
        Me.btn_RunImpromptuSim.TabIndex = 28
        Me.btn_RunImpromptuSim.Text = "Run sim"
        Me.btn_RunImpromptuSim.UseVisualStyleBackColor = True
        '
        'nup_SimEnemySurvivors
        '
        Me.nup_SimEnemySurvivors.Location = New System.Drawing.Point(11, 375)
        Me.nup_SimEnemySurvivors.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nup_SimEnemySurvivors.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimEnemySurvivors.Name = "nup_SimEnemySurvivors"
        Me.nup_SimEnemySurvivors.Size = New System.Drawing.Size(112, 21)
        Me.nup_SimEnemySurvivors.TabIndex = 36
        Me.nup_SimEnemySurvivors.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(138, 61)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(45, 13)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Acumen"
        '
        'cb_WeaponsAndAmmo
        '
        Me.cb_WeaponsAndAmmo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_WeaponsAndAmmo.FormattingEnabled = True
        Me.cb_WeaponsAndAmmo.Location = New System.Drawing.Point(8, 314)
        Me.cb_WeaponsAndAmmo.Name = "cb_WeaponsAndAmmo"
        Me.cb_WeaponsAndAmmo.Size = New System.Drawing.Size(358, 21)
        Me.cb_WeaponsAndAmmo.TabIndex = 6
        '
        'nup_Iterations
        '
        Me.nup_Iterations.Location = New System.Drawing.Point(11, 442)
        Me.nup_Iterations.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nup_Iterations.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_Iterations.Name = "nup_Iterations"
        Me.nup_Iterations.Size = New System.Drawing.Size(144, 21)
        Me.nup_Iterations.TabIndex = 29
        Me.nup_Iterations.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(8, 355)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(86, 13)
        Me.Label12.TabIndex = 35
        Me.Label12.Text = "Enemy survivors"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(138, 32)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(37, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Vigour"
        '
        'btn_AddWeapon
        '
        Me.btn_AddWeapon.Location = New System.Drawing.Point(371, 314)
        Me.btn_AddWeapon.Name = "btn_AddWeapon"
        Me.btn_AddWeapon.Size = New System.Drawing.Size(75, 25)
        Me.btn_AddWeapon.TabIndex = 7
        Me.btn_AddWeapon.Text = "Add"
        Me.btn_AddWeapon.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(8, 422)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(54, 13)
        Me.Label10.TabIndex = 30
        Me.Label10.Text = "Iterations"
        '
        'nup_SimSurvivors
        '
        Me.nup_SimSurvivors.Enabled = False
        Me.nup_SimSurvivors.Location = New System.Drawing.Point(11, 29)
        Me.nup_SimSurvivors.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nup_SimSurvivors.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimSurvivors.Name = "nup_SimSurvivors"
        Me.nup_SimSurvivors.Size = New System.Drawing.Size(112, 21)
        Me.nup_SimSurvivors.TabIndex = 34
        Me.nup_SimSurvivors.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(138, 10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "VAWG stats"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 199)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(143, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Friendly weapons and ammo"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(138, 169)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(70, 13)
        Me.Label11.TabIndex = 31
        Me.Label11.Text = "Relationships"
        '
        'chk_SimRelationshipsRandom
        '
        Me.chk_SimRelationshipsRandom.AutoSize = True
        Me.chk_SimRelationshipsRandom.Enabled = False
        Me.chk_SimRelationshipsRandom.Location = New System.Drawing.Point(400, 169)
        Me.chk_SimRelationshipsRandom.Name = "chk_SimRelationshipsRandom"
        Me.chk_SimRelationshipsRandom.Size = New System.Drawing.Size(15, 14)
        Me.chk_SimRelationshipsRandom.TabIndex = 33
        Me.chk_SimRelationshipsRandom.UseVisualStyleBackColor = True
        '
        'nup_SimVigour
        '
        Me.nup_SimVigour.Location = New System.Drawing.Point(240, 29)
        Me.nup_SimVigour.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimVigour.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimVigour.Name = "nup_SimVigour"
        Me.nup_SimVigour.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimVigour.TabIndex = 11
        Me.nup_SimVigour.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nup_SimRelationships
        '
        Me.nup_SimRelationships.Location = New System.Drawing.Point(240, 166)
        Me.nup_SimRelationships.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nup_SimRelationships.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nup_SimRelationships.Name = "nup_SimRelationships"
        Me.nup_SimRelationships.Size = New System.Drawing.Size(51, 21)
        Me.nup_SimRelationships.TabIndex = 32
        Me.nup_SimRelationships.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'BattleResultTimer
        '
        Me.BattleResultTimer.Enabled = True
        '
        'pn_BattleLocation
        '
        Me.pn_BattleLocation.AltBackground = False
        Me.pn_BattleLocation.BackColor = System.Drawing.Color.White
        Me.pn_BattleLocation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pn_BattleLocation.Location = New System.Drawing.Point(0, 0)
        Me.pn_BattleLocation.Name = "pn_BattleLocation"
        Me.pn_BattleLocation.NewBackgroundRendering = False
        Me.pn_BattleLocation.NormalBackgroundRendering = True
        Me.pn_BattleLocation.Size = New System.Drawing.Size(2048, 2048)
        Me.pn_BattleLocation.SuppressPainting = False
        Me.pn_BattleLocation.TabIndex = 0
        '
        'DebugWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(898, 518)
        Me.Controls.Add(Me.tc_DebugOptions)
        Me.Controls.Add(Me.btn_MagicDebug)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DebugWindow"
        Me.Text = "Debug"
        Me.TopMost = True
        Me.tc_DebugOptions.ResumeLayout(False)
        Me.tp_Stats.ResumeLayout(False)
        Me.cms_Debug.ResumeLayout(False)
        Me.tp_Tasks.ResumeLayout(False)
        Me.tp_Cheats.ResumeLayout(False)
        Me.tp_Cheats.PerformLayout()
        CType(Me.nup_AddItemCount, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.tp_Output.ResumeLayout(False)
        Me.tp_Output.PerformLayout()
        Me.tp_TownMap.ResumeLayout(False)
        Me.tp_TownMap.PerformLayout()
        Me.tp_Relationships.ResumeLayout(False)
        Me.tp_Battle.ResumeLayout(False)
        Me.tp_BattleResults.ResumeLayout(False)
        Me.tp_BattleResults.PerformLayout()
        Me.tp_Diary.ResumeLayout(False)
        Me.tp_Renderer.ResumeLayout(False)
        Me.tp_Renderer.PerformLayout()
        Me.tp_Impromptu.ResumeLayout(False)
        Me.tp_Impromptu.PerformLayout()
        CType(Me.nup_SimHandicap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimGritMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimWitsMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimAcumenMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimVigourMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimRelationshipsMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimDuration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimGrit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimPercentRanged, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimWits, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimAcumen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimEnemySurvivors, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_Iterations, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimSurvivors, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimVigour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nup_SimRelationships, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btn_MagicDebug As System.Windows.Forms.Button
    Friend WithEvents tb_Debug_Old As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btn_AddFood As System.Windows.Forms.Button
    Friend WithEvents tc_DebugOptions As System.Windows.Forms.TabControl
    Friend WithEvents tp_Stats As System.Windows.Forms.TabPage
    Friend WithEvents tv_Debug As Tortevik.DoubleBufferedTreeView
    Friend WithEvents cms_Debug As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CollapseAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExpandAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tp_Tasks As System.Windows.Forms.TabPage
    Friend WithEvents tv_Location As Tortevik.DoubleBufferedTreeView
    Friend WithEvents tp_Cheats As System.Windows.Forms.TabPage
    Friend WithEvents nup_AddItemCount As System.Windows.Forms.NumericUpDown
    Friend WithEvents cb_AddItemList As System.Windows.Forms.ComboBox
    Friend WithEvents btn_AddItem As System.Windows.Forms.Button
    Friend WithEvents cb_DisableInjuries As System.Windows.Forms.CheckBox
    Friend WithEvents cb_WidgetDebug As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DisableLogOutput As System.Windows.Forms.CheckBox
    Friend WithEvents cb_MagicDebug As System.Windows.Forms.ComboBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents cb_Injuries As System.Windows.Forms.ComboBox
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents cb_Dilemmas As System.Windows.Forms.ComboBox
    Friend WithEvents btn_TriggerDilemma As System.Windows.Forms.Button
    Friend WithEvents cb_DisableDebugWindowUpdates As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DisableDilemmas As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DisableCombat As System.Windows.Forms.CheckBox
    Friend WithEvents btn_PauseResume As System.Windows.Forms.Button
    Friend WithEvents btn_AddZombiesToLocation As System.Windows.Forms.Button
    Friend WithEvents btn_PositionSurvivorsForCombat As System.Windows.Forms.Button
    Friend WithEvents cb_DisableBattleMap As System.Windows.Forms.CheckBox
    Friend WithEvents btn_SetBarricades As System.Windows.Forms.Button
    Friend WithEvents cb_DisableEvents As System.Windows.Forms.CheckBox
    Friend WithEvents cb_OneTickOnly As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents btn_Debug As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents tp_Output As System.Windows.Forms.TabPage
    Friend WithEvents tb_Debug As System.Windows.Forms.RichTextBox
    Friend WithEvents tp_TownMap As System.Windows.Forms.TabPage
    Friend WithEvents cb_MapSymbols As System.Windows.Forms.CheckBox
    Friend WithEvents cb_PlotCircle As System.Windows.Forms.CheckBox
    Friend WithEvents cb_SpotAllZombies As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DrawGroups As System.Windows.Forms.CheckBox
    Friend WithEvents cb_MakeNoise As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DrawNoise As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DrawZombies As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DrawAdjacentTownBits As System.Windows.Forms.CheckBox
    Friend WithEvents cb_DrawCollision As System.Windows.Forms.CheckBox
    Friend WithEvents tp_Relationships As System.Windows.Forms.TabPage
    Friend WithEvents lv_Relationships As System.Windows.Forms.ListView
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents tp_Battle As System.Windows.Forms.TabPage
    Friend WithEvents pn_BattleLocationFrame As Tortevik.DoubleBufferedPanel
    Friend WithEvents tp_BattleResults As System.Windows.Forms.TabPage
    Friend WithEvents tb_BattleResults As System.Windows.Forms.TextBox
    Friend WithEvents tp_Diary As System.Windows.Forms.TabPage
    Friend WithEvents tv_DiaryEntries As Tortevik.DoubleBufferedTreeView
    Friend WithEvents tp_Renderer As System.Windows.Forms.TabPage
    Friend WithEvents cb_Assets As System.Windows.Forms.ComboBox
    Friend WithEvents tb_ShaderErrors As System.Windows.Forms.TextBox
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents cb_Shaders As System.Windows.Forms.ComboBox
    Friend WithEvents rtb_ShaderCode As System.Windows.Forms.RichTextBox
    Friend WithEvents pn_TestShader As Tortevik.DoubleBufferedPanel
    Friend WithEvents tp_Impromptu As System.Windows.Forms.TabPage
    Friend WithEvents nup_SimHandicap As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents nup_SimGritMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimWitsMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimAcumenMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimVigourMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimRelationshipsMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimDuration As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nup_SimGrit As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chk_SimVigourRandom As System.Windows.Forms.CheckBox
    Friend WithEvents nup_SimPercentRanged As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimWits As System.Windows.Forms.NumericUpDown
    Friend WithEvents chk_SimAcumenRandom As System.Windows.Forms.CheckBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lb_WeaponsAndAmmo As System.Windows.Forms.ListBox
    Friend WithEvents chk_SimWitsRandom As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tb_SimResults As System.Windows.Forms.TextBox
    Friend WithEvents chk_SimGritRandom As System.Windows.Forms.CheckBox
    Friend WithEvents cb_SimEnemyWeaponQuality As System.Windows.Forms.ComboBox
    Friend WithEvents nup_SimAcumen As System.Windows.Forms.NumericUpDown
    Friend WithEvents lbl_SimState As System.Windows.Forms.Label
    Friend WithEvents btn_RunImpromptuSim As System.Windows.Forms.Button
    Friend WithEvents nup_SimEnemySurvivors As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cb_WeaponsAndAmmo As System.Windows.Forms.ComboBox
    Friend WithEvents nup_Iterations As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btn_AddWeapon As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nup_SimSurvivors As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents chk_SimRelationshipsRandom As System.Windows.Forms.CheckBox
    Friend WithEvents nup_SimVigour As System.Windows.Forms.NumericUpDown
    Friend WithEvents nup_SimRelationships As System.Windows.Forms.NumericUpDown
    Friend WithEvents BattleResultTimer As System.Windows.Forms.Timer
    Friend WithEvents pn_BattleLocation As Tortevik.DoubleBufferedPanel

End Class
