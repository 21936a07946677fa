' Part of the stand-in server: a small JSON web service on 127.0.0.1 (HttpListener). Each GET is
' answered with the object that the service's Answer function returns, as JSON.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public MustInherit Class HttpService

    Private ReadOnly moListener As New HttpListener

    Protected Sub New(ByVal piPort As Integer)
        moListener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", piPort))
        moListener.Start()
        Dim loThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        loThread.Start()
    End Sub

    ''' <summary>
    ''' The answer to psPath, or Nothing for a path the service does not know (404). An exception
    ''' (a missing or unreadable parameter) is answered with 400 and its text.
    ''' </summary>
    Protected MustOverride Function Answer(ByVal psPath As String, ByVal poQuery As Specialized.NameValueCollection) As Object

    ''' <summary> The parameter psName of the query; throws when it is missing. </summary>
    Protected Shared Function Parameter(ByVal poQuery As Specialized.NameValueCollection, ByVal psName As String) As String
        Dim lsValue As String = poQuery(psName)
        If String.IsNullOrEmpty(lsValue) Then Throw New ArgumentException("Missing parameter " & psName)
        Return lsValue
    End Function

    Private Sub Listen()
        Do
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Reply, moListener.GetContext())
        Loop
    End Sub

    Private Sub Reply(ByVal poState As Object)
        Dim loContext As HttpListenerContext = DirectCast(poState, HttpListenerContext)
        Dim liStatus As Integer = 200
        Dim lsBody As String
        Try
            Dim loAnswer As Object = Answer(loContext.Request.Url.AbsolutePath, loContext.Request.QueryString)
            If loAnswer Is Nothing Then
                liStatus = 404
                lsBody = "Unknown path " & loContext.Request.Url.AbsolutePath
            Else
                lsBody = JsonConvert.SerializeObject(loAnswer)
            End If
        Catch ex As Exception
            liStatus = 400
            lsBody = ex.Message
        End Try
        Console.WriteLine("{0} {1} -> {2}", loContext.Request.HttpMethod, loContext.Request.Url.PathAndQuery, liStatus)

        Dim laBody As Byte() = Encoding.UTF8.GetBytes(lsBody)
        loContext.Response.StatusCode = liStatus
        loContext.Response.ContentType = If(liStatus = 200, "application/json", "text/plain") & "; charset=utf-8"
        loContext.Response.ContentLength64 = laBody.Length
        loContext.Response.OutputStream.Write(laBody, 0, laBody.Length)
        loContext.Response.Close()
    End Sub

End Class
