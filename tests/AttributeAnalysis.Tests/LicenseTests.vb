Imports AttributeAnalysis.SelteRen
Imports AttributeAnalysis.SelteRen.SelterenLicenseStatus
Imports Xunit

''' <summary>SelteRen_License against the licence database and the stand-in licence web site.</summary>
Public Class LicenseTests

    ''' <summary>
    ''' Clearing the saved offline licence file path means GetCommercialLicense finds no licence
    ''' file and goes to the web site. The optional argument is the encrypted temporary offline
    ''' licence.
    ''' </summary>
    Private Shared Function NewStatus(Optional EncryptedOfflineLicense As String = "") As SelterenLicenseStatus
        SelteRen.My.MySettings.Default.OfflineLicenseFilePath = ""
        Return New SelterenLicenseStatus("KEY-1", Guid.NewGuid(), "user@example.com", "Attribute Analysis", EncryptedOfflineLicense)
    End Function

    <Fact>
    Public Sub UnknownProductIsRefusedWithItsFeedback()
        Dim Status As SelterenLicenseStatus = NewStatus()
        SelteRen_License.GetSelterenLicense(ClientConnexion, Nothing, Status)
        Assert.False(Status.ProductLoadEnabled)
        Assert.Equal(PluginCommercialStatus.Commercial, Status.PluginStatus)
        Assert.Equal(TrialRequestStatus.NotReclaimed, Status.TrialStatus)
        Assert.Contains("Attribute Analysis is not in the licence database.", Status.MessageFeedback)
        Assert.Contains("Commercial license: Disabled # Request 'activation' for instance '" & Status.ComputerUniqueID & "' refused", Status.MessageFeedback)
        Assert.Contains("request=activation&email=user%40example.com&license_key=KEY-1", Status.CommercialActivationRslt.QueryURL)
    End Sub

    <Fact>
    Public Sub UnreadableDatabaseCountsAsCommercial()
        Dim Status As SelterenLicenseStatus = NewStatus()
        SelteRen_License.GetSelterenLicense(New SelteRen_SqlConnexion("SelteRen_License", "license.example", "TKLicenseClient", "wrong password"), Nothing, Status)
        Assert.False(Status.ProductLoadEnabled)
        Assert.Equal(PluginCommercialStatus.Commercial, Status.PluginStatus)
        Assert.Equal(TrialRequestStatus.Failure_NetworkAccessRejected, Status.TrialStatus)
        Assert.Contains("The licence database can't be read: ", Status.MessageFeedback)
    End Sub

    <Fact>
    Public Sub PreReleaseProductLoadsWithoutAsking()
        Dim Status As SelterenLicenseStatus = NewStatus()
        SetProduct(Status.PluginID, PluginCommercialStatus.Beta, 12)
        SelteRen_License.GetSelterenLicense(ClientConnexion, Nothing, Status)
        Assert.True(Status.ProductLoadEnabled)
        Assert.Equal(TrialRequestStatus.Unset, Status.TrialStatus)
        Assert.Equal("", Status.CommercialActivationRslt.QueryURL)
        Assert.Equal("Attribute Analysis is a Beta. Activation is not required until the status is changed to commercial" & vbCrLf, Status.MessageFeedback)
    End Sub

    <Fact>
    Public Sub TrialRowsGiveTheTrialStatus()
        Dim Status As SelterenLicenseStatus = NewStatus()
        SetProduct(Status.PluginID, PluginCommercialStatus.Commercial, 12)
        SelteRen_License.GetSelterenLicense(ClientConnexion, Nothing, Status)
        Assert.Equal(TrialRequestStatus.NotReclaimed, Status.TrialStatus)

        TestsConnexion.Query("INSERT INTO trials (plugin_id, computer_id, end_date) VALUES (@p0, @p1, @p2)", Status.PluginID.ToString(), Status.ComputerUniqueID, Date.Today.AddDays(-1))
        SelteRen_License.GetSelterenLicense(ClientConnexion, Nothing, Status)
        Assert.Equal(TrialRequestStatus.Ended, Status.TrialStatus)
        Assert.Equal(Date.Today.AddDays(-1), Status.TrialEndDate)
        Assert.False(Status.ProductLoadEnabled)
    End Sub

    <Fact>
    Public Sub OutOfReachWebSiteRefusesExpiredOrForeignOfflineLicence()
        Dim PluginID As Guid = Guid.NewGuid()
        ' The real computer ID is used so that only the deliberately wrong field makes each
        ' licence fail.
        Dim ComputerID As String = Selteren_WebAndCryptography.GetComputerUniqueID()
        For Each OfflineLicense As SelteRenOfflineLicense In {
                New SelteRenOfflineLicense("user@example.com", PluginID, ComputerID, Date.Today.AddDays(-1), "KEY-1"),
                New SelteRenOfflineLicense("user@example.com", PluginID, "Another computer", Date.Today.AddDays(7), "KEY-1")}
            Dim Encrypted As String = ""
            ' EncryptToString fills Encrypted through its ByRef argument.
            OfflineLicense.EncryptToString(Encrypted)
            Dim Status As New SelterenLicenseStatus("KEY-1", PluginID, "user@example.com", "Attribute Analysis", Encrypted)
            ' The web site variable points at a loopback port with nothing listening, so the
            ' request raises a WebException. The variable is restored afterwards.
            WithoutLicenseWebSite(Sub() SelteRen_License.GetSelterenLicense(ClientConnexion, Nothing, Status))
            Assert.False(Status.ProductLoadEnabled)
            Assert.False(Status.CommercialActivationRslt.IsOfflineActivation)
            Assert.Contains("The licence web site can't be reached: ", Status.MessageFeedback)
        Next
    End Sub

    <Fact>
    Public Sub LookForUpdatesGivesTheNewestArchive()
        Dim PluginID As Guid = Guid.NewGuid()
        SetProduct(PluginID, PluginCommercialStatus.Beta, 12)
        Assert.Equal("No update of Attribute Analysis is found.", SelteRen_License.LookForUpdates(ClientConnexion, "Attribute Analysis", PluginID))
        TestsConnexion.Query("INSERT INTO update_archives (plugin_id, version, creation_date) VALUES (@p0, '1.1', '2026-05-01'), (@p0, '1.2', '2026-11-20')", PluginID.ToString())
        Assert.Equal(String.Format("Attribute Analysis 1.2 is available since {0:d}.", New Date(2026, 11, 20)), SelteRen_License.LookForUpdates(ClientConnexion, "Attribute Analysis", PluginID))
    End Sub

    <Fact>
    Public Sub DeactivationWritesTheRefusal()
        Dim Status As SelterenLicenseStatus = NewStatus()
        SelteRen_License.DeactivateSelteRenLicense(Status)
        Assert.StartsWith("Disabled # Request 'deactivation' for instance '" & Status.ComputerUniqueID & "' refused", Status.MessageFeedback)
    End Sub

    <Fact>
    Public Sub GetLicenseModeReloadsTheSavedMode()
        SelteRen.My.MySettings.Default.LicenseMode = SelteRen_License.LicenseMode.FloatingLicense
        SelteRen.My.MySettings.Default.Save()
        SelteRen.My.MySettings.Default.LicenseMode = SelteRen_License.LicenseMode.NodeLockedLicense
        Assert.Equal(SelteRen_License.LicenseMode.NodeLockedLicense, SelteRen_License.GetLicenseMode(False))
        Assert.Equal(SelteRen_License.LicenseMode.FloatingLicense, SelteRen_License.GetLicenseMode(True))
        SelteRen.My.MySettings.Default.LicenseMode = SelteRen_License.LicenseMode.NodeLockedLicense
        SelteRen.My.MySettings.Default.Save()
    End Sub

End Class
