Public Class Exchange
    Public ReadOnly Property ExchangeID As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property UDS As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
