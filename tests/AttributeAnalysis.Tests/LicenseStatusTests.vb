Imports AttributeAnalysis.SelteRen
Imports AttributeAnalysis.SelteRen.SelterenLicenseStatus
Imports Xunit

''' <summary>Part 002's licence status.</summary>
Public Class LicenseStatusTests

    ''' <summary>
    ''' Each status gets a fresh plug-in ID, so no test shares a product with another. The empty
    ''' last argument is the encrypted temporary offline licence, as in the other test class.
    ''' </summary>
    Private Shared Function NewStatus() As SelterenLicenseStatus
        Return New SelterenLicenseStatus("KEY-1", Guid.NewGuid(), "user@example.com", "Attribute Analysis", "")
    End Function

    <Fact>
    Public Sub ProductLoadEnabledRules()
        Dim Status As SelterenLicenseStatus = NewStatus()
        Status.PluginStatus = PluginCommercialStatus.Commercial
        Status.TrialStatus = TrialRequestStatus.Ended
        Assert.False(Status.ProductLoadEnabled)
        Status.TrialStatus = TrialRequestStatus.Accepted
        Assert.True(Status.ProductLoadEnabled)
        ' The trial is set to a failure so that the next assertion rests on the activation result
        ' alone.
        Status.TrialStatus = TrialRequestStatus.Failure_Unknown
        Status.SetCommercialActivationRslt(True)
        Assert.True(Status.ProductLoadEnabled)
        ' Turning the activation off leaves the release-candidate status as the only thing that
        ' can enable loading.
        Status.SetCommercialActivationRslt(False)
        Status.PluginStatus = PluginCommercialStatus.ReleaseCandidate
        Assert.True(Status.ProductLoadEnabled)
    End Sub

    <Fact>
    Public Sub ProductLoadExpireDateIsTheLaterDate()
        Dim Status As SelterenLicenseStatus = NewStatus()
        Status.TrialEndDate = New Date(2027, 1, 10)
        Status.CommercialActivationRslt.ExpirationDate = New Date(2027, 2, 9)
        Assert.Equal(New Date(2027, 2, 9), Status.ProductLoadExpireDate)
        Status.TrialEndDate = New Date(2027, 3, 1)
        Assert.Equal(New Date(2027, 3, 1), Status.ProductLoadExpireDate)
    End Sub

    <Fact>
    Public Sub SummaryTextAndFeedback()
        Dim Status As SelterenLicenseStatus = NewStatus()
        Status.PluginStatus = PluginCommercialStatus.Beta
        Assert.Equal("Attribute Analysis is a Beta. Activation is not required until the status is changed to commercial", Status.ToString())
        Status.PluginStatus = PluginCommercialStatus.Commercial
        Status.TrialStatus = TrialRequestStatus.Ended
        Status.CommercialActivationRslt.data.Error = "No licence"
        Assert.Equal("Commercial license: Disabled # No licence" & vbCrLf & "Trial status: Ended", Status.ToString())

        ' WriteLine formats like String.Format and ends each line with CRLF. With too few
        ' arguments, the format text is written as it stands instead of raising.
        Status.WriteLine("{0} of {1}", "one", "two")
        Status.WriteLine("{0} of {1}", "one")
        Assert.Equal("one of two" & vbCrLf & "{0} of {1}" & vbCrLf, Status.MessageFeedback)
    End Sub

    <Fact>
    Public Sub OfflineLicenseFilePathIsUndefinedUntilTheFileExists()
        Dim Status As SelterenLicenseStatus = NewStatus()
        Assert.Equal("Undefined", Status.EncryptedOfflineLicenseFilePath)
        ' GetTempFileName creates the file, so the path exists, while the same path with
        ' ".missing" added is not on disk.
        Dim FilePath As String = IO.Path.GetTempFileName()
        Status.SetOfflineLicenseFilePath(FilePath & ".missing")
        Assert.Equal("Undefined", Status.EncryptedOfflineLicenseFilePath)
        Status.SetOfflineLicenseFilePath(FilePath)
        Assert.Equal(FilePath, Status.EncryptedOfflineLicenseFilePath)
        Assert.Equal(FilePath, SelteRen.My.MySettings.Default.OfflineLicenseFilePath)
        IO.File.Delete(FilePath)
    End Sub

    <Fact>
    Public Sub TemporaryOfflineLicenseIsSavedToSettings()
        Dim Status As SelterenLicenseStatus = NewStatus()
        Status.UpdateTemporaryOfflineLicense(New Date(2027, 1, 5))
        SelteRen.My.MySettings.Default.Reload()
        Assert.Equal(Status.EncryptedLicenseForTemporaryOfflineMode, SelteRen.My.MySettings.Default.EncryptedOfflineLicense)
        Dim OfflineLicense As New SelteRenOfflineLicense(SelteRen.My.MySettings.Default.EncryptedOfflineLicense)
        Assert.Equal("user@example.com", OfflineLicense.ActivationEmail)
        Assert.Equal(Status.PluginID, OfflineLicense.ProductID)
        Assert.Equal(Status.ComputerUniqueID, OfflineLicense.ComputerID)
        Assert.Equal(New Date(2027, 1, 5), OfflineLicense.EndDate)
        Assert.Equal("KEY-1", OfflineLicense.ProductKey)
    End Sub

    <Fact>
    Public Sub CommercialLicenseStatusReadsTheWebSiteAnswer()
        Dim Answer As CommercialLicenseStatus = SelteRen_DotNetExtensions.Deserialize(Of CommercialLicenseStatus)(
            "{""success"":true,""data"":{""activated"":true,""message"":""Activated"",""expire_date"":""2027-03-01 00:00:00""}}", "")
        Assert.Equal("Enabled - Activated", Answer.ToString())
        Assert.Equal(New Date(2027, 3, 1), Answer.ExpirationDate)
    End Sub

End Class
