<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pn_Menu = New Tortevik.DoubleBufferedPanel
        Me.lbl_Version = New System.Windows.Forms.Label
        Me.lbl_Progress = New System.Windows.Forms.Label
        Me.pn_Menu.SuspendLayout()
        Me.SuspendLayout()
        '
        'pn_Menu
        '
        Me.pn_Menu.BackColor = System.Drawing.Color.Black
        Me.pn_Menu.Controls.Add(Me.lbl_Progress)
        Me.pn_Menu.Controls.Add(Me.lbl_Version)
        Me.pn_Menu.Location = New System.Drawing.Point(0, 0)
        Me.pn_Menu.Name = "pn_Menu"
        Me.pn_Menu.Size = New System.Drawing.Size(1024, 768)
        Me.pn_Menu.SuppressPainting = True
        Me.pn_Menu.TabIndex = 0
        '
        'lbl_Version
        '
        Me.lbl_Version.AutoSize = True
        Me.lbl_Version.BackColor = System.Drawing.Color.Black
        Me.lbl_Version.ForeColor = System.Drawing.Color.Gray
        Me.lbl_Version.Location = New System.Drawing.Point(8, 748)
        Me.lbl_Version.Name = "lbl_Version"
        Me.lbl_Version.TabIndex = 0
        Me.lbl_Version.Text = "Label1"
        '
        'lbl_Progress
        '
        Me.lbl_Progress.BackColor = System.Drawing.Color.Black
        Me.lbl_Progress.ForeColor = System.Drawing.Color.White
        Me.lbl_Progress.Location = New System.Drawing.Point(362, 700)
        Me.lbl_Progress.Name = "lbl_Progress"
        Me.lbl_Progress.Size = New System.Drawing.Size(300, 24)
        Me.lbl_Progress.TabIndex = 1
        Me.lbl_Progress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_Progress.Visible = False
        '
        'Main
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1024, 768)
        Me.Controls.Add(Me.pn_Menu)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tortevik"
        Me.pn_Menu.ResumeLayout(False)
        Me.pn_Menu.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pn_Menu As Tortevik.DoubleBufferedPanel
    Friend WithEvents lbl_Version As System.Windows.Forms.Label
    Friend WithEvents lbl_Progress As System.Windows.Forms.Label
End Class
