Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' One connection of a Host to the platform. Start connects over TCP to a server of the
''' configuration and logs in with the master user's credentials; after a disconnect it connects and
''' logs in again by itself after a short delay, until Stop. A heartbeat goes out every Timer
''' milliseconds; the server's answers carry its time, and the connection is dropped when more than
''' MaxPendingHeartbeats go unanswered.
''' </summary>
Friend Class HostConnection

#Region "Events"
    ''' <summary>
    ''' All four events are raised on the connection thread that Run starts. Connected fires before
    ''' the login message is sent. Disconnected is not raised once Stop has been called.
    ''' </summary>
    Public Event Connected(ByVal poCon As HostConnection)
    Public Event Disconnected(ByVal poCon As HostConnection, ByVal psReason As String)
    Public Event LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As Messages.MsgLoginResponse2)
    Public Event Message(ByVal poCon As HostConnection, ByVal poMessage As Messages.Message)
#End Region

#Region "Private"
    ''' <summary>
    ''' This pause follows a closed connection, and also a round in which no server could be
    ''' connected.
    ''' </summary>
    Private Const miReconnectDelay As Integer = 1000
    ''' <summary>
    ''' This heartbeat period is used when the server's Timer is zero or below.
    ''' </summary>
    Private Const miDefaultTimer As Integer = 5000

    Private ReadOnly moHost As Host
    Private ReadOnly menMode As DriverMode
    Private ReadOnly moConfig As Connections.ConnectionSvrConfiguration
    Private ReadOnly msSpecificServer As String

    ''' <summary>
    ''' Heartbeats are written from a timer thread while callers write from their own threads. This
    ''' lock keeps their frames from interleaving on the stream.
    ''' </summary>
    Private ReadOnly moSendLock As New Object
    Private moThread As Thread
    Private moClient As TcpClient
    Private moStream As NetworkStream
    Private moServer As Connections.ConnectionSvrConfiguration.ConnectionServer
    Private moHeartbeat As Timer
    ''' <summary>
    ''' Counts heartbeats sent since the last heartbeat answer. It is reset to zero by each answer
    ''' and by each new connection.
    ''' </summary>
    Private miPendingHeartbeats As Integer
    Private mbStopping As Boolean = False
    Private mbConnected As Boolean = False
    ''' <summary>
    ''' The first reason set wins, because CloseSocket and ReadUntilClosed only write it while it is
    ''' Nothing. It is cleared at each successful connect.
    ''' </summary>
    Private msDisconnectReason As String
    ''' <summary> Server time less local time, from the last heartbeat answer. </summary>
    Private mtsRemoteOffset As TimeSpan = TimeSpan.Zero
#End Region

    Public Sub New(ByVal poHost As Host, ByVal penMode As DriverMode, ByVal poConfig As Connections.ConnectionSvrConfiguration, ByVal psSpecificServer As String)
        moHost = poHost
        menMode = penMode
        moConfig = poConfig
        msSpecificServer = psSpecificServer
    End Sub

#Region "Properties"
    Public ReadOnly Property Mode As DriverMode
        Get
            Return menMode
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mbConnected
        End Get
    End Property

    ''' <summary> The server this connection is connected to, or "" when it is not. </summary>
    Public ReadOnly Property Description As String
        Get
            Dim loServer = moServer
            If Not mbConnected OrElse loServer Is Nothing Then Return ""
            Return loServer.HostAddress
        End Get
    End Property

    Public Function RemoteTime() As Date
        ' With an offset of +2 seconds, a local time of 10:00:00 gives 10:00:02.
        Return HighResolutionDateTime.Now + mtsRemoteOffset
    End Function

    ''' <summary> A local time as the server's clock shows it. </summary>
    Public Function RemoteTime(ByVal pdTime As Date) As Date
        Return pdTime + mtsRemoteOffset
    End Function
#End Region

#Region "Start and stop"
    Public Sub Start()
        mbStopping = False
        ' It is a background thread, so it does not keep the process alive.
        moThread = New Thread(AddressOf Run) With {.Name = "HostConnection-" & menMode.ToString, .IsBackground = True}
        moThread.Start()
    End Sub

    Public Sub [Stop]()
        mbStopping = True
        ' Closing the socket unblocks the reading thread, so Run can see mbStopping and end. The
        ' Join is skipped when Stop runs on the connection thread itself, such as from an event
        ' handler, because it would wait on its own thread.
        CloseSocket("Stopped")
        If moThread IsNot Nothing AndAlso moThread IsNot Thread.CurrentThread Then moThread.Join(5000)
    End Sub

    Public Sub Dispose()
        [Stop]()
    End Sub

    ''' <summary> Drops the socket; the connection then connects and logs in again. </summary>
    Public Sub FailAndRetry()
        ' mbStopping stays False, so Run raises Disconnected, sleeps, then connects and logs in
        ' again.
        CloseSocket("FailAndRetry")
    End Sub
#End Region

#Region "Sending"
    ''' <summary> False when not connected or when the write fails. </summary>
    Public Function SendMessage(ByVal poMessage As Messages.Message) As Boolean
        ' The field is read once, so the check and the write use the same stream.
        Dim loStream As NetworkStream = moStream
        If Not mbConnected OrElse loStream Is Nothing Then Return False
        Try
            SyncLock moSendLock
                Messages.MessageFrame.WriteMessage(loStream, poMessage)
            End SyncLock
            Return True
        Catch ex As Exception
            Trace.WriteLine("HostConnection::SendMessage " & poMessage.MessageType.ToString & " Error: " & ex.Message, "Error")
            Return False
        End Try
    End Function

    Private Sub OnHeartbeat(ByVal poState As Object)
        If Not mbConnected Then Return
        ' A value of zero or below turns the check off. With 3, ticks one to four raise the count
        ' to 4. On the fifth tick 4 > 3, so the socket closes.
        Dim liMax As Integer = moServer.MaxPendingHeartbeats
        If liMax > 0 AndAlso miPendingHeartbeats > liMax Then
            CloseSocket(String.Format("{0} heartbeats unanswered", miPendingHeartbeats))
            Return
        End If
        ' The count rises before sending, so a failed send also counts as unanswered.
        Interlocked.Increment(miPendingHeartbeats)
        SendMessage(New Messages.MsgHeartbeat)
    End Sub
#End Region

#Region "Connection thread"
    Private Sub Run()
        Do Until mbStopping
            If Connect() Then
                ReadUntilClosed()
                ' The reason comes from CloseSocket or from the read exception, whichever set it
                ' first.
                Dim lsReason As String = If(msDisconnectReason, "Connection closed")
                If Not mbStopping Then RaiseEvent Disconnected(Me, lsReason)
            End If
            If Not mbStopping Then Thread.Sleep(miReconnectDelay)
        Loop
    End Sub

    ''' <summary> Connects to the specific server when one is named, else to the first that answers, and logs in. </summary>
    Private Function Connect() As Boolean
        For Each loServer As Connections.ConnectionSvrConfiguration.ConnectionServer In moConfig
            ' A named server is matched without regard to case, and the others are skipped. If no
            ' server connects, this returns False and Run tries again after the delay.
            If msSpecificServer <> "" AndAlso Not String.Equals(loServer.HostAddress, msSpecificServer, StringComparison.OrdinalIgnoreCase) Then Continue For
            If mbStopping Then Return False
            Try
                ' HostAddress must be "host:port". Without a port, laParts(1) throws, the Catch
                ' logs it, and the next server is tried.
                Dim laParts() As String = loServer.HostAddress.Split(":"c)
                Dim loClient As New TcpClient With {.NoDelay = True}
                loClient.Connect(laParts(0), Integer.Parse(laParts(1)))
                moClient = loClient
                ' A Stop that ran while Connect was blocking found moClient still Nothing, so the
                ' new client is closed here instead.
                If mbStopping Then
                    CloseSocket("Stopped")
                    Return False
                End If
                moStream = loClient.GetStream()
                moServer = loServer
                msDisconnectReason = Nothing
                miPendingHeartbeats = 0
                mbConnected = True
                Trace.WriteLine("HostConnection::Connect Connected to " & loServer.HostAddress, "T4API")
                RaiseEvent Connected(Me)

                Dim liTimer As Integer = If(loServer.Timer > 0, loServer.Timer, miDefaultTimer)
                moHeartbeat = New Timer(AddressOf OnHeartbeat, Nothing, liTimer, liTimer)
                ' The login response comes back through ReadUntilClosed as the LoginResponse
                ' event.
                SendMessage(CreateLoginMessage())
                Return True
            Catch ex As Exception
                Trace.WriteLine("HostConnection::Connect [" & loServer.HostAddress & "] Error: " & ex.Message, "Error")
                ' This releases the client when the failure came after moClient was set, and
                ' records the error as the reason.
                CloseSocket(ex.Message)
            End Try
        Next
        Return False
    End Function

    Private Function CreateLoginMessage() As Messages.MsgLogin
        ' Host builds the message, and the master user's credentials are then written over it.
        Dim loMessage As Messages.MsgLogin = moHost.GenerateLoginMessage()
        Dim loUser As User = moHost.MasterUser
        loMessage.Username = loUser.Username
        loMessage.Password = loUser.Password
        loMessage.NewPassword = loUser.NewPassword
        Return loMessage
    End Function

    Private Sub ReadUntilClosed()
        Try
            Do
                Dim loMessage As Messages.Message = Messages.MessageFrame.ReadMessage(moStream)
                ' A Nothing message ends reading the same way a closed stream does.
                If loMessage Is Nothing Then Exit Do

                Select Case True
                    Case TypeOf loMessage Is Messages.MsgHeartbeat
                        ' Heartbeat answers are consumed here and never reach the Message event.
                        miPendingHeartbeats = 0
                        ' If ServerTime is 12:00:05 and the local time is 12:00:03, the offset is
                        ' +2 seconds. Transit time is not taken out.
                        mtsRemoteOffset = DirectCast(loMessage, Messages.MsgHeartbeat).ServerTime - HighResolutionDateTime.Now
                    Case TypeOf loMessage Is Messages.MsgLoginResponse2
                        RaiseEvent LoginResponse(Me, DirectCast(loMessage, Messages.MsgLoginResponse2))
                    Case Else
                        RaiseEvent Message(Me, loMessage)
                End Select
            Loop
        Catch ex As Exception
            ' An earlier reason such as "Stopped" or the heartbeat count wins over the read error
            ' that closing the socket causes.
            If msDisconnectReason Is Nothing AndAlso Not mbStopping Then msDisconnectReason = ex.Message
        End Try
        CloseSocket("Connection closed by the server")
    End Sub

    Private Sub CloseSocket(ByVal psReason As String)
        If msDisconnectReason Is Nothing Then msDisconnectReason = psReason
        mbConnected = False
        ' Interlocked.Exchange lets only one of several concurrent callers dispose the timer and
        ' close the client.
        Dim loTimer As Timer = Interlocked.Exchange(moHeartbeat, Nothing)
        If loTimer IsNot Nothing Then loTimer.Dispose()
        Dim loClient As TcpClient = Interlocked.Exchange(moClient, Nothing)
        If loClient Is Nothing Then Return
        ' Shutdown wakes the reading thread, which a Close alone may leave blocked.
        Try
            loClient.Client.Shutdown(SocketShutdown.Both)
        Catch ex As SocketException
        End Try
        loClient.Close()
    End Sub
#End Region

End Class
