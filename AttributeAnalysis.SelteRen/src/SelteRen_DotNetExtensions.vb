Imports Newtonsoft.Json

Public Module SelteRen_DotNetExtensions

    Public Function Serialize(Of T)(Value As T) As String
        Return JsonConvert.SerializeObject(Value)
    End Function

    ''' <summary>
    ''' Nothing, with the reason in ErrorMessage, for a text that doesn't read as a T.
    ''' </summary>
    Public Function Deserialize(Of T)(Text As String, ByRef ErrorMessage As String) As T
        Try
            Return JsonConvert.DeserializeObject(Of T)(Text)
        Catch ex As Exception
            ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

End Module
