<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GameWindow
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
        Me.pn_Game = New Tortevik.DoubleBufferedPanel
        Me.SuspendLayout()
        '
        'pn_Game
        '
        Me.pn_Game.BackColor = System.Drawing.Color.Black
        Me.pn_Game.Location = New System.Drawing.Point(0, 0)
        Me.pn_Game.Name = "pn_Game"
        Me.pn_Game.Size = New System.Drawing.Size(1024, 768)
        Me.pn_Game.SuppressPainting = True
        Me.pn_Game.TabIndex = 0
        '
        'GameWindow
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1024, 768)
        Me.Controls.Add(Me.pn_Game)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "GameWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tortevik"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pn_Game As Tortevik.DoubleBufferedPanel
End Class
