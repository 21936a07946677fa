Public Class PerformanceMonitor
    Public Sub New(poHost As Host)
        Throw New NotImplementedException()
    End Sub
    Public Sub InitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
    Public Sub DeInitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessTrace(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
End Class
