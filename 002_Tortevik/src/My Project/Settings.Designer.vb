Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The game's user settings. Restarting carries Core.QueueRestart's flag across the restart.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property Restarting() As Boolean
            Get
                Return CType(Me("Restarting"), Boolean)
            End Get
            Set(value As Boolean)
                Me("Restarting") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Tortevik.My.MySettings
            Get
                Return Global.Tortevik.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
