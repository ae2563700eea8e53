' Base class for Rhino plug-ins that allows loading only when a license check passes, and checks
' for updates at most about once a week. OnLoad builds a license status from saved settings and
' the plug-in Id, then passes it to SelteRen_License with a server connection to fill in. If the
' result disables loading, the load stops before the update check and the subclass startup hook.
' OnShutdown reuses the same status to deactivate a floating license. Subclasses supply the
' offline license, last update date and product names.
Imports Rhino
Imports Rhino.PlugIns

Public MustInherit Class Selteren_PluginAbstractClass
    Inherits PlugIn

    ''' <summary>
    ''' Created in OnLoad and read again in OnShutdown, so deactivation uses the status from load
    ''' time.
    ''' </summary>
    Private _LicenseStatus As SelterenLicenseStatus
    Public MustOverride Property EncryptedOfflineLicense As String
    Public MustOverride Property LastUpdateCheck As Date
    Public MustOverride ReadOnly Property ProductCommercialName As String
    Public MustOverride ReadOnly Property ChangelogFileName As String
    Private _Logo As System.Drawing.Icon = Nothing

    Protected Friend Property LicenseStatus As SelteRen.SelterenLicenseStatus
        Get
            Return _LicenseStatus
        End Get
        Set(value As SelteRen.SelterenLicenseStatus)
            _LicenseStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Icon to show in the license input dialog box, if used.
    ''' </summary>
    Public Overridable ReadOnly Property Logo As System.Drawing.Icon
        Get
            Return _Logo
        End Get
    End Property

    Public Overrides ReadOnly Property LoadTime As PlugInLoadTime
        Get
            Return PlugInLoadTime.WhenNeededIgnoreDockingBars
        End Get
    End Property

    ''' <summary>
    ''' Called only when licensing allows loading, as the last step before OnLoad reports success.
    ''' </summary>
    Protected Overridable Sub OnLoadAfterLicenseValidation()
        'If needs additional startup, override this method
    End Sub


    ''' <summary>
    ''' Called when the plug-in is loaded but before it is added to the plug-in manager's internal list of plug-ins. Do not override this function.
    ''' </summary>
    Protected NotOverridable Overrides Function OnLoad(ByRef errorMessage As String) As LoadReturnCode

        Dim TKServer As New SelteRen_SqlConnexion("SelteRen_License", "license.example", "TKLicenseClient", "YOUR_LICENSE_CLIENT_PASSWORD"
        )
        _LicenseStatus = New SelterenLicenseStatus(My.Settings.ProductKey, Id, My.Settings.ActivationEmail, ProductCommercialName, My.Settings.EncryptedOfflineLicense)

        SelteRen_License.GetSelterenLicense(TKServer, Logo, LicenseStatus)

        If Not String.IsNullOrEmpty(LicenseStatus.MessageFeedback) Then
            RhinoApp.WriteLine(LicenseStatus.MessageFeedback)
        End If
        ' Any feedback is already printed above, so the load fails without Rhino's error dialog.
        If Not LicenseStatus.ProductLoadEnabled Then Return LoadReturnCode.ErrorNoDialog

        'Check last update archive creation
        If Date.Today - LastUpdateCheck > New TimeSpan(7, 0, 0, 0) Then 'Week interval
            RhinoApp.Write("Checking updates... ")
            RhinoApp.WriteLine(SelteRen_License.LookForUpdates(TKServer, ProductCommercialName, Id))
            ' Saved after the check, so the next check waits another week.
            LastUpdateCheck = Date.Today
        End If

        OnLoadAfterLicenseValidation()
        Return LoadReturnCode.Success
    End Function

    Protected NotOverridable Overrides Sub OnShutdown()
        ' Only a floating license is deactivated, after its store ID is looked up into
        ' LicenseStatus.
        If SelteRen_License.GetLicenseMode(True) = SelteRen_License.LicenseMode.FloatingLicense Then
            Dim TKServer As New SelteRen_SqlConnexion("SelteRen_License", "license.example", "TKLicenseClient", "YOUR_LICENSE_CLIENT_PASSWORD"
            )
            SelteRen_License.GetProductStoreID(TKServer, LicenseStatus)
            SelteRen_License.DeactivateSelteRenLicense(LicenseStatus)
        End If

        ' The base shutdown runs whatever the license mode.
        MyBase.OnShutdown()
    End Sub

End Class
