<Assembly: System.Runtime.InteropServices.Guid("15906650-c2a5-4b67-8966-d1ef659d7769")>

''' <summary>
''' The Attribute Analysis plug-in, the class that Rhino creates and loads under its licence check.
''' </summary>
Public Class AttributeAnalysisPlugIn
    Inherits Selteren_PluginAbstractClass

    ''' <summary>
    ''' Both overridden values are read from and written to the application's settings, and each set
    ''' saves the settings at once, so a new value outlives the process without a later Save call.
    ''' </summary>
    Public Overrides Property EncryptedOfflineLicense As String
        Get
            Return My.Settings.EncryptedOfflineLicense
        End Get
        Set(value As String)
            My.Settings.EncryptedOfflineLicense = value
            My.Settings.Save()
        End Set
    End Property

    Public Overrides Property LastUpdateCheck As Date
        Get
            Return My.Settings.LastUpdateCheck
        End Get
        Set(value As Date)
            My.Settings.LastUpdateCheck = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' These are read-only auto-properties, so their values are fixed when the plug-in is created.
    ''' </summary>
    Public Overrides ReadOnly Property ProductCommercialName As String = "Attribute Analysis"

    Public Overrides ReadOnly Property ChangelogFileName As String = "AttributeAnalysisChangelog.txt"

End Class
