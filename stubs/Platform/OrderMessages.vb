' Stand-in for the maker's messages library: order submission, revision and pull requests, the
' platform's order updates, fills and history, order performance and margin inquiry answers.
Namespace T4.Messages

    ''' <summary>
    ''' Plain data classes for order submission, revision and pull requests, the platform's order
    ''' updates and history, order timings and margin answers, with no logic beyond the Count
    ''' properties and the Orders indexer. Each concrete Message subclass here fixes its MessageType
    ''' in its constructor. MessageFrame leaves that property out of the JSON but writes "$type", so
    ''' a received message gets its MessageType from the constructor of the class that "$type"
    ''' names. The same "$type" lets the MsgOrderUpdateBaseD items in MsgOrderUpdateMultiD.List come
    ''' back as their own subclasses. MsgOrderMarginInquiryResponse is tagged AccountMarginResponse.
    ''' </summary>
    Public Class MsgOrderSubmission2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.OrderSubmission)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property ExchangeID As String
        Public Property Time As Date
        Public Property AppType As ApplicationType
        Public Property OrderLink As OrderLink
        Public Property OrdersLinked As String
        Public Property HasDecimalPrices As Boolean
        Public Property PrimaryUser As PrimaryUserType
        Public Property MarginInquiry As Boolean
        Public Property MarginInquiryRequestID As String
        Public Property Orders As New List(Of Order)

        Public ReadOnly Property Count As Integer
            Get
                Return Orders.Count
            End Get
        End Property

        Public Class Order
            Public Property UniqueID As String
            Public Property UserID As String
            Public Property Username As String
            ''' <summary> The API's BuySell, PriceType and TimeType as numbers. </summary>
            Public Property BuySell As Integer
            Public Property PriceType As Integer
            Public Property TimeType As Integer
            Public Property Volume As Integer
            Public Property LimitPrice As Decimal?
            Public Property StopPrice As Decimal?
            Public Property TrailPrice As Decimal?
            Public Property MaxShow As Integer
            Public Property MaxVolume As Integer
            Public Property ActivationType As ActivationType
            Public Property ActivationDetails As String
            Public Property Tag As String
        End Class
    End Class

    Public Class MsgOrderRevision2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.OrderRevision)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property ExchangeID As String
        Public Property Time As Date
        Public Property AppType As ApplicationType
        Public Property HasDecimalPrices As Boolean
        Public Property Orders As New List(Of Order)

        Public ReadOnly Property Count As Integer
            Get
                Return Orders.Count
            End Get
        End Property

        Public Class Order
            Public Property UniqueID As String
            Public Property Username As String
            Public Property Volume As Integer
            Public Property LimitPrice As Decimal?
            Public Property StopPrice As Decimal?
            Public Property TrailPrice As Decimal?
            Public Property MaxShow As Integer
            Public Property ActivationDetails As String
        End Class
    End Class

    Public Class MsgOrderPull2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.OrderPull)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property ExchangeID As String
        Public Property Time As Date
        Public Property AppType As ApplicationType
        Public Property Orders As New List(Of Order)

        Public ReadOnly Property Count As Integer
            Get
                Return Orders.Count
            End Get
        End Property

        Public Class Order
            Public Property UniqueID As String
            Public Property Username As String
        End Class
    End Class

    ''' <summary> The platform's updates to the orders of one account and market. </summary>
    Public Class MsgOrderUpdateMultiD
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.OrderUpdateMulti)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property Historical As Boolean
        Public Property List As New List(Of MsgOrderUpdateBaseD)
    End Class

    ''' <summary> One update item of an order; its MessageType tells which kind. </summary>
    Public MustInherit Class MsgOrderUpdateBaseD
        Inherits Message

        Protected Sub New(ByVal penMessageType As MessageType)
            MyBase.New(penMessageType)
        End Sub

        Public Property UniqueID As String
    End Class

    ''' <summary> The full state of an order. </summary>
    Public Class MsgOrderUpdateD
        Inherits MsgOrderUpdateBaseD

        Public Sub New()
            MyBase.New(MessageType.OrderUpdate)
        End Sub

        Public Property Time As Date
        Public Property TradeDate As Date
        Public Property SubmitTime As Date
        ''' <summary> The API's BuySell, PriceType, TimeType and OrderStatus as numbers. </summary>
        Public Property BuySell As Integer
        Public Property PriceType As Integer
        Public Property TimeType As Integer
        Public Property Status As Integer
        Public Property StatusDetail As String
        Public Property CurrentVolume As Integer
        Public Property WorkingVolume As Integer
        Public Property TotalFillVolume As Integer
        Public Property CurrentLimitPrice As Decimal?
        Public Property CurrentStopPrice As Decimal?
        Public Property TrailPrice As Decimal?
        Public Property CurrentMaxShow As Integer
        Public Property ActivationType As ActivationType
        Public Property ActivationDetails As String
        Public Property Tag As String
        Public Property ExecutingLoginID As String
        ''' <summary> All fills, leg fills and history entries of the order so far, oldest first. </summary>
        Public Property Trades As New List(Of Trade)
        Public Property TradeLegs As New List(Of TradeLeg)
        Public Property History As New List(Of MsgOrderHistoryItem2)

        Public Class Trade
            Public Property Volume As Integer
            Public Property Price As Decimal
            Public Property ResidualVolume As Integer
            Public Property Time As Date
            Public Property ExchangeTradeID As String
            Public Property ExchangeTime As Date
            Public Property ContraTrader As String
            Public Property ContraBroker As String
            Public Property TradeDate As Date
            Public Property SequenceOrder As Integer
        End Class

        Public Class TradeLeg
            Public Property LegIndex As Integer
            Public Property Volume As Integer
            Public Property ResidualVolume As Integer
            Public Property Price As Decimal
            Public Property Time As Date
            Public Property ExchangeTradeID As String
            Public Property ExchangeTime As Date
            Public Property ContraTrader As String
            Public Property ContraBroker As String
            Public Property TradeDate As Date
            Public Property SequenceOrder As Integer
        End Class
    End Class

    ''' <summary> The platform refused a submission, revision or pull. </summary>
    Public Class MsgOrderUpdateFailedD
        Inherits MsgOrderUpdateBaseD

        Public Sub New()
            MyBase.New(MessageType.OrderUpdateFailed)
        End Sub

        Public Property Time As Date
        Public Property Status As Integer
        Public Property StatusDetail As String
    End Class

    ''' <summary> A change of an order's status, volumes or prices. </summary>
    Public Class MsgOrderUpdateStatusD
        Inherits MsgOrderUpdateBaseD

        Public Sub New()
            MyBase.New(MessageType.OrderUpdateStatus)
        End Sub

        Public Property Time As Date
        Public Property Status As Integer
        Public Property StatusDetail As String
        Public Property CurrentVolume As Integer
        Public Property WorkingVolume As Integer
        Public Property CurrentLimitPrice As Decimal?
        Public Property CurrentStopPrice As Decimal?
        Public Property TrailPrice As Decimal?
        Public Property CurrentMaxShow As Integer
    End Class

    ''' <summary> One fill of an order, with the order's status and volumes after it. </summary>
    Public Class MsgOrderUpdateTradeD
        Inherits MsgOrderUpdateBaseD

        Public Sub New()
            MyBase.New(MessageType.OrderUpdateTrade)
        End Sub

        Public Property Time As Date
        Public Property Status As Integer
        Public Property WorkingVolume As Integer
        Public Property TotalFillVolume As Integer
        Public Property Trade As MsgOrderUpdateD.Trade
    End Class

    ''' <summary> One leg fill of a strategy order. </summary>
    Public Class MsgOrderUpdateTradeLegD
        Inherits MsgOrderUpdateBaseD

        Public Sub New()
            MyBase.New(MessageType.OrderUpdateTradeLeg)
        End Sub

        Public Property Time As Date
        Public Property TradeLeg As MsgOrderUpdateD.TradeLeg
    End Class

    ''' <summary> One entry of an order's history. </summary>
    Public Class MsgOrderHistoryItem2
        Public Property ExchangeOrderID As String
        Public Property Time As Date
        Public Property TradeDate As Date
        Public Property UserID As String
        Public Property Username As String
        Public Property UserAddress As String
        Public Property TimeType As Integer
        Public Property PriceType As Integer
        Public Property CurrentVolume As Integer
        Public Property CurrentLimitPrice As Decimal?
        Public Property CurrentStopPrice As Decimal?
        Public Property NewVolume As Integer
        Public Property NewLimitPrice As Decimal?
        Public Property NewStopPrice As Decimal?
        Public Property ResponsePending As ResponsePending
        Public Property Status As Integer
        Public Property StatusDetail As String
        Public Property Tag As String
        Public Property TotalFillVolume As Integer
        Public Property WorkingVolume As Integer
        Public Property ExchangeTime As Date
        Public Property Change As OrderChange
        Public Property ExchangeID As String
        Public Property ExchangeLoginID As String
        Public Property ExecutingLoginID As String
        Public Property SequenceOrder As Integer
        Public Property SessionID As String
        Public Property AppID As String
        Public Property AppName As String
        Public Property ExchangeSvr As String
        Public Property AccountSvr As String
        Public Property UserSvr As String
        Public Property ActivationType As ActivationType
        Public Property ActivationDetails As String
        Public Property TrailPrice As Decimal?
        Public Property CurrentMaxShow As Integer
        Public Property NewMaxShow As Integer
        Public Property MaxVolume As Integer
    End Class

    ''' <summary> Timings of orders, sent by the client and by the platform. </summary>
    Public Class MsgOrderPerformance3
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.OrderPerformance)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property Orders As New List(Of Order)

        Public ReadOnly Property Count As Integer
            Get
                Return Orders.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal piIndex As Integer) As Order
            Get
                Return Orders(piIndex)
            End Get
        End Property

        Public Class Order
            Public Property UniqueID As String
            ''' <summary> Milliseconds from the client's submission to the platform's first answer, measured by the client. </summary>
            Public Property ClientLatency As Decimal
            ''' <summary> Milliseconds the platform and the exchange took for the order, reported by the platform. </summary>
            Public Property ServerLatency As Decimal
        End Class
    End Class

    Public Class MsgOrderMarginInquiryResponse
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountMarginResponse)
        End Sub

        Public Property AccountID As String
        Public Property MarginInquiryRequestID As String
        Public Property Margin As Decimal
    End Class

End Namespace
