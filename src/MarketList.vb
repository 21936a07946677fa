Public Delegate Sub OnMarketListComplete()

Public Class MarketList
    Public Sub New(poData As MarketData, psExchangeID As String, psContractID As String, pbIncludeExpired As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public ReadOnly Property Complete As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Sub ProcessFilterMarket(poMarket As Market, pbNew As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessFilterResult(poMarkets As List(Of Market))
        Throw New NotImplementedException()
    End Sub
    Public Sub GetMarkets(poCallback As OnMarketListComplete, poTag As Object)
        Throw New NotImplementedException()
    End Sub
    Public Sub DeInitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
End Class
