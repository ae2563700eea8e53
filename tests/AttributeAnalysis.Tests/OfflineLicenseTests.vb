Imports AttributeAnalysis.SelteRen
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class OfflineLicenseTests

    ''' <summary>
    ''' Compares the five values field by field rather than the objects, because a decrypted licence
    ''' is always a new instance.
    ''' </summary>
    Private Shared Sub AssertSameLicense(Expected As SelteRenOfflineLicense, Actual As SelteRenOfflineLicense)
        Assert.Equal(Expected.ActivationEmail, Actual.ActivationEmail)
        Assert.Equal(Expected.ProductID, Actual.ProductID)
        Assert.Equal(Expected.ComputerID, Actual.ComputerID)
        Assert.Equal(Expected.EndDate, Actual.EndDate)
        Assert.Equal(Expected.ProductKey, Actual.ProductKey)
    End Sub

    <Fact>
    Public Sub EncryptedToStringAndFileReadsBack()
        ' A fixed end date keeps the EndDate comparison exact after the round trip.
        Dim OfflineLicense As New SelteRenOfflineLicense("user@example.com", Guid.NewGuid(), "Computer-1", New Date(2027, 3, 1), "KEY-1")
        Dim Encrypted As String = ""
        Assert.True(OfflineLicense.EncryptToString(Encrypted))
        ' Checks that the product key does not appear as plain text in the encrypted output.
        Assert.DoesNotContain("KEY-1", Encrypted)
        ' The String constructor decrypts, so this is the full string round trip.
        AssertSameLicense(OfflineLicense, New SelteRenOfflineLicense(Encrypted))

        ' GetTempFileName creates an empty file, which EncryptToFile then writes over.
        Dim FilePath As String = IO.Path.GetTempFileName()
        Assert.True(OfflineLicense.EncryptToFile(FilePath))
        AssertSameLicense(OfflineLicense, SelteRenOfflineLicense.DecryptFromFile(FilePath))
        IO.File.Delete(FilePath)
    End Sub

    <Fact>
    Public Sub UnreadableLicenceHasNoValues()
        ' Three unreadable inputs: empty, not Base64 at all, and well-formed Base64 of sixteen
        ' zero bytes that must still fail to decrypt.
        For Each Encrypted As String In {"", "not Base64!", Convert.ToBase64String(New Byte(15) {})}
            Dim OfflineLicense As New SelteRenOfflineLicense(Encrypted)
            Assert.Null(OfflineLicense.ComputerID)
            Assert.Null(OfflineLicense.ProductKey)
            ' An unreadable licence yields Nothing and Date.MinValue instead of throwing.
            Assert.Equal(Date.MinValue, OfflineLicense.EndDate)
        Next
        ' A random GUID under the temp folder names a file that does not exist, so DecryptFromFile
        ' returns Nothing.
        Assert.Null(SelteRenOfflineLicense.DecryptFromFile(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())))
    End Sub

End Class
