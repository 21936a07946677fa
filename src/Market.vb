Public Class Market
    Public Event MarketCheckSubscription(e As MarketCheckSubscriptionEventArgs)
    Public Event MarketDepthUpdate(e As MarketDepthUpdateEventArgs)
    Public Event MarketSettlement(e As MarketSettlementEventArgs)
    Public ReadOnly Property MarketID As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property ExchangeID As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Exchange As Exchange
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Contract As Contract
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property ExpiryDate As Integer
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property ContractType As ContractType
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Currency As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property IMarketConversion As Price.IMarketConversion
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property TradePrice As Price?
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Function GetBidPrice(pdecWideMarket As Decimal) As Price?
        Throw New NotImplementedException()
    End Function
    Public Function GetOfferPrice(pdecWideMarket As Decimal) As Price?
        Throw New NotImplementedException()
    End Function
    Public Sub DepthSubscribe(penBuffer As DepthBuffer, penLevels As DepthLevels)
        Throw New NotImplementedException()
    End Sub
    Public Sub DepthUnsubscribe()
        Throw New NotImplementedException()
    End Sub
    Public Class LegItem
        Public ReadOnly Property Market As Market
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Class
