<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NewItemDialog
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.lbl_Prompt = New Label With {.Text = "What kind of item would you like to create?", .Location = New Point(16, 16), .AutoSize = True}
        Me.btn_Weapon = New Button With {.Text = "Weapon", .Tag = ItemTypes.Weapon, .Location = New Point(16, 48)}
        Me.btn_Tool = New Button With {.Text = "Tool", .Tag = ItemTypes.Tool, .Location = New Point(16, 96)}
        Me.btn_Food = New Button With {.Text = "Food", .Tag = ItemTypes.Food, .Location = New Point(16, 144)}
        Me.btn_Medicine = New Button With {.Text = "Medicine", .Tag = ItemTypes.Medicine, .Location = New Point(16, 192)}
        Me.btn_ProtectionGear = New Button With {.Text = "Protection gear", .Tag = ItemTypes.ProtectionGear, .Location = New Point(16, 240)}
        Me.btn_Cancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(16, 296)}
        For Each b As Button In {btn_Weapon, btn_Tool, btn_Food, btn_Medicine, btn_ProtectionGear, btn_Cancel}
            b.Size = New Size(248, 40)
            b.FlatStyle = FlatStyle.Flat
            b.Font = New Font("Tahoma", 8.25!, FontStyle.Bold)
        Next
        Me.Controls.AddRange({lbl_Prompt, btn_Weapon, btn_Tool, btn_Food, btn_Medicine, btn_ProtectionGear, btn_Cancel})
        Me.CancelButton = Me.btn_Cancel
        Me.BackColor = Color.Black
        Me.ForeColor = Color.White
        Me.Font = New Font("Tahoma", 8.25!)
        Me.ClientSize = New Size(280, 352)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "New item"
    End Sub

    Friend WithEvents lbl_Prompt As Label
    Friend WithEvents btn_Weapon As Button
    Friend WithEvents btn_Tool As Button
    Friend WithEvents btn_Food As Button
    Friend WithEvents btn_Medicine As Button
    Friend WithEvents btn_ProtectionGear As Button
    Friend WithEvents btn_Cancel As Button

End Class
