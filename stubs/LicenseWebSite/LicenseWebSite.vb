' A stand-in for the vendor's licence web site, which can't be had here. It listens on the
' loopback address given on its command line (such as http://127.0.0.1:8765/), answers every
' request with a refusal in the site's JSON and prints each request it answers. It always refuses.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Module LicenseWebSite
    ''' <summary>The code of every refusal.</summary>
    Private Const RefusedCode As Integer = 403

    Sub Main(args As String())
        Dim Listener As New HttpListener
        Listener.Prefixes.Add(args(0))
        Listener.Start()
        Console.WriteLine("Refusing every licence request on {0}", args(0))
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Query As Specialized.NameValueCollection = Context.Request.QueryString
            Dim Refusal As String = String.Format("Request '{0}' for instance '{1}' refused: this licence server accepts no licence.", Query("request"), Query("instance"))
            Dim Answer() As Byte = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {.success = False, .data = New With {.error = Refusal, .code = RefusedCode}}))
            Console.WriteLine("{0} {1}: refused", Context.Request.HttpMethod, Context.Request.Url)
            Context.Response.ContentType = "application/json"
            Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
            Context.Response.Close()
        Loop
    End Sub
End Module
