Public Class MarketData
    Public Sub New(poHost As Host)
    End Sub
    Public ReadOnly Property Host As Host
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Sub Dispose()
        ' Until the market-data side is written there is no state to set up or clear.
    End Sub
    Public Sub InitialiseConnectionData(penMode As DriverMode)
        ' Until the market-data side is written there is no state to set up or clear.
    End Sub
    Public Sub DeInitialiseConnectionData()
        ' Until the market-data side is written there is no state to set up or clear.
    End Sub
    Public Sub Message(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
    Public ReadOnly Property Exchanges As ExchangeList
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function GetMarket(psMarketID As String) As Market
        Throw New NotImplementedException()
    End Function
    Public Sub GetMarkets(psExchangeID As String, psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, poCallback As OnMarketListComplete, poTag As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub GetMarkets(psExchangeID As String, psContractID As String, piExpiryDate As Integer, penStrategyType As StrategyType, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, poTag As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub RaiseContractDetails(poContract As Contract)
        Throw New NotImplementedException()
    End Sub
    Public Function SendUDS(poUDS As CreateUDS) As Boolean
        Throw New NotImplementedException()
    End Function
End Class

Public Class ExchangeList
    Public Default ReadOnly Property Item(psExchangeID As String) As Exchange
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
