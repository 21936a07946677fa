' Stand-in for the maker's messages library: exchange and contract details, the contract quote and
' trade feeds, market details, market lists, depth, trades, settlements and user-defined strategy
' (UDS) requests.
Namespace T4.Messages

    Public Class MsgContractDetails2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractDetails)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property ContractType As ContractType
        Public Property Description As String
        Public Property Currency As String
        Public Property Category As CategoryType
        Public Property Disabled As Boolean
        Public Property DayChangeTime As Date
        Public Property DayChangeTimeExceptions As String
        Public Property DayChangeTimeAlt As Date
        Public Property TradingSchedule As String
        Public Property DetailsJSON As String
        Public Property Relations As New List(Of Relation)

        Public Class Relation
            Public Property ExchangeID As String
            Public Property ContractID As String
            Public Property StartDate As Date
            Public Property EndDate As Date
            Public Property ContractType As ContractType
            Public Property Priority As Integer
        End Class
    End Class

    ''' <summary> Several MsgContractDetails2 in one message; an object on the wire, not an array, so that it keeps its $type. </summary>
    <Newtonsoft.Json.JsonObject>
    Public Class MsgContractDetailsMulti
        Inherits MessageArray

        Public Sub New()
            MyBase.New(MessageType.ContractDetailsMulti)
        End Sub
    End Class

    Public Class MsgContractSnapshotResponseD
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractSnapshot)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
    End Class

    Public Class MsgContractTradeSubscribe
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractTradeSubscribe)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property Subscribe As Boolean
    End Class

    Public Class MsgContractQuoteSubscribe
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractQuoteSubscribe)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property Subscribe As Boolean
    End Class

    Public Class MsgContractTradeD2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractTrade)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property Items As New List(Of Item)

        Public Class Item
            Public MarketID As String
            Public MarketIdent As Integer
            Public Price As Decimal
            Public Volume As Integer
        End Class
    End Class

    Public Class MsgContractQuoteD2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ContractQuote)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property Sequence As Integer
        Public Property Quotes As New List(Of Quote)

        Public Class Quote
            Public MarketID As String
            Public MarketIdent As Integer
            Public BidPrice As Decimal?
            Public OfferPrice As Decimal?
        End Class
    End Class

    Public Class MsgMarketDetails
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.MarketDetails)
        End Sub

        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property MarketID As String
        Public Property ExpiryDate As Integer
        Public Property StrategyType As StrategyType
        Public Property ContractType As ContractType
        Public Property Currency As String
        ''' <summary> Cash value of one whole price unit. </summary>
        Public Property PointValue As Decimal
        Public Property PriceDecimals As Integer
        Public Property Legs As New LegList

        Public Class LegList
            Public Property Items As New List(Of Leg)

            Public ReadOnly Property Count As Integer
                Get
                    Return Items.Count
                End Get
            End Property

            Public Sub Add(ByVal piLegIndex As Integer, ByVal psMarketID As String, ByVal piExpiryDate As Integer, ByVal piVolume As Integer,
                           ByVal psExchangeLegID As String, ByVal psInstrument As String, ByVal psDelta As String, ByVal poPrice As Price?, ByVal piRatio As Integer)
                Items.Add(New Leg With {.LegIndex = piLegIndex, .MarketID = psMarketID, .ExpiryDate = piExpiryDate, .Volume = piVolume,
                                        .ExchangeLegID = psExchangeLegID, .Instrument = psInstrument, .Delta = psDelta, .Price = poPrice, .Ratio = piRatio})
            End Sub
        End Class

        Public Class Leg
            Public Property LegIndex As Integer
            Public Property MarketID As String
            Public Property ExpiryDate As Integer
            Public Property Volume As Integer
            Public Property ExchangeLegID As String
            Public Property Instrument As String
            Public Property Delta As String
            Public Property Price As Price?
            Public Property Ratio As Integer
        End Class
    End Class

    Public Class MsgCreateUDS
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.CreateUDS)
        End Sub

        Public Property RequestID As String = Guid.NewGuid().ToString()
        Public Property AccountID As String
        Public Property AccountNumber As String
        Public Property Details As New MsgMarketDetails
    End Class

    Public Class MsgCreateUDSResponse
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.CreateUDSResponse)
        End Sub

        Public Property RequestID As String
        Public Property Status As UDSStatus
        Public Property StatusDetail As String
        Public Property MarketRef As String
    End Class

    Public Class MsgExchangeDetails
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ExchangeDetails)
        End Sub

        Public Property ExchangeID As String
        ''' <summary> True when the exchange takes user-defined strategies. </summary>
        Public Property UDS As Boolean
    End Class

    ''' <summary> Asks for the markets of a contract; ExpiryDate 0 and StrategyType Nothing mean all. </summary>
    Public Class MsgMarketListRequest
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.MarketListRequest)
        End Sub

        Public Property RequestID As String = Guid.NewGuid().ToString()
        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property ExpiryDate As Integer
        Public Property StrategyType As StrategyType?
        Public Property IncludeExpired As Boolean
    End Class

    ''' <summary> The markets of a contract: the answer to a request (RequestID), or unasked with no RequestID. </summary>
    Public Class MsgMarketListResult
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.MarketListResult)
        End Sub

        Public Property RequestID As String
        Public Property ExchangeID As String
        Public Property ContractID As String
        Public Property IncludeExpired As Boolean
        Public Property Markets As New List(Of MsgMarketDetails)
    End Class

    ''' <summary> Buffer and Levels are the library's DepthBuffer and DepthLevels values; Buffer 0 unsubscribes. </summary>
    Public Class MsgMarketDepthSubscribe
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.MarketDepthSubscribe)
        End Sub

        Public Property MarketID As String
        Public Property Buffer As Integer
        Public Property Levels As Integer
    End Class

    ''' <summary> The depth prices of a market, best first on each side; it replaces the previous depth. </summary>
    Public Class MsgMarketDepth
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Quote)
        End Sub

        Public Property MarketID As String
        Public Property Bids As New List(Of Decimal)
        Public Property Offers As New List(Of Decimal)
    End Class

    Public Class MsgMarketTrade
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Trade)
        End Sub

        Public Property MarketID As String
        Public Property Price As Decimal
    End Class

    Public Class MsgMarketSettlement
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.MarketSettlement)
        End Sub

        Public Property MarketID As String
    End Class

End Namespace
