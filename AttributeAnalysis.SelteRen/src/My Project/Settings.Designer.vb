Namespace My
    ''' <summary>The plug-in's user settings, saved per user.</summary>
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

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("NodeLockedLicense")>
        Public Property LicenseMode() As Global.AttributeAnalysis.SelteRen.SelteRen_License.LicenseMode
            Get
                Return CType(Me("LicenseMode"), Global.AttributeAnalysis.SelteRen.SelteRen_License.LicenseMode)
            End Get
            Set(value As Global.AttributeAnalysis.SelteRen.SelteRen_License.LicenseMode)
                Me("LicenseMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0001-01-01")>
        Public Property LastUpdateCheck() As Date
            Get
                Return CType(Me("LastUpdateCheck"), Date)
            End Get
            Set(value As Date)
                Me("LastUpdateCheck") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.AttributeAnalysis.SelteRen.My.MySettings
            Get
                Return Global.AttributeAnalysis.SelteRen.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
