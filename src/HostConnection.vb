Public Class HostConnection
    Public Event Connected(poCon As HostConnection)
    Public Event Disconnected(poCon As HostConnection, psReason As String)
    Public Event LoginResponse(poCon As HostConnection, poMessage As Messages.MsgLoginResponse2)
    Public Event Message(poCon As HostConnection, poMessage As Messages.Message)
    Public Sub New(poHost As Host, penMode As DriverMode, poConfig As Connections.ConnectionSvrConfiguration, psSpecificServer As String)
        Throw New NotImplementedException()
    End Sub
    Public Sub Start()
        Throw New NotImplementedException()
    End Sub
    Public Sub [Stop]()
        Throw New NotImplementedException()
    End Sub
    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub
    Public ReadOnly Property Description As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Mode As DriverMode
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property IsConnected As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function SendMessage(poMessage As Messages.Message) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub FailAndRetry()
        Throw New NotImplementedException()
    End Sub
    Public Function RemoteTime() As Date
        Throw New NotImplementedException()
    End Function
    Public Function RemoteTime(pdTime As Date) As Date
        Throw New NotImplementedException()
    End Function
End Class
