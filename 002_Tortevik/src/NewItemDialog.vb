''' <summary>
''' The modal chooser of a new custom item's type. ItemTypeResult stays None when the dialog is
''' closed without a choice.
''' </summary>
Public Class NewItemDialog

    Public Enum ItemTypes
        None
        Weapon
        Tool
        Food
        Medicine
        ProtectionGear
    End Enum

    Public ItemTypeResult As ItemTypes = ItemTypes.None

    ''' <summary>
    ''' Each type button carries its ItemTypes value in Tag.
    ''' </summary>
    Private Sub TypeButton_Click(sender As Object, e As EventArgs) Handles btn_Weapon.Click, btn_Tool.Click, btn_Food.Click, btn_Medicine.Click, btn_ProtectionGear.Click
        ItemTypeResult = CType(sender, Button).Tag
        Me.Close()
    End Sub

End Class
