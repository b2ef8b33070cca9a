''' <summary>
''' The options: a box for each switch of GameManager.GameOptions (its Boolean properties). OK sets
''' them and saves them to options.cfg; closing the window leaves them as they were.
''' </summary>
Public Class OptionsDialog
    Inherits Form

    Friend WithEvents clb_Options As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
    Friend WithEvents btn_OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
    Private ReadOnly Switches As Reflection.PropertyInfo() = (From p In GetType(GameManager.GameOptions).GetProperties Where p.PropertyType Is GetType(Boolean)).ToArray

    Public Sub New()
        Text = "Options"
        ClientSize = New Size(320, 520)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Controls.Add(clb_Options)
        Controls.Add(btn_OK)
        AcceptButton = btn_OK
        ' "MilitaryTimeFormat" is listed as "Military Time Format".
        For Each p In Switches
            clb_Options.Items.Add(System.Text.RegularExpressions.Regex.Replace(p.Name, "(?<=[a-z0-9])([A-Z])", " $1"), CBool(p.GetValue(Nothing, Nothing)))
        Next
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        For i = 0 To Switches.Length - 1
            Switches(i).SetValue(Nothing, clb_Options.GetItemChecked(i), Nothing)
        Next
        GameManager.GameOptions.Save()
    End Sub
End Class
