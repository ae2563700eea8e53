Imports MySqlConnector

''' <summary>
''' A connection to the licence database, a MariaDB or MySQL server. The environment variable
''' SELTEREN_LICENSE_SERVER, when set, takes the place of the host that the code names.
''' </summary>
Public Class SelteRen_SqlConnexion
    Private ReadOnly _ConnectionString As String

    Public Sub New(Database As String, Server As String, User As String, Password As String)
        Dim ServerSetting As String = Environment.GetEnvironmentVariable("SELTEREN_LICENSE_SERVER")
        Dim Builder As New MySqlConnectionStringBuilder With {
            .Server = If(String.IsNullOrEmpty(ServerSetting), Server, ServerSetting),
            .Database = Database,
            .UserID = User,
            .Password = Password
        }
        _ConnectionString = Builder.ConnectionString
    End Sub

    ''' <summary>
    ''' Runs Sql, whose values are the parameters @p0, @p1... given in Values, and returns the rows
    ''' it reads.
    ''' </summary>
    Public Function Query(Sql As String, ParamArray Values() As Object) As DataTable
        Using Connection As New MySqlConnection(_ConnectionString), Command As New MySqlCommand(Sql, Connection)
            For i As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Connection.Open()
            Dim Rows As New DataTable
            Using Reader As MySqlDataReader = Command.ExecuteReader()
                Rows.Load(Reader)
            End Using
            Return Rows
        End Using
    End Function

End Class
