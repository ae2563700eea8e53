Imports AttributeAnalysis.SelteRen

''' <summary>
''' The licence database and web site that the test command starts: rows of the tests' own are
''' written through the tests' user.
''' </summary>
Public Module LicenseDatabase
    Public ReadOnly TestsConnexion As New SelteRen_SqlConnexion("SelteRen_License", "license.example", "SelteRenTests", "SelteRenTests")
    Public ReadOnly ClientConnexion As New SelteRen_SqlConnexion("SelteRen_License", "license.example", "TKLicenseClient", "YOUR_LICENSE_CLIENT_PASSWORD")

    ''' <summary>Replaces the product's rows by a product row of this status and store ID.</summary>
    Public Sub SetProduct(PluginID As Guid, Status As SelterenLicenseStatus.PluginCommercialStatus, StoreID As Integer)
        For Each Table As String In {"products", "trials", "update_archives"}
            TestsConnexion.Query("DELETE FROM " & Table & " WHERE plugin_id = @p0", PluginID.ToString())
        Next
        TestsConnexion.Query("INSERT INTO products (plugin_id, commercial_status, store_id) VALUES (@p0, @p1, @p2)", PluginID.ToString(), CInt(Status), StoreID)
    End Sub

    ''' <summary>Runs Action with the licence web site out of reach.</summary>
    Public Sub WithoutLicenseWebSite(Action As Action)
        Dim WebSite As String = Environment.GetEnvironmentVariable("SELTEREN_LICENSE_WEBSITE")
        Environment.SetEnvironmentVariable("SELTEREN_LICENSE_WEBSITE", "http://127.0.0.1:9/")
        Try
            Action()
        Finally
            Environment.SetEnvironmentVariable("SELTEREN_LICENSE_WEBSITE", WebSite)
        End Try
    End Sub
End Module
