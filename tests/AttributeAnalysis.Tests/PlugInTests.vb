Imports AttributeAnalysis.SelteRen
Imports AttributeAnalysis.SelteRen.SelterenLicenseStatus
Imports Rhino.PlugIns
Imports Xunit

''' <summary>The plug-in as the host loads it, against the licence database and the stand-in licence web site.</summary>
Public Class PlugInTests

    ''' <summary>Loads a new plug-in as the host does; CommandLine gets what it writes.</summary>
    Private Shared Function LoadPlugIn(ByRef CommandLine As String) As AttributeAnalysisPlugIn
        ' Everything the load writes to the console goes into this StringWriter.
        Dim Written As New IO.StringWriter
        Dim Console As IO.TextWriter = System.Console.Out
        Dim NewPlugIn As New AttributeAnalysisPlugIn
        System.Console.SetOut(Written)
        Try
            ' The result is written last so callers can check it with EndsWith.
            Dim Result As LoadReturnCode = PlugIn.LoadPlugIn(NewPlugIn, "")
            Written.Write("Load: " & Result.ToString())
        Finally
            ' Restoring the console in Finally keeps a failed load from leaving the console
            ' redirected for later tests.
            System.Console.SetOut(Console)
        End Try
        CommandLine = Written.ToString()
        Return NewPlugIn
    End Function

    ''' <summary>
    ''' A throwaway instance is built only to read its Id.
    ''' </summary>
    Private Shared Function PlugInID() As Guid
        Return New AttributeAnalysisPlugIn().Id
    End Function

    <Fact>
    Public Sub CommercialLoadIsRefusedWithItsFeedback()
        ' With both offline licence settings cleared there is no offline licence, so a commercial
        ' product must be refused.
        SetProduct(PlugInID(), PluginCommercialStatus.Commercial, 12)
        SelteRen.My.MySettings.Default.OfflineLicenseFilePath = ""
        SelteRen.My.MySettings.Default.EncryptedOfflineLicense = ""
        Dim CommandLine As String = ""
        LoadPlugIn(CommandLine)
        Assert.Contains("Commercial license: Disabled # Request 'activation' for instance '", CommandLine)
        Assert.Contains("Trial status: NotReclaimed", CommandLine)
        ' A refused load never reaches the update check.
        Assert.DoesNotContain("Checking updates", CommandLine)
        Assert.EndsWith("Load: ErrorNoDialog", CommandLine)
    End Sub

    <Fact>
    Public Sub UpdatesAreCheckedOnceAWeek()
        SetProduct(PlugInID(), PluginCommercialStatus.ReleaseCandidate, 12)
        Dim CommandLine As String = ""
        ' Eight days back is more than a week, so the check runs; Reload then rereads the settings
        ' to prove the new date was saved, not just set in memory.
        SelteRen.My.MySettings.Default.LastUpdateCheck = Date.Today.AddDays(-8)
        LoadPlugIn(CommandLine)
        Assert.Contains("Checking updates... No update of Attribute Analysis is found.", CommandLine)
        Assert.EndsWith("Load: Success", CommandLine)
        SelteRen.My.MySettings.Default.Reload()
        Assert.Equal(Date.Today, SelteRen.My.MySettings.Default.LastUpdateCheck)

        ' Exactly seven days is not yet due, so no check runs; CommandLine is overwritten by this
        ' second load.
        SelteRen.My.MySettings.Default.LastUpdateCheck = Date.Today.AddDays(-7)
        LoadPlugIn(CommandLine)
        Assert.DoesNotContain("Checking updates", CommandLine)
        Assert.EndsWith("Load: Success", CommandLine)
    End Sub

    <Fact>
    Public Sub ShutdownHandsAFloatingLicenceBack()
        SetProduct(PlugInID(), PluginCommercialStatus.ReleaseCandidate, 12)
        ' Both modes are loaded and shut down; only the floating mode should produce a
        ' deactivation request.
        For Each Mode As SelteRen_License.LicenseMode In {SelteRen_License.LicenseMode.FloatingLicense, SelteRen_License.LicenseMode.NodeLockedLicense}
            SelteRen.My.MySettings.Default.LicenseMode = Mode
            ' Saved so the newly loaded plug-in reads this mode.
            SelteRen.My.MySettings.Default.Save()
            ' A literal passed ByRef goes through a temporary, so the console output is discarded.
            Dim LoadedPlugIn As AttributeAnalysisPlugIn = LoadPlugIn("")
            PlugIn.ShutdownPlugIn(LoadedPlugIn)
            Assert.Equal(Mode = SelteRen_License.LicenseMode.FloatingLicense, LoadedPlugIn.LicenseStatus.MessageFeedback.Contains("Request 'deactivation' for instance"))
        Next
    End Sub

End Class
