' Part of the stand-in server: the login server on 127.0.0.1, speaking the frames of
' T4.Messages.MessageFrame. It answers each heartbeat with its own time. For the application
' licence it is a licence server that always refuses: every login is answered with
' LoginResult.InvalidAppLicense. No key, setting or start passes it.
Imports System.Net
Imports System.Net.Sockets
Imports T4.Messages

Public Class LoginServer

    Private ReadOnly moListener As TcpListener
    Private ReadOnly msServerVersion As String

    Public Sub New(ByVal piPort As Integer, ByVal psServerVersion As String)
        msServerVersion = psServerVersion
        moListener = New TcpListener(IPAddress.Loopback, piPort)
        moListener.Start()
        Dim loThread As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        loThread.Start()
    End Sub

    Private Sub Listen()
        Do
            Dim loThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
            loThread.Start(moListener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Serve(ByVal poState As Object)
        Using loClient As TcpClient = DirectCast(poState, TcpClient)
            Try
                Dim loStream As NetworkStream = loClient.GetStream()
                Do
                    Dim loMessage As Message = MessageFrame.ReadMessage(loStream)
                    If loMessage Is Nothing Then Exit Do
                    If TypeOf loMessage Is MsgHeartbeat Then
                        MessageFrame.WriteMessage(loStream, New MsgHeartbeat With {.ServerTime = Date.Now})
                    ElseIf TypeOf loMessage Is MsgLogin Then
                        Dim loLogin As MsgLogin = DirectCast(loMessage, MsgLogin)
                        Console.WriteLine("Login for firm {0}, application {1}: application licence {2} refused", loLogin.Firm, loLogin.AppName, loLogin.AppLicense)
                        MessageFrame.WriteMessage(loStream, New MsgLoginResponse2 With {
                            .Result = T4.LoginResult.InvalidAppLicense, .ServerVersion = msServerVersion,
                            .Text = "The application licence was refused: this server accepts no application licence."})
                    End If
                Loop
            Catch ex As Exception
                Console.WriteLine("Login server: connection ended: " & ex.Message)
            End Try
        End Using
    End Sub

End Class
