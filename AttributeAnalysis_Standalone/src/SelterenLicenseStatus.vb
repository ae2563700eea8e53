' Holds the licensing state of one plugin on one machine: a machine identifier, product key,
' activation email, trial and commercial status, and an encrypted offline license. The constructor
' takes the machine identifier and stores the key and email through setters that write to
' My.Settings and save at once. The offline path and offline license methods also write through to
' My.Settings. ProductLoadEnabled and ProductLoadExpireDate combine the trial status, the
' commercial activation result and the plugin's release stage to decide whether the product may
' load and until when. Nested serializable classes hold an activation result, its data block and a
' list of activations, and WriteLine gathers readable feedback in MessageFeedback.
Option Explicit On

Namespace SelteRen
    Public Class SelterenLicenseStatus
        ''' <summary>
        ''' Starts empty, and File.Exists is false for an empty path, so
        ''' EncryptedOfflineLicenseFilePath reports "Undefined" until SetOfflineLicenseFilePath
        ''' supplies a path that exists.
        ''' </summary>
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
        ''' <summary>
        ''' Created with the object so that ToString, ProductLoadEnabled and ProductLoadExpireDate
        ''' can use it without a null check; the public setter can still replace it with Nothing.
        ''' </summary>
        Private _CommercialActivationRslt As New CommercialLicenseStatus
        Overrides Function ToString() As String
            ' Unset is 0 and Commercial is 1, so only those two take this branch. Beta (-2),
            ' ReleaseCandidate (-1) and LicenseSystemMaintenance (-3) go to the Else branch, which
            ' names the stage, for example "X is a Beta. Activation is not required...".
            If Me.PluginStatus >= PluginCommercialStatus.Unset Then
                Return String.Format("Commercial license: {0}{1}Trial status: {2}", Me._CommercialActivationRslt.ToString(), vbNewLine, Me._TrialStatus.ToString())
            Else
                Return String.Format("{0} is a {1}. Activation is not required until the status is changed to commercial", Me._ProductName, Me._PluginStatus.ToString())
            End If
        End Function
        Public ReadOnly Property ComputerUniqueID As String
            Get
                Return Me._ComputerUniqueID
            End Get
        End Property
        Public ReadOnly Property ActivationEmail As String
            Get
                Return Me._ActivationEmail
            End Get
        End Property
        Public ReadOnly Property EncryptedLicenseForTemporaryOfflineMode As String
            Get
                Return Me._EncryptedLicenseForTemporaryOfflineMode
            End Get
        End Property
        Public Property ProductName As String
            Get
                Return Me._ProductName
            End Get
            Set(value As String)
                Me._ProductName = value
            End Set
        End Property
        Public ReadOnly Property MessageFeedback As String
            Get
                Return Me._MessageFeedback
            End Get
        End Property
        Public ReadOnly Property ProductKey As String
            Get
                Return Me._ProductKey
            End Get
        End Property
        Public ReadOnly Property PluginID As Guid
            Get
                Return Me._PluginID
            End Get
        End Property
        Public Property ProductStoreID As Integer
            Get
                Return Me._ProductStoreID
            End Get
            Set(value As Integer)
                Me._ProductStoreID = value
            End Set
        End Property
        Public Property TrialStatus As TrialRequestStatus
            Get
                Return Me._TrialStatus
            End Get
            Set(value As TrialRequestStatus)
                Me._TrialStatus = value
            End Set
        End Property
        Public Property TrialEndDate As Date
            Get
                Return Me._TrialEndDate
            End Get
            Set(value As Date)
                Me._TrialEndDate = value
            End Set
        End Property
        Public Property PluginStatus As PluginCommercialStatus
            Get
                Return Me._PluginStatus
            End Get
            Set(value As PluginCommercialStatus)
                Me._PluginStatus = value
            End Set
        End Property
        Public Property CommercialActivationRslt As CommercialLicenseStatus
            Get
                Return Me._CommercialActivationRslt
            End Get
            Set(value As CommercialLicenseStatus)
                Me._CommercialActivationRslt = value
            End Set
        End Property
        ''' <summary>
        ''' True if any of three tests holds. The trial test passes only for Accepted, the one value
        ''' above Ended (0). The commercial test passes when the activation result is successful.
        ''' The stage test passes for Unset and every pre-commercial stage. The constructor sets
        ''' Unset, so a new instance is enabled until PluginStatus becomes Commercial.
        ''' </summary>
        Public ReadOnly Property ProductLoadEnabled As Boolean
            Get
                ' VB's Or does not short-circuit, so all three operands are evaluated every time,
                ' and CommercialActivationRslt must not be Nothing even when the trial is
                ' Accepted.
                Return (Me._TrialStatus > TrialRequestStatus.Ended) Or Me.CommercialActivationRslt.success Or Me.PluginStatus <= PluginCommercialStatus.Unset
            End Get
        End Property
        ''' <summary>
        ''' Returns the later of the trial end and the commercial expiration, and on a tie the
        ''' commercial date. TrialEndDate starts at Date.MinValue, so with no trial the commercial
        ''' date wins.
        ''' </summary>
        Public ReadOnly Property ProductLoadExpireDate As Date
            Get
                ' The commercial expiration is parsed from text on every read, so an empty or
                ' unparseable Expire_date makes this property throw rather than fall back to the
                ' trial date.
                If Me.TrialEndDate > Me.CommercialActivationRslt.ExpirationDate Then
                    Return Me.TrialEndDate
                Else
                    Return Me.CommercialActivationRslt.ExpirationDate
                End If
            End Get
        End Property
        Public ReadOnly Property EncryptedOfflineLicenseFilePath As String
            Get
                ' Existence is checked on every read, so the result changes if the file is moved
                ' or deleted after the path was set.
                If IO.File.Exists(Me._EncryptedOfflineLicenseFilePath) Then
                    Return Me._EncryptedOfflineLicenseFilePath
                Else
                    Return "Undefined"
                End If
            End Get
        End Property
        ''' <summary>
        ''' The machine identifier is read first. SetProductKey and SetActivationEmail each save the
        ''' settings, so creating an instance persists both values. The encrypted offline license is
        ''' stored as given, without being persisted or decrypted.
        ''' </summary>
        Public Sub New(ByRef ProductKey As String, pluginID As Guid, ActivationEmail As String, ProductName As String, EncryptedOfflineLicense As String)
            Me._ComputerUniqueID = Selteren_WebAndCryptography.GetComputerUniqueID()
            Me.SetProductKey(ProductKey)
            Me._PluginID = pluginID
            Me.SetActivationEmail(ActivationEmail)
            Me._ProductName = ProductName
            Me._TrialStatus = TrialRequestStatus.Unset
            Me._PluginStatus = PluginCommercialStatus.Unset
            ' Date.MinValue marks "no trial end", which lets ProductLoadExpireDate fall through to
            ' the commercial expiration.
            Me.TrialEndDate = Date.MinValue
            Me._MessageFeedback = String.Empty
            Me._EncryptedLicenseForTemporaryOfflineMode = EncryptedOfflineLicense
        End Sub

        ''' <summary>
        ''' Appends one formatted line to MessageFeedback, so feedback grows across calls and is
        ''' never cleared here.
        ''' </summary>
        Sub WriteLine(message As String, ParamArray args() As String)
            Try
                ' For example, WriteLine("Key {0}", "ABC") appends "Key ABC" and a newline.
                Me._MessageFeedback += String.Format(message, args) + vbNewLine
            Catch ex As Exception
                ' If formatting fails, for example when the message contains "{x}" or refers to
                ' more arguments than were given, the raw message is appended without any
                ' substitution.
                Me._MessageFeedback += message + vbNewLine
            End Try
        End Sub
        ''' <summary>
        ''' Keeps the field and the saved setting in step, so the key set here is also what
        ''' My.Settings holds for later runs.
        ''' </summary>
        Friend Sub SetProductKey(productKey As String)
            Me._ProductKey = productKey
            My.Settings.ProductKey = productKey
            My.Settings.Save()
        End Sub
        Friend Sub SetActivationEmail(activationEmail As String)
            Me._ActivationEmail = activationEmail
            My.Settings.ActivationEmail = activationEmail
            My.Settings.Save()
        End Sub
        ''' <summary>
        ''' The path is saved before the field changes and is not checked here; whether it exists is
        ''' tested only when EncryptedOfflineLicenseFilePath is read.
        ''' </summary>
        Public Sub SetOfflineLicenseFilePath(Value As String)
            My.Settings.OfflineLicenseFilePath = Value
            My.Settings.Save()
            Me._EncryptedOfflineLicenseFilePath = Value
        End Sub

        ''' <summary>
        ''' Changes only the success flag. The data block, and so ExpirationDate, keeps whatever it
        ''' held before.
        ''' </summary>
        Public Sub SetCommercialActivationRslt(Valid As Boolean)
            Me._CommercialActivationRslt.success = Valid
        End Sub
        ''' <summary>
        ''' Builds an offline license from the current email, plugin ID, machine identifier and
        ''' product key, with the given end date. It then saves whatever the license field holds
        ''' after EncryptToString, so those identity values should already be set.
        ''' </summary>
        Public Sub UpdateTemporaryOfflineLicense(EndDate As Date)
            Dim offlineLicense As New SelteRenOfflineLicense(Me.ActivationEmail, Me.PluginID, Me.ComputerUniqueID, EndDate, Me.ProductKey)
            offlineLicense.EncryptToString(Me._EncryptedLicenseForTemporaryOfflineMode)
            My.Settings.EncryptedOfflineLicense = Me._EncryptedLicenseForTemporaryOfflineMode
            My.Settings.Save()
        End Sub
        ''' <summary>
        ''' The order of these values matters: ProductLoadEnabled treats only values above Ended as
        ''' a usable trial, and all failure codes sit below Unset.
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
        ''' Pre-commercial stages are negative, Unset is 0 and Commercial is 1. ToString and
        ''' ProductLoadEnabled both compare against Unset, so renumbering changes both results.
        ''' </summary>
        Public Enum PluginCommercialStatus
            LicenseSystemMaintenance = -3
            Beta = -2
            ReleaseCandidate = -1
            Unset = 0
            Commercial = 1
        End Enum
        ''' <summary>
        ''' Serializable holder for a commercial activation result: a success flag, a data block,
        ''' two query strings that default to empty, and a flag for offline activation.
        ''' </summary>
        <Serializable>
        Public Class CommercialLicenseStatus
            Private _success As Boolean
            ''' <summary>
            ''' Created with the object so that the ExpirationDate setter has a block to write into;
            ''' assigning Nothing to data makes ExpirationDate throw in both directions.
            ''' </summary>
            Private _data As CommercialLicenseStatusData = New CommercialLicenseStatusData()
            Private _QueryURL As String = ""
            Private _QueryRslt As String = ""
            Private _IsOfflineActivation As Boolean = False
            Public Property success As Boolean
                Get
                    Return Me._success
                End Get
                Set(value As Boolean)
                    Me._success = value
                End Set
            End Property
            Public Property data As CommercialLicenseStatusData
                Get
                    Return Me._data
                End Get
                Set(value As CommercialLicenseStatusData)
                    Me._data = value
                End Set
            End Property
            Public Property QueryURL As String
                Get
                    Return Me._QueryURL
                End Get
                Set(value As String)
                    Me._QueryURL = value
                End Set
            End Property
            Public Property QueryRslt As String
                Get
                    Return Me._QueryRslt
                End Get
                Set(value As String)
                    Me._QueryRslt = value
                End Set
            End Property
            Public Property IsOfflineActivation As Boolean
                Get
                    Return Me._IsOfflineActivation
                End Get
                Set(value As Boolean)
                    Me._IsOfflineActivation = value
                End Set
            End Property
            ''' <summary>
            ''' The date is kept as text in the data block. The setter uses Date.ToString and the
            ''' getter uses Date.Parse, both with the current culture, so a value written under one
            ''' culture may not read back under another.
            ''' </summary>
            Public Property ExpirationDate As Date
                Get
                    Return Date.Parse(Me._data.Expire_date)
                End Get
                Set(value As Date)
                    Me._data.Expire_date = value.ToString
                End Set
            End Property
            Overrides Function ToString() As String
                ' IIf returns Object, which is converted to the string "Enabled" or "Disabled"
                ' here.
                Dim rslt As String = IIf(success, "Enabled", "Disabled")
                ' Message is added after " - " and Error after " # ", each only when non-empty.
                ' For example, success False with Message "expired" and no Error gives "Disabled -
                ' expired".
                If Me.data IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.data.Message) Then
                    rslt &= " - " & Me.data.Message
                End If
                If Me.data IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.data.Error) Then
                    rslt &= " # " & Me.data.Error
                End If
                Return rslt
            End Function
            ''' <summary>
            ''' Plain settable properties with no validation; Expire_date stays as text and is only
            ''' turned into a date by the parent's ExpirationDate.
            ''' </summary>
            <Serializable>
            Public Class CommercialLicenseStatusData
                Private _Activated As Boolean
                Private _Remaining As Integer
                Private _Activation_limit As Integer
                Private _Instance As String
                Private _Product_id As String
                Private _Product As String
                Private _Message As String
                ''' <summary>
                ''' Nothing here fills this array, so it stays Nothing unless it is assigned, and
                ''' callers must check it before looping.
                ''' </summary>
                Private _Activations As CommercialLicenseStatusData.CommercialLicenseStatusActivation()
                Private _Timestamp As Integer
                '' handle error
                Private _Error As String
                Private _Code As Integer
                Private _Expire_date As String
                Private _Status As String
                Public Property Activated As Boolean
                    Get
                        Return Me._Activated
                    End Get
                    Set(value As Boolean)
                        Me._Activated = value
                    End Set
                End Property
                Public Property Remaining As Integer
                    Get
                        Return Me._Remaining
                    End Get
                    Set(value As Integer)
                        Me._Remaining = value
                    End Set
                End Property
                Public Property Activation_limit As Integer
                    Get
                        Return Me._Activation_limit
                    End Get
                    Set(value As Integer)
                        Me._Activation_limit = value
                    End Set
                End Property
                Public Property Instance As String
                    Get
                        Return Me._Instance
                    End Get
                    Set(value As String)
                        Me._Instance = value
                    End Set
                End Property
                Public Property Product_id As String
                    Get
                        Return Me._Product_id
                    End Get
                    Set(value As String)
                        Me._Product_id = value
                    End Set
                End Property
                Public Property Product As String
                    Get
                        Return Me._Product
                    End Get
                    Set(value As String)
                        Me._Product = value
                    End Set
                End Property
                Public Property Message As String
                    Get
                        Return Me._Message
                    End Get
                    Set(value As String)
                        Me._Message = value
                    End Set
                End Property
                Public Property Activations As CommercialLicenseStatusData.CommercialLicenseStatusActivation()
                    Get
                        Return Me._Activations
                    End Get
                    Set(value As CommercialLicenseStatusData.CommercialLicenseStatusActivation())
                        Me._Activations = value
                    End Set
                End Property
                Public Property Timestamp As Integer
                    Get
                        Return Me._Timestamp
                    End Get
                    Set(value As Integer)
                        Me._Timestamp = value
                    End Set
                End Property
                ''' <summary>
                ''' The name is in brackets because Error is a Visual Basic keyword; callers use it
                ''' as data.Error.
                ''' </summary>
                Public Property [Error] As String
                    Get
                        Return Me._Error
                    End Get
                    Set(value As String)
                        Me._Error = value
                    End Set
                End Property
                Public Property Code As Integer
                    Get
                        Return Me._Code
                    End Get
                    Set(value As Integer)
                        Me._Code = value
                    End Set
                End Property
                Public Property Expire_date As String
                    Get
                        Return Me._Expire_date
                    End Get
                    Set(value As String)
                        Me._Expire_date = value
                    End Set
                End Property
                Public Property Status As String
                    Get
                        Return Me._Status
                    End Get
                    Set(value As String)
                        Me._Status = value
                    End Set
                End Property
                ''' <summary>
                ''' One activation entry with four text properties; activation_time is stored as
                ''' text and not parsed anywhere in this class.
                ''' </summary>
                <Serializable>
                Public Class CommercialLicenseStatusActivation
                    Private _instance As String
                    Private _status As String
                    Private _platform As String
                    Private _activation_time As String
                    Public Property instance As String
                        Get
                            Return Me._instance
                        End Get
                        Set(value As String)
                            Me._instance = value
                        End Set
                    End Property
                    Public Property status As String
                        Get
                            Return Me._status
                        End Get
                        Set(value As String)
                            Me._status = value
                        End Set
                    End Property
                    Public Property platform As String
                        Get
                            Return Me._platform
                        End Get
                        Set(value As String)
                            Me._platform = value
                        End Set
                    End Property
                    Public Property activation_time As String
                        Get
                            Return Me._activation_time
                        End Get
                        Set(value As String)
                            Me._activation_time = value
                        End Set
                    End Property
                End Class
            End Class
        End Class
    End Class
End Namespace
