Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the trading platform after the licence check, on 127.0.0.1: the configuration web service
''' (HTTP, the address the tests' App.config names) and the trading server (TCP, with the shared
''' frames). It answers logins with LoginResponse, answers heartbeats, records what the library sends
''' and sends what the test gives.
''' </summary>
Friend Class TestPlatform
    Implements IDisposable

    ''' <summary>
    ''' Every MsgLogin is answered with this same object, so a test changes it, for example its
    ''' Roles, before calling Login.
    ''' </summary>
    Public ReadOnly LoginResponse As New Messages.MsgLoginResponse2 With {.Result = LoginResult.Success, .UserID = "U1", .UserName = "trader", .ServerVersion = "4.7.0"}
    ''' <summary>
    ''' Sent as NewVersion.MinVersion in every configuration answer; a test can raise it before
    ''' logging in.
    ''' </summary>
    Public MinVersion As String = "0.0.1"
    ''' <summary> The chart-data server that the configuration answer names (ChartDataTests serve it). </summary>
    Public Const ChartDataAddress As String = "http://127.0.0.1:18082"

    Private ReadOnly moHttp As New HttpListener
    ''' <summary>
    ''' Port 0 lets the system choose a free port; ServeHttp reads the chosen port from
    ''' LocalEndpoint and puts it in the configuration answer.
    ''' </summary>
    Private ReadOnly moTcp As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly moReceived As New List(Of Messages.Message)
    ''' <summary>
    ''' Holds only the latest accepted connection, which is replaced on each reconnect; Send and
    ''' DropConnection act on it.
    ''' </summary>
    Private moClient As TcpClient
    Private miLoginCount As Integer
    Private mbStopping As Boolean

    Public Sub New()
        moHttp.Prefixes.Add(System.Configuration.ConfigurationManager.AppSettings("Level3").TrimEnd("/"c) & "/")
        moHttp.Start()
        moTcp.Start()
        ' Background threads, so a blocked accept does not keep the test process alive.
        Call New Thread(AddressOf ServeHttp) With {.IsBackground = True}.Start()
        Call New Thread(AddressOf ServeTcp) With {.IsBackground = True}.Start()
    End Sub

    Public Function Login(Optional ByVal psUsername As String = "trader") As Host
        ' Only the constructor is called, so the login travels over the connection the Host opens
        ' itself, and the handler below is attached while the server holds back its reply.
        Dim loHost As New Host(APIServerType.Test, "Tests 1.0", Guid.NewGuid().ToString(), "FIRM", psUsername, "secret")
        Dim loResult As LoginResponseEventArgs = Nothing
        AddHandler loHost.LoginResponse, Sub(e) loResult = e
        ' Fails after 5000 ms with no answer, or on any result other than Success, disposing the
        ' Host first.
        If Not WaitUntil(Function() loResult IsNot Nothing) OrElse loResult.Result <> LoginResult.Success Then
            loHost.Dispose()
            Throw New InvalidOperationException("Login failed")
        End If
        Return loHost
    End Function

    Public ReadOnly Property LoginCount As Integer
        Get
            Return miLoginCount
        End Get
    End Property

    Public ReadOnly Property Received As List(Of Messages.Message)
        Get
            SyncLock moReceived
                ' Returns a copy taken under the lock, so a caller can enumerate it while ServeTcp
                ' keeps appending.
                Return New List(Of Messages.Message)(moReceived)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Searches every recorded message, including those that arrived before the call, and returns
    ''' the first of type T that pfMatch accepts.
    ''' </summary>
    Public Function WaitFor(Of T As Messages.Message)(Optional ByVal pfMatch As Func(Of T, Boolean) = Nothing, Optional ByVal piTimeoutMs As Integer = 5000) As T
        Dim ldEnd As Date = Date.Now.AddMilliseconds(piTimeoutMs)
        SyncLock moReceived
            Do
                Dim loFound = moReceived.OfType(Of T)().FirstOrDefault(Function(m) pfMatch Is Nothing OrElse pfMatch(m))
                If loFound IsNot Nothing Then Return loFound
                ' The remaining time is recomputed after each wake, so pulses for non-matching
                ' messages do not extend the deadline.
                Dim liLeft As Integer = CInt((ldEnd - Date.Now).TotalMilliseconds)
                If liLeft <= 0 Then Throw New TimeoutException("No " & GetType(T).Name & " received")
                ' Wait releases the lock until ServeTcp's PulseAll or the timeout, then takes it
                ' again.
                Monitor.Wait(moReceived, liLeft)
            Loop
        End SyncLock
    End Function

    Public Sub Send(ByVal poMessage As Messages.Message)
        ' Both the TCP thread (heartbeats, login replies) and the test thread write frames, and
        ' the lock keeps those frames from interleaving.
        SyncLock moTcp
            Messages.MessageFrame.WriteMessage(moClient.GetStream(), poMessage)
        End SyncLock
    End Sub

    Public Sub DropConnection()
        ' The closed stream makes ServeTcp's read fail; the exception is caught and the loop
        ' accepts the library's next connection.
        moClient.Client.Shutdown(SocketShutdown.Both)
        moClient.Close()
    End Sub

    ''' <summary>
    ''' Polls every 20 ms and returns False on timeout instead of throwing.
    ''' </summary>
    Public Shared Function WaitUntil(ByVal pfCondition As Func(Of Boolean), Optional ByVal piTimeoutMs As Integer = 5000) As Boolean
        Dim ldEnd As Date = Date.Now.AddMilliseconds(piTimeoutMs)
        Do Until pfCondition()
            If Date.Now > ldEnd Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Sub ServeHttp()
        Do Until mbStopping
            Try
                ' Every request, whatever its path, gets the same configuration answer.
                Dim loContext As HttpListenerContext = moHttp.GetContext()
                Dim loAnswer As New GetServersResponse With {
                    .Message = "", .UTCDate = Date.UtcNow,
                    .NewVersion = New GetServersResponse.NewVersionInfo With {.Version = "4.7.0", .MinVersion = MinVersion, .UpgradeURL = "/upgrade"},
                    .Connections = New List(Of GetServersResponse.ServerConnection) From {New GetServersResponse.ServerConnection With {
                        .HostAddress = "127.0.0.1:" & CType(moTcp.LocalEndpoint, IPEndPoint).Port, .Type = "Main", .Timer = 1000, .MaxPendingHeartbeats = 3, .InternetProvider = "Level3"}},
                    .ChartDataConnections = New List(Of GetServersResponse.ServerConnection) From {New GetServersResponse.ServerConnection With {.HostAddress = ChartDataAddress}}}
                Dim laBody As Byte() = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(loAnswer))
                loContext.Response.OutputStream.Write(laBody, 0, laBody.Length)
                loContext.Response.Close()
            Catch ex As Exception
                If Not mbStopping Then Trace.WriteLine("TestPlatform::ServeHttp " & ex.Message)
            End Try
        Loop
    End Sub

    Private Sub ServeTcp()
        Do Until mbStopping
            Try
                ' Serves one connection at a time; the next accept happens only after this one
                ' ends.
                moClient = moTcp.AcceptTcpClient()
                Dim loStream As NetworkStream = moClient.GetStream()
                Do
                    Dim loMessage As Messages.Message = Messages.MessageFrame.ReadMessage(loStream)
                    ' Nothing means the stream ended, so control returns to accept a new
                    ' connection.
                    If loMessage Is Nothing Then Exit Do
                    ' Heartbeats are answered but never recorded, so Received and WaitFor do not
                    ' see them.
                    If TypeOf loMessage Is Messages.MsgHeartbeat Then
                        Send(New Messages.MsgHeartbeat With {.ServerTime = Date.Now})
                        Continue Do
                    End If
                    ' Recorded and pulsed before any reply, so a waiting WaitFor sees the login as
                    ' soon as it arrives.
                    SyncLock moReceived
                        moReceived.Add(loMessage)
                        Monitor.PulseAll(moReceived)
                    End SyncLock
                    If TypeOf loMessage Is Messages.MsgLogin Then
                        ' Interlocked because LoginCount is read from the test thread.
                        Interlocked.Increment(miLoginCount)
                        ' Held back a little, so that the test can attach its handlers to the new Host first.
                        Thread.Sleep(300)
                        Send(LoginResponse)
                    End If
                Loop
            Catch ex As Exception
                If Not mbStopping Then Trace.WriteLine("TestPlatform::ServeTcp " & ex.Message)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set before the closes, so the exceptions those closes raise in the serving threads are
        ' not traced.
        mbStopping = True
        moHttp.Close()
        moTcp.Stop()
        If moClient IsNot Nothing Then moClient.Close()
    End Sub
End Class
