' The standalone licence status for a product key and an e-mail: its summary, its load decision,
' and a temporary offline licence written and read back. The product is a new one every run, so
' the offline licence licenses nothing.
Imports AttributeAnalysis.SelteRen

Module StandaloneLicense
    Sub Main(args As String())
        Dim Status As New AttributeAnalysis_Standalone.SelteRen.SelterenLicenseStatus(args(0), Guid.NewGuid(), args(1), "Attribute Analysis", "")
        Console.WriteLine(Status.ToString())
        Console.WriteLine("Load enabled: {0}", Status.ProductLoadEnabled)
        Status.UpdateTemporaryOfflineLicense(Date.Today)
        Console.WriteLine("Temporary offline licence: {0}", New SelteRenOfflineLicense(Status.EncryptedLicenseForTemporaryOfflineMode))
    End Sub
End Module
