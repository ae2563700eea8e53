Imports System.Net
Imports CommercialLicenseStatus = AttributeAnalysis.SelteRen.SelterenLicenseStatus.CommercialLicenseStatus

''' <summary>
''' The plug-in's licence, from the licence database (products, trials, update archives) and the
''' licence web site.
''' </summary>
Public Module SelteRen_License
    ''' <summary>The environment variable SELTEREN_LICENSE_WEBSITE, when set, takes its place.</summary>
    Private Const LicenseWebSite As String = "https://license.example/"
    ''' <summary>Days that the temporary offline licence holds once the web site has accepted the licence.</summary>
    Private Const TemporaryOfflineLicenseDays As Integer = 7

    Public Enum LicenseMode
        NodeLockedLicense = 0
        FloatingLicense = 1
    End Enum

    Public Function GetLicenseMode(Reload As Boolean) As LicenseMode
        If Reload Then My.Settings.Reload()
        Return My.Settings.LicenseMode
    End Function

    ''' <summary>
    ''' Fills LicenseStatus from the licence database and the licence web site; the outcome ends its
    ''' feedback. Logo is the icon of a licence input dialog.
    ''' </summary>
    Public Sub GetSelterenLicense(Server As SelteRen_SqlConnexion, Logo As System.Drawing.Icon, LicenseStatus As SelterenLicenseStatus)
        ' No failure enables loading: a product that can't be read counts as commercial.
        If Not GetProductStoreID(Server, LicenseStatus) Then LicenseStatus.PluginStatus = SelterenLicenseStatus.PluginCommercialStatus.Commercial
        If LicenseStatus.PluginStatus > SelterenLicenseStatus.PluginCommercialStatus.Unset Then
            GetTrial(Server, LicenseStatus)
            GetCommercialLicense(LicenseStatus)
        End If
        LicenseStatus.WriteLine(LicenseStatus.ToString())
    End Sub

    ''' <summary>
    ''' Reads the product's commercial status and store ID into LicenseStatus. False, with the
    ''' reason in its feedback, when the licence database doesn't hold the product or can't be read.
    ''' </summary>
    Public Function GetProductStoreID(Server As SelteRen_SqlConnexion, LicenseStatus As SelterenLicenseStatus) As Boolean
        Try
            Dim Products As DataRowCollection = Server.Query("SELECT commercial_status, store_id FROM products WHERE plugin_id = @p0", LicenseStatus.PluginID.ToString()).Rows
            If Products.Count = 0 Then
                LicenseStatus.WriteLine("{0} is not in the licence database.", LicenseStatus.ProductName)
                Return False
            End If
            LicenseStatus.PluginStatus = CType(Products(0)("commercial_status"), SelterenLicenseStatus.PluginCommercialStatus)
            LicenseStatus.ProductStoreID = CInt(Products(0)("store_id"))
            Return True
        Catch ex As Common.DbException
            LicenseStatus.WriteLine("The licence database can't be read: {0}", ex.Message)
            Return False
        End Try
    End Function

    Private Sub GetTrial(Server As SelteRen_SqlConnexion, LicenseStatus As SelterenLicenseStatus)
        Try
            Dim Trials As DataRowCollection = Server.Query("SELECT end_date FROM trials WHERE plugin_id = @p0 AND computer_id = @p1", LicenseStatus.PluginID.ToString(), LicenseStatus.ComputerUniqueID).Rows
            If Trials.Count = 0 Then
                LicenseStatus.TrialStatus = SelterenLicenseStatus.TrialRequestStatus.NotReclaimed
                Return
            End If
            LicenseStatus.TrialEndDate = CDate(Trials(0)("end_date"))
            LicenseStatus.TrialStatus = If(LicenseStatus.TrialEndDate >= Date.Today, SelterenLicenseStatus.TrialRequestStatus.Accepted, SelterenLicenseStatus.TrialRequestStatus.Ended)
        Catch ex As Common.DbException
            LicenseStatus.TrialStatus = SelterenLicenseStatus.TrialRequestStatus.Failure_NetworkAccessRejected
            LicenseStatus.WriteLine("The trial can't be read: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The offline licence file first, then the licence web site, and the temporary offline licence
    ''' while the web site can't be reached.
    ''' </summary>
    Private Sub GetCommercialLicense(LicenseStatus As SelterenLicenseStatus)
        LicenseStatus.SetOfflineLicenseFilePath(My.Settings.OfflineLicenseFilePath)
        If LicenseStatus.EncryptedOfflineLicenseFilePath <> "Undefined" AndAlso
            IsValidOfflineLicense(SelteRenOfflineLicense.DecryptFromFile(LicenseStatus.EncryptedOfflineLicenseFilePath), LicenseStatus) Then
            SetOfflineActivation(LicenseStatus)
            Return
        End If
        Try
            LicenseStatus.CommercialActivationRslt = AskLicenseWebSite("activation", LicenseStatus)
        Catch ex As WebException
            LicenseStatus.WriteLine("The licence web site can't be reached: {0}", ex.Message)
            If IsValidOfflineLicense(New SelteRenOfflineLicense(LicenseStatus.EncryptedLicenseForTemporaryOfflineMode), LicenseStatus) Then SetOfflineActivation(LicenseStatus)
            Return
        End Try
        If LicenseStatus.CommercialActivationRslt.success Then LicenseStatus.UpdateTemporaryOfflineLicense(Date.Today.AddDays(TemporaryOfflineLicenseDays))
    End Sub

    ''' <summary>
    ''' An offline licence counts only for this computer, plug-in, product key and e-mail, and until
    ''' its end date has passed.
    ''' </summary>
    Private Function IsValidOfflineLicense(OfflineLicense As SelteRenOfflineLicense, LicenseStatus As SelterenLicenseStatus) As Boolean
        Return OfflineLicense IsNot Nothing AndAlso
            OfflineLicense.ComputerID = LicenseStatus.ComputerUniqueID AndAlso
            OfflineLicense.ProductID = LicenseStatus.PluginID AndAlso
            OfflineLicense.ProductKey = LicenseStatus.ProductKey AndAlso
            OfflineLicense.ActivationEmail = LicenseStatus.ActivationEmail AndAlso
            OfflineLicense.EndDate >= Date.Today
    End Function

    Private Sub SetOfflineActivation(LicenseStatus As SelterenLicenseStatus)
        LicenseStatus.SetCommercialActivationRslt(True)
        LicenseStatus.CommercialActivationRslt.IsOfflineActivation = True
    End Sub

    ''' <summary>
    ''' Sends a request about this licence to the licence web site and reads its JSON answer.
    ''' Raises a WebException when the web site can't be reached.
    ''' </summary>
    Private Function AskLicenseWebSite(Request As String, LicenseStatus As SelterenLicenseStatus) As CommercialLicenseStatus
        Dim WebSite As String = Environment.GetEnvironmentVariable("SELTEREN_LICENSE_WEBSITE")
        Dim QueryURL As String = String.Format("{0}?request={1}&email={2}&license_key={3}&product_id={4}&instance={5}",
            If(String.IsNullOrEmpty(WebSite), LicenseWebSite, WebSite), Request, WebUtility.UrlEncode(LicenseStatus.ActivationEmail),
            WebUtility.UrlEncode(LicenseStatus.ProductKey), LicenseStatus.ProductStoreID, WebUtility.UrlEncode(LicenseStatus.ComputerUniqueID))
        Dim QueryRslt As String
        Using Client As New WebClient
            QueryRslt = Client.DownloadString(QueryURL)
        End Using
        Dim ErrorMessage As String = ""
        Dim Answer As CommercialLicenseStatus = SelteRen_DotNetExtensions.Deserialize(Of CommercialLicenseStatus)(QueryRslt, ErrorMessage)
        If Answer Is Nothing Then
            Answer = New CommercialLicenseStatus
            Answer.data.Error = "The licence web site's answer can't be read: " & ErrorMessage
        End If
        Answer.QueryURL = QueryURL
        Answer.QueryRslt = QueryRslt
        Return Answer
    End Function

    ''' <summary>Hands the licence back to the licence web site; its answer goes to the feedback.</summary>
    Public Sub DeactivateSelteRenLicense(LicenseStatus As SelterenLicenseStatus)
        Try
            LicenseStatus.WriteLine(AskLicenseWebSite("deactivation", LicenseStatus).ToString())
        Catch ex As WebException
            LicenseStatus.WriteLine("The licence web site can't be reached: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>The newest update archive of the plug-in, or that none is found.</summary>
    Public Function LookForUpdates(Server As SelteRen_SqlConnexion, ProductName As String, PluginID As Guid) As String
        Try
            Dim Archives As DataRowCollection = Server.Query("SELECT version, creation_date FROM update_archives WHERE plugin_id = @p0 ORDER BY creation_date DESC LIMIT 1", PluginID.ToString()).Rows
            If Archives.Count = 0 Then Return String.Format("No update of {0} is found.", ProductName)
            Return String.Format("{0} {1} is available since {2:d}.", ProductName, Archives(0)("version"), Archives(0)("creation_date"))
        Catch ex As Common.DbException
            Return ex.Message
        End Try
    End Function

End Module
