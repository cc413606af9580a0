Namespace My

    ''' <summary>
    ''' The program's settings (My Project\Settings.settings). DeviceUserGUID is per user and kept by Save.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DeviceUserGUID() As String
            Get
                Return CType(Me("DeviceUserGUID"), String)
            End Get
            Set(value As String)
                Me("DeviceUserGUID") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.InsightBatchProcess.My.MySettings
            Get
                Return Global.InsightBatchProcess.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
