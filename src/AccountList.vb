Public Class AccountList
    Public Sub New(poHost As Host, poArg2 As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub Dispose()
        Throw New NotImplementedException()
    End Sub
    Public Sub InitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
    Public Sub DeInitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
    Public Sub Message(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
End Class
