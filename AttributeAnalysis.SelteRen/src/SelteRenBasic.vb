''' <summary>
''' Holds a plugin's license data in two forms. The first is an offline license record that is
''' serialized, triple-encrypted and then written to or read back from a string or a file. The
''' second is a status object that gathers the product key, activation email, trial result and
''' commercial result for one plugin on this computer. The status object saves the product key,
''' email, offline license path and encrypted offline license to My.Settings as soon as each one
''' changes. UpdateTemporaryOfflineLicense builds an offline record from the status fields and
''' encrypts it through EncryptToString, and the string constructor and DecryptFromFile reverse that
''' path. ProductLoadEnabled and ProductLoadExpireDate combine the trial status, the commercial
''' result and the plugin's release stage into one decision on loading the product.
''' </summary>
<Serializable()>
Public Class SelteRenOfflineLicense

    Public Property EndDate As Date
    Public Property ComputerID As String
    Public Property ProductID As Guid
    Public Property ActivationEmail As String
    Public Property ProductKey As String

    Public Sub New()
        _ActivationEmail = "dummy@Nothing.com"
        ' Assigning Nothing to a Guid gives Guid.Empty, so a license built this way carries no
        ' product.
        _ProductID = Nothing
        _ComputerID = "ThisIsAComputerID"
        _EndDate = Date.MinValue
        _ProductKey = String.Empty
    End Sub
    Public Sub New(ActivationEmail As String, ProductID As Guid, ComputerID As String, EndDate As Date, ProductKey As String)
        _ActivationEmail = ActivationEmail
        _ProductID = ProductID
        _ComputerID = ComputerID
        _EndDate = EndDate
        _ProductKey = ProductKey
    End Sub
    ''' <summary>
    ''' When decryption returns Nothing, no property is assigned and each one keeps its type
    ''' default: strings are Nothing, ProductID is Guid.Empty and EndDate is Date.MinValue. This
    ''' differs from the parameterless constructor, where ProductKey is String.Empty, so a failed
    ''' load shows up as a Nothing ProductKey.
    ''' </summary>
    Public Sub New(EncryptedOfflineLicense As String)
        ' Only CryptographicException is caught inside DecryptFromString, so a decrypted text that
        ' fails to deserialize raises its exception out of this constructor.
        Dim TempOffLicense As SelteRenOfflineLicense = DecryptFromString(EncryptedOfflineLicense)
        If TempOffLicense IsNot Nothing Then
            EndDate = TempOffLicense.EndDate
            ComputerID = TempOffLicense.ComputerID
            ProductID = TempOffLicense.ProductID
            ActivationEmail = TempOffLicense.ActivationEmail
            ProductKey = TempOffLicense.ProductKey
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Returns the serialized form without encryption, which is the same text EncryptToString
        ' encrypts.
        Return SelteRen_DotNetExtensions.Serialize(Of SelteRenOfflineLicense)(Me)
    End Function

    ''' <summary>
    ''' Build a triple encrypted string containing the values of this offline license.
    ''' </summary>
    Public Function EncryptToString(ByRef EncryptedOfflineLicense As String) As Boolean
        ' The key string must match the one in DecryptFromString exactly, or licenses written here
        ' cannot be read back.
        Dim CryptoWrapper As New Selteren_WebAndCryptography.TripleEncryption("EC76F4F5-C371-4D1A-896A-FF2105D52F0B")
        Try
            Dim SerializeOfflineLicense As String = SelteRen_DotNetExtensions.Serialize(Of SelteRenOfflineLicense)(Me)
            ' The ByRef argument is assigned only after both serialization and encryption succeed.
            ' On failure the caller's variable keeps its previous value, and the method returns
            ' False after showing a message box.
            EncryptedOfflineLicense = CryptoWrapper.EncryptData(SerializeOfflineLicense)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    Public Function EncryptToFile(FilePath As String) As Boolean
        Dim EncryptedOfflineLicense As String = ""
        ' Encryption failure has already been reported to the user by EncryptToString, so this
        ' returns False without writing any file.
        If EncryptToString(EncryptedOfflineLicense) = False Then Return False
        Try
            ' The False flag means overwrite, so any existing license file at this path is
            ' replaced rather than appended to.
            My.Computer.FileSystem.WriteAllText(FilePath, EncryptedOfflineLicense, False)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing only for cryptographic failures, such as a wrong key or damaged text. Any
    ''' other exception raised while deserializing propagates to the caller.
    ''' </summary>
    Private Shared Function DecryptFromString(EncryptedOfflineLicense As String) As SelteRenOfflineLicense
        Dim CryptoWrapper As New Selteren_WebAndCryptography.TripleEncryption("EC76F4F5-C371-4D1A-896A-FF2105D52F0B")
        Try
            Dim DecryptedOfflineLicense As String = CryptoWrapper.DecryptData(EncryptedOfflineLicense)
            Dim DeserializedLicense As SelteRenOfflineLicense = SelteRen_DotNetExtensions.Deserialize(Of SelteRenOfflineLicense)(DecryptedOfflineLicense, "")
            Return DeserializedLicense
        Catch ex As Security.Cryptography.CryptographicException
            Return Nothing
        End Try
    End Function
    Public Shared Function DecryptFromFile(FilePath As String) As SelteRenOfflineLicense
        ' A missing file yields Nothing, the same result as a file that fails to decrypt, so
        ' callers cannot tell the two cases apart.
        If System.IO.File.Exists(FilePath) = False Then Return Nothing
        Return DecryptFromString(My.Computer.FileSystem.ReadAllText(FilePath))
    End Function

End Class
''' <summary>
''' Tracks licensing state for one plugin. The product key, activation email and offline license
''' path go through setters that also save to My.Settings, so constructing this object and calling
''' those setters writes user settings.
''' </summary>
Public Class SelterenLicenseStatus
    Private _EncryptedOfflineLicenseFilePath As String = String.Empty
    Private _ComputerUniqueID As String
    Private _ActivationEmail As String
    Private _EncryptedLicenseForTemporaryOfflineMode As String
    Private _ProductName As String
    Private _MessageFeedback As String
    Private _ProductKey As String
    Private _PluginID As Guid
    Private _ProductStoreID As Integer
    Private _TrialStatus As TrialRequestStatus
    Private _TrialEndDate As Date
    Private _PluginStatus As PluginCommercialStatus
    Private _CommercialActivationRslt As New CommercialLicenseStatus
    Public ReadOnly Property ComputerUniqueID As String
        Get
            Return _ComputerUniqueID
        End Get
    End Property
    Public ReadOnly Property ActivationEmail As String
        Get
            Return _ActivationEmail
        End Get
    End Property
    Public ReadOnly Property EncryptedLicenseForTemporaryOfflineMode As String
        Get
            Return _EncryptedLicenseForTemporaryOfflineMode
        End Get
    End Property
    Public Property ProductName As String
        Get
            Return _ProductName
        End Get
        Set(value As String)
            _ProductName = value
        End Set
    End Property
    Public ReadOnly Property MessageFeedback As String
        Get
            Return _MessageFeedback
        End Get
    End Property
    Public ReadOnly Property ProductKey As String
        Get
            Return _ProductKey
        End Get
    End Property
    Public ReadOnly Property PluginID As Guid
        Get
            Return _PluginID
        End Get
    End Property
    Public Property ProductStoreID As Integer
        Get
            Return _ProductStoreID
        End Get
        Set(value As Integer)
            _ProductStoreID = value
        End Set
    End Property
    Public Property TrialStatus As TrialRequestStatus
        Get
            Return _TrialStatus
        End Get
        Set(value As TrialRequestStatus)
            _TrialStatus = value
        End Set
    End Property

    Public Property TrialEndDate As Date
        Get
            Return _TrialEndDate
        End Get
        Set(value As Date)
            _TrialEndDate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Commercial Status of this product.
    ''' </summary>
    Public Property PluginStatus As PluginCommercialStatus
        Get
            Return _PluginStatus
        End Get
        Set(value As PluginCommercialStatus)
            _PluginStatus = value
        End Set
    End Property
    Public Property CommercialActivationRslt As CommercialLicenseStatus
        Get
            Return _CommercialActivationRslt
        End Get
        Set(value As CommercialLicenseStatus)
            _CommercialActivationRslt = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim ReturnString As String
        ' Only the negative stages fall into this branch: Beta (-2), ReleaseCandidate (-1) and
        ' LicenseSystemMaintenance (-3). Unset (0) and Commercial (1) report the commercial and
        ' trial results instead.
        If PluginStatus < PluginCommercialStatus.Unset Then
            ReturnString = String.Format("{0} is a {1}. Activation is not required until the status is changed to commercial", ProductName, PluginStatus.ToString())
        Else
            ReturnString = String.Format("Commercial license: {0}{1}Trial status: {2}", _CommercialActivationRslt.ToString, vbCrLf, _TrialStatus.ToString)
        End If
        Return ReturnString
    End Function


    Public ReadOnly Property ProductLoadEnabled As Boolean
        Get
            ' VB's Or does not short-circuit, so all three operands are evaluated every time.
            ' TrialStatus > 0 holds only for Accepted (1), and PluginStatus <= 0 includes Unset. A
            ' freshly constructed object has PluginStatus Unset and therefore already returns
            ' True, even though ToString shows the commercial branch for it.
            Return _TrialStatus > 0 Or CommercialActivationRslt.success = True Or PluginStatus <= 0
        End Get
    End Property

    Public ReadOnly Property ProductLoadExpireDate As Date
        Get
            ' Takes the later of the two dates. For example, a trial ending on the 10th and a
            ' commercial expiry on the 20th give the 20th. ExpirationDate parses the stored
            ' Expire_date text, so that text must hold a parsable date or this getter throws.
            Return If(TrialEndDate > CommercialActivationRslt.ExpirationDate, TrialEndDate, CommercialActivationRslt.ExpirationDate)
        End Get
    End Property

    Public ReadOnly Property EncryptedOfflineLicenseFilePath As String
        Get
            ' Reports "Undefined" whenever the stored path does not name an existing file. That
            ' includes the initial empty string and a path set through SetOfflineLicenseFilePath
            ' before the file is created.
            Return If(System.IO.File.Exists(_EncryptedOfflineLicenseFilePath), _EncryptedOfflineLicenseFilePath, "Undefined")
        End Get
    End Property

    Public Sub New(ByRef ProductKey As String, pluginID As Guid, ActivationEmail As String, ProductName As String, EncryptedOfflineLicense As String)
        ' The computer identifier is read once here, and UpdateTemporaryOfflineLicense later
        ' embeds it in every offline license built from this object.
        Me._ComputerUniqueID = Selteren_WebAndCryptography.GetComputerUniqueID()
        ' Goes through the setter rather than the field, so each construction also saves the key
        ' and email to My.Settings.
        SetProductKey(ProductKey)
        Me._PluginID = pluginID
        SetActivationEmail(ActivationEmail)
        Me._ProductName = ProductName
        Me._TrialStatus = TrialRequestStatus.Unset
        Me._PluginStatus = PluginCommercialStatus.Unset
        ' Nothing becomes Date.MinValue, so ProductLoadExpireDate follows the commercial
        ' expiration date until a trial end date is set.
        Me.TrialEndDate = Nothing
        Me._MessageFeedback = String.Empty
        ' The encrypted text is stored as given and is neither decrypted nor checked here; it
        ' reaches My.Settings only through UpdateTemporaryOfflineLicense.
        _EncryptedLicenseForTemporaryOfflineMode = EncryptedOfflineLicense
    End Sub

    Public Sub WriteLine(message As String, ParamArray args() As String)
        Try
            ' Messages accumulate, one per line, for the lifetime of the object.
            _MessageFeedback &= String.Format(message, args) & vbCrLf
        Catch
            ' If formatting fails, the raw message is kept unformatted. For example,
            ' WriteLine("Code {1}", "x") has no second argument, so it raises FormatException and
            ' "Code {1}" is appended as written.
            _MessageFeedback &= message & vbCrLf
        End Try
    End Sub
    Friend Sub SetProductKey(productKey As String)
        Me._ProductKey = productKey
        My.Settings.ProductKey = productKey
        My.Settings.Save()
    End Sub
    Friend Sub SetActivationEmail(activationEmail As String)
        _ActivationEmail = activationEmail
        My.Settings.ActivationEmail = activationEmail
        My.Settings.Save()
    End Sub
    Public Sub SetOfflineLicenseFilePath(Value As String)
        ' Settings are saved before the field is updated, so the path persists even though the
        ' getter reports "Undefined" until the file exists.
        My.Settings.OfflineLicenseFilePath = Value
        My.Settings.Save()
        _EncryptedOfflineLicenseFilePath = Value
    End Sub
    Public Sub SetCommercialActivationRslt(Valid As Boolean)
        ' Mutates the current result object in place and leaves its data and query fields
        ' unchanged.
        _CommercialActivationRslt.success = Valid
    End Sub

    Public Sub UpdateTemporaryOfflineLicense(EndDate As Date)
        ' Uses the current email, plugin ID, computer ID and product key, so these must be set
        ' before the call for the license to match this machine.
        Dim NewOffLicense As New SelteRenOfflineLicense(ActivationEmail, PluginID, ComputerUniqueID, EndDate, ProductKey)
        ' If encryption fails, the field keeps its previous value, and that old value is what gets
        ' saved to settings below.
        NewOffLicense.EncryptToString(_EncryptedLicenseForTemporaryOfflineMode)
        My.Settings.EncryptedOfflineLicense = _EncryptedLicenseForTemporaryOfflineMode
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The numeric values carry meaning. ToString tests for values below Unset, and
    ''' ProductLoadEnabled treats every value of 0 or less as loadable, so any new stage must be
    ''' placed with those comparisons in mind.
    ''' </summary>
    Public Enum PluginCommercialStatus
        ''' <summary>Most likely meaning the product will soon be completed</summary>
        Beta = -2
        ReleaseCandidate = -1
        Unset = 0
        Commercial = 1
        LicenseSystemMaintenance = -3
    End Enum
    ''' <summary>
    ''' Only Accepted is positive, which is the value that lets ProductLoadEnabled pass on the
    ''' trial. Ended is 0, and every failure or unavailable state is negative.
    ''' </summary>
    Public Enum TrialRequestStatus
        Accepted = 1
        Ended = 0
        NotAvailableForThisProduct = -1
        NotReclaimed = -2
        Unset = -3
        Failure_NetworkAccessRejected = -4
        Failure_DateTime = -5
        Failure_DuplicatedEntries = -6
        Failure_WriteDatabaseError = -7
        Failure_ResultIsNothing = -8
        Failure_Unknown = -9
    End Enum

    ''' <summary>
    ''' Class used to hold the status of the licensing of this product. It is in the form of JSon data returned by Selteren Web site.
    ''' </summary>
    ''' <remarks>Must be Serializable to be used</remarks>
    <Serializable()>
    Public Class CommercialLicenseStatus
        ''' <summary>
        ''' Defaults to False, so a new result counts as not activated until success is set.
        ''' </summary>
        Private _success As Boolean
        ''' <summary>
        ''' The data object is created up front, so ExpirationDate and ToString can reach it without
        ''' a null check. However, data can later be set to Nothing through the property.
        ''' </summary>
        Private _data As CommercialLicenseStatusData = New CommercialLicenseStatusData
        Private _QueryURL As String = ""
        Private _QueryRslt As String = ""
        Private _IsOfflineActivation As Boolean = False

        Public Property success As Boolean
            Get
                Return _success
            End Get
            Set(value As Boolean)
                _success = value
            End Set
        End Property
        Public Property data As CommercialLicenseStatusData
            Get
                Return _data
            End Get
            Set(value As CommercialLicenseStatusData)
                _data = value
            End Set
        End Property
        Public Property QueryURL As String
            Get
                Return _QueryURL
            End Get
            Set(value As String)
                _QueryURL = value
            End Set
        End Property

        Public Property QueryRslt As String
            Get
                Return _QueryRslt
            End Get
            Set(value As String)
                _QueryRslt = value
            End Set
        End Property

        Public Property IsOfflineActivation As Boolean
            Get
                Return _IsOfflineActivation
            End Get
            Set(value As Boolean)
                _IsOfflineActivation = value
            End Set
        End Property

        Public Property ExpirationDate() As Date
            Get
                ' The date is converted to and from text using the current culture. Reading it
                ' back in the same culture round-trips the value, while an empty or foreign-format
                ' string makes this getter throw.
                Return Date.Parse(_data.Expire_date)
            End Get
            Set(ByVal value As Date)
                _data.Expire_date = value.ToString
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Builds "Enabled" or "Disabled" and then adds the message and the error when they are
            ' present. For example, success True, Message "ok" and Error "bad" produce "Enabled -
            ' ok # bad".
            Dim ReturnString As String = If(success, "Enabled", "Disabled")
            If data IsNot Nothing AndAlso String.IsNullOrEmpty(data.Message) = False Then ReturnString &= " - " & data.Message
            If data IsNot Nothing AndAlso String.IsNullOrEmpty(data.Error) = False Then ReturnString &= " # " & data.Error
            Return ReturnString
        End Function

        <Serializable()>
        Public Class CommercialLicenseStatusData
            Private _Activated As Boolean
            Private _Remaining As Integer
            Private _Activation_limit As Integer
            Private _Instance As String
            Private _Product_id As String
            Private _Product As String
            Private _Message As String
            ''' <summary>
            ''' Stays Nothing unless assigned, so code that enumerates Activations must allow for a
            ''' missing array.
            ''' </summary>
            Private _Activations() As CommercialLicenseStatusActivation
            Private _Timestamp As Integer
            Private _Error As String
            Private _Code As Integer
            ''' <summary>
            ''' Kept as text and converted only through the ExpirationDate property of the enclosing
            ''' status class.
            ''' </summary>
            Private _Expire_date As String
            Private _Status As String

            Public Property Activated As Boolean
                Get
                    Return _Activated
                End Get
                Set(value As Boolean)
                    _Activated = value
                End Set
            End Property
            Public Property Remaining As Integer
                Get
                    Return _Remaining
                End Get
                Set(value As Integer)
                    _Remaining = value
                End Set
            End Property
            Public Property Activation_limit As Integer
                Get
                    Return _Activation_limit
                End Get
                Set(value As Integer)
                    _Activation_limit = value
                End Set
            End Property
            Public Property Instance As String
                Get
                    Return _Instance
                End Get
                Set(value As String)
                    _Instance = value
                End Set
            End Property
            Public Property Product_id As String
                Get
                    Return _Product_id
                End Get
                Set(value As String)
                    _Product_id = value
                End Set
            End Property
            Public Property Product As String
                Get
                    Return _Product
                End Get
                Set(value As String)
                    _Product = value
                End Set
            End Property
            Public Property Message As String
                Get
                    Return _Message
                End Get
                Set(value As String)
                    _Message = value
                End Set
            End Property
            Public Property Activations() As CommercialLicenseStatusActivation()
                Get
                    Return _Activations
                End Get
                Set(ByVal value() As CommercialLicenseStatusActivation)
                    _Activations = value
                End Set
            End Property
            Public Property Timestamp As Integer
                Get
                    Return _Timestamp
                End Get
                Set(value As Integer)
                    _Timestamp = value
                End Set
            End Property
            Public Property [Error] As String
                Get
                    Return _Error
                End Get
                Set(value As String)
                    _Error = value
                End Set
            End Property
            Public Property Code As Integer
                Get
                    Return _Code
                End Get
                Set(value As Integer)
                    _Code = value
                End Set
            End Property
            Public Property Expire_date As String
                Get
                    Return _Expire_date
                End Get
                Set(value As String)
                    _Expire_date = value
                End Set
            End Property
            Public Property Status As String
                Get
                    Return _Status
                End Get
                Set(value As String)
                    _Status = value
                End Set
            End Property

            <Serializable()>
            Public Class CommercialLicenseStatusActivation
                Private _instance As String
                Private _status As String
                Private _platform As String
                Private _activation_time As String

                Public Property instance As String
                    Get
                        Return _instance
                    End Get
                    Set(value As String)
                        _instance = value
                    End Set
                End Property
                Public Property status As String
                    Get
                        Return _status
                    End Get
                    Set(value As String)
                        _status = value
                    End Set
                End Property

                Public Property platform As String
                    Get
                        Return _platform
                    End Get
                    Set(value As String)
                        _platform = value
                    End Set
                End Property
                Public Property activation_time As String
                    Get
                        Return _activation_time
                    End Get
                    Set(value As String)
                        _activation_time = value
                    End Set
                End Property
            End Class

        End Class
    End Class
End Class
