' Exposes one fill from an order update as a read-only object. Every trade value comes from the
' wrapped MsgOrderUpdateD.Trade record. The caller supplies the owning Order, the Index and the
' Market, which are used to build TradeID and the display text.
Imports M = T4.Messages
Public Class Trade
    Private ReadOnly moTrade As M.MsgOrderUpdateD.Trade
    Public ReadOnly Order As Order
    Public ReadOnly Index As Integer
    Public ReadOnly Market As Market

    ''' <summary>
    ''' Joins the order's UniqueID with the index, so UniqueID X and index 2 give X_2_T. Trades of
    ''' the same order differ only by index.
    ''' </summary>
    Public ReadOnly Property TradeID As String
        Get
            Return String.Format("{0}_{1}_T", Order.UniqueID, Index)
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moTrade.Volume
        End Get
    End Property

    Public ReadOnly Property Price As Decimal
        Get
            Return moTrade.Price
        End Get
    End Property

    Public ReadOnly Property ResidualVolume As Integer
        Get
            Return moTrade.ResidualVolume
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            Return moTrade.Time
        End Get
    End Property

    Public ReadOnly Property ExchangeTradeID As String
        Get
            Return moTrade.ExchangeTradeID
        End Get
    End Property

    Public ReadOnly Property ExchangeTime As Date
        Get
            Return moTrade.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property ContraTrader As String
        Get
            Return moTrade.ContraTrader
        End Get
    End Property

    Public ReadOnly Property ContraBroker As String
        Get
            Return moTrade.ContraBroker
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return moTrade.TradeDate
        End Get
    End Property

    Public ReadOnly Property SequenceOrder As Integer
        Get
            Return moTrade.SequenceOrder
        End Get
    End Property

    Friend Sub New(ByVal poOrder As Order, ByVal piIndex As Integer, ByVal poMarket As Market, ByVal poTrade As M.MsgOrderUpdateD.Trade)
        Me.Order = poOrder
        Me.Index = piIndex
        Me.Market = poMarket
        Me.moTrade = poTrade
    End Sub

    ''' <summary>
    ''' Shows the volume and the price formatted by the market's conversion, as volume@price.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}@{1}", Volume, T4.Price.ToDisplay(Market.IMarketConversion, New T4.Price(Price)))
    End Function
End Class
