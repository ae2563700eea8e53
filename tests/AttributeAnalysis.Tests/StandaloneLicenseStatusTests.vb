Imports AttributeAnalysis.SelteRen
Imports Xunit
Imports StandaloneLicenseStatus = AttributeAnalysis_Standalone.SelteRen.SelterenLicenseStatus

''' <summary>Part 001's licence status, on its own settings.</summary>
Public Class StandaloneLicenseStatusTests

    <Fact>
    Public Sub StandaloneStatusSavesItsOwnSettings()
        Dim Status As New StandaloneLicenseStatus("KEY-2", Guid.NewGuid(), "standalone@example.com", "Attribute Analysis", "")
        Status.PluginStatus = StandaloneLicenseStatus.PluginCommercialStatus.Commercial
        Status.TrialStatus = StandaloneLicenseStatus.TrialRequestStatus.NotReclaimed
        ' ToString joins its lines with vbCrLf; a disabled commercial licence with an unreclaimed
        ' trial leaves the product unable to load.
        Assert.Equal("Commercial license: Disabled" & vbCrLf & "Trial status: NotReclaimed", Status.ToString())
        Assert.False(Status.ProductLoadEnabled)

        ' Reload rereads the standalone settings, so the assertions below see what was saved, not
        ' values cached in memory.
        Status.UpdateTemporaryOfflineLicense(New Date(2027, 1, 5))
        AttributeAnalysis_Standalone.My.MySettings.Default.Reload()
        Assert.Equal("KEY-2", AttributeAnalysis_Standalone.My.MySettings.Default.ProductKey)
        ' The plug-in's SelteRenOfflineLicense reads the standalone's encrypted setting, so both
        ' use one format.
        Dim OfflineLicense As New SelteRenOfflineLicense(AttributeAnalysis_Standalone.My.MySettings.Default.EncryptedOfflineLicense)
        Assert.Equal(Status.PluginID, OfflineLicense.ProductID)
        Assert.Equal(Status.ComputerUniqueID, OfflineLicense.ComputerID)
        ' The end date passed to UpdateTemporaryOfflineLicense comes back unchanged.
        Assert.Equal(New Date(2027, 1, 5), OfflineLicense.EndDate)
    End Sub

End Class
