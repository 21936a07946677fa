Public Class User
    Public ReadOnly Property UserID As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Username As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Sub Process2FAResponse(poMessage As Messages.Msg2FactorAuthentication)
        Throw New NotImplementedException()
    End Sub
    Public Function IsInRole(psRole As String) As Boolean
        Throw New NotImplementedException()
    End Function
    Public ReadOnly Property Exchanges As UserExchangeList
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

Public Class UserExchangeList
    Public Default ReadOnly Property Item(psExchangeID As String) As UserExchange
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

Public Class UserExchange
    Public ReadOnly Property MarketDataType As MarketDataType
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
