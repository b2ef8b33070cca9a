''' <summary>
''' The options: a box for each switch of GameManager.GameOptions (its Boolean properties), and a
''' list for each of its text options of the values that the game and the scripts test for it. OK
''' sets them and saves them to options.cfg; closing the window leaves them as they were.
''' </summary>
Public Class OptionsDialog
    Inherits Form

    Friend WithEvents clb_Options As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
    Friend WithEvents tlp_Choices As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .ColumnCount = 2}
    Friend WithEvents btn_OK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
    Private ReadOnly Switches As Reflection.PropertyInfo() = (From p In GetType(GameManager.GameOptions).GetProperties Where p.PropertyType Is GetType(Boolean)).ToArray
    ''' <summary>
    ''' The text options, each with the values that its readers test for: ZombieManager and
    ''' LocationManager, the scripts' LocationCustomiser and CoreFunctions, RelationshipEvents.
    ''' </summary>
    Private Shared ReadOnly Choices As New Dictionary(Of String, String()) From {
        {"ZombieFlowRate", {"default", "low", "medium", "high"}},
        {"ZombiesInLocation", {"default", "low", "medium", "high"}},
        {"AmmoDistribution", {"default", "low", "medium", "high"}},
        {"FoodDistribution", {"default", "low", "medium", "high"}},
        {"MedicineDistribution", {"default", "low", "medium", "high"}},
        {"SurvivorsFight", {"default", "on", "off"}}}

    Public Sub New()
        Text = "Options"
        ClientSize = New Size(320, 560)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Controls.Add(clb_Options)
        Controls.Add(tlp_Choices)
        Controls.Add(btn_OK)
        AcceptButton = btn_OK
        For Each p In Switches
            clb_Options.Items.Add(Spaced(p.Name), CBool(p.GetValue(Nothing, Nothing)))
        Next
        ' A value the file holds that no reader tests for shows no choice, and stays unless one is made.
        For Each c In Choices
            Dim box As New ComboBox With {.Name = c.Key, .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            box.Items.AddRange(c.Value)
            box.SelectedItem = GetType(GameManager.GameOptions).GetProperty(c.Key).GetValue(Nothing, Nothing)
            tlp_Choices.Controls.Add(New Label With {.Text = Spaced(c.Key), .AutoSize = True, .Anchor = AnchorStyles.Left})
            tlp_Choices.Controls.Add(box)
        Next
    End Sub

    ''' <summary>"MilitaryTimeFormat" is listed as "Military Time Format".</summary>
    Private Shared Function Spaced(name As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(name, "(?<=[a-z0-9])([A-Z])", " $1")
    End Function

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        For i = 0 To Switches.Length - 1
            Switches(i).SetValue(Nothing, clb_Options.GetItemChecked(i), Nothing)
        Next
        For Each box As ComboBox In tlp_Choices.Controls.OfType(Of ComboBox)
            If box.SelectedItem IsNot Nothing Then GetType(GameManager.GameOptions).GetProperty(box.Name).SetValue(Nothing, box.SelectedItem, Nothing)
        Next
        GameManager.GameOptions.Save()
    End Sub
End Class
