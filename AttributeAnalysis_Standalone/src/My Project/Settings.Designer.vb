Namespace My
    ''' <summary>The standalone part's user settings, saved per user.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ProductKey() As String
            Get
                Return CType(Me("ProductKey"), String)
            End Get
            Set(value As String)
                Me("ProductKey") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ActivationEmail() As String
            Get
                Return CType(Me("ActivationEmail"), String)
            End Get
            Set(value As String)
                Me("ActivationEmail") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OfflineLicenseFilePath() As String
            Get
                Return CType(Me("OfflineLicenseFilePath"), String)
            End Get
            Set(value As String)
                Me("OfflineLicenseFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property EncryptedOfflineLicense() As String
            Get
                Return CType(Me("EncryptedOfflineLicense"), String)
            End Get
            Set(value As String)
                Me("EncryptedOfflineLicense") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.AttributeAnalysis_Standalone.My.MySettings
            Get
                Return Global.AttributeAnalysis_Standalone.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
