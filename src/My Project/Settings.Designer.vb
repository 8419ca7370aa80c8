Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Whether a count writes the counted text to TextLog.txt.</summary>
        <Global.System.Configuration.UserScopedSetting(), Global.System.Configuration.DefaultSettingValue("False")> _
        Public Property TextLog() As Boolean
            Get
                Return CType(Me("TextLog"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("TextLog") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.JCount.My.MySettings
            Get
                Return Global.JCount.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
