''' <summary>
''' One market of a contract (an expiry, or a strategy of legs): its details, its depth, last trade
''' and settlement, and its depth subscription. A market is its own price conversion.
''' </summary>
Public Class Market
    Implements Price.IMarketConversion

#Region "Public Events"
    ''' <summary> Raised when the market works out its depth subscription: each handler asks for the depth it needs. </summary>
    Public Event MarketCheckSubscription(ByVal e As MarketCheckSubscriptionEventArgs)
    Public Event MarketDepthUpdate(ByVal e As MarketDepthUpdateEventArgs)
    Public Event MarketSettlement(ByVal e As MarketSettlementEventArgs)
#End Region

#Region "Public types"
    ''' <summary> One leg of a strategy market. </summary>
    Public Class LegItem
        Private ReadOnly moData As MarketData
        Private ReadOnly msMarketID As String
        Public ReadOnly Property LegIndex As Integer

        Friend Sub New(ByVal poData As MarketData, ByVal poLeg As Messages.MsgMarketDetails.Leg)
            moData = poData
            msMarketID = poLeg.MarketID
            LegIndex = poLeg.LegIndex
        End Sub

        ''' <summary> The leg's market, or Nothing while its details have not been received. </summary>
        Public ReadOnly Property Market As Market
            Get
                Return moData.GetMarket(msMarketID)
            End Get
        End Property
    End Class
#End Region

#Region "Private member variables"
    Private ReadOnly moData As MarketData
    Private moDetails As Messages.MsgMarketDetails
    Private moLegs As List(Of LegItem)
    Private moDepth As Messages.MsgMarketDepth
    Private moTradePrice As Price?
    ' The depth this market was asked for through DepthSubscribe, and the subscription last sent.
    Private menBuffer As DepthBuffer = DepthBuffer.NoSubscription
    Private menLevels As DepthLevels = DepthLevels.Undefined
    Private menSentBuffer As DepthBuffer = DepthBuffer.NoSubscription
    Private menSentLevels As DepthLevels = DepthLevels.Undefined
#End Region

#Region "Constructor and details"
    Friend Sub New(ByVal poData As MarketData, ByVal poDetails As Messages.MsgMarketDetails)
        moData = poData
        ProcessMarketDetails(poDetails)
    End Sub

    Friend Sub ProcessMarketDetails(ByVal poDetails As Messages.MsgMarketDetails)
        Dim loLegs As New List(Of LegItem)
        For Each loLeg As Messages.MsgMarketDetails.Leg In poDetails.Legs.Items
            loLegs.Add(New LegItem(moData, loLeg))
        Next
        moLegs = loLegs
        moDetails = poDetails
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property MarketID As String
        Get
            Return moDetails.MarketID
        End Get
    End Property

    Public ReadOnly Property ExchangeID As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public ReadOnly Property Exchange As Exchange
        Get
            Return moData.Exchanges(moDetails.ExchangeID)
        End Get
    End Property

    ''' <summary> The market's contract, or Nothing while its contract details have not been received. </summary>
    Public ReadOnly Property Contract As Contract
        Get
            Return moData.GetContract(moDetails.ExchangeID, moDetails.ContractID)
        End Get
    End Property

    Public ReadOnly Property ExpiryDate As Integer
        Get
            Return moDetails.ExpiryDate
        End Get
    End Property

    Public ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property Currency As String
        Get
            Return moDetails.Currency
        End Get
    End Property

    ''' <summary> The legs of a strategy market; empty for an outright. </summary>
    Public ReadOnly Property Legs As List(Of LegItem)
        Get
            Return moLegs
        End Get
    End Property

    ''' <summary> What T4.Price needs to value and show this market's prices. </summary>
    Public ReadOnly Property IMarketConversion As Price.IMarketConversion
        Get
            Return Me
        End Get
    End Property

    Private ReadOnly Property PointValue As Decimal Implements Price.IMarketConversion.PointValue
        Get
            Return moDetails.PointValue
        End Get
    End Property

    Private ReadOnly Property PriceDecimals As Integer Implements Price.IMarketConversion.PriceDecimals
        Get
            Return moDetails.PriceDecimals
        End Get
    End Property

    ''' <summary> The last trade price, Nothing before the first trade. </summary>
    Public ReadOnly Property TradePrice As Price?
        Get
            Return moTradePrice
        End Get
    End Property

    ''' <summary>
    ''' The best bid, or Nothing when there is none. When pdecWideMarket is above zero and the spread
    ''' to the best offer, valued in cash in the market's currency, is wider than it, also Nothing.
    ''' </summary>
    Public Function GetBidPrice(ByVal pdecWideMarket As Decimal) As Price?
        Dim loDepth As Messages.MsgMarketDepth = moDepth
        If loDepth Is Nothing OrElse loDepth.Bids.Count = 0 OrElse IsTooWide(loDepth, pdecWideMarket) Then Return Nothing
        Return New Price(loDepth.Bids(0))
    End Function

    ''' <summary> The best offer, as GetBidPrice. </summary>
    Public Function GetOfferPrice(ByVal pdecWideMarket As Decimal) As Price?
        Dim loDepth As Messages.MsgMarketDepth = moDepth
        If loDepth Is Nothing OrElse loDepth.Offers.Count = 0 OrElse IsTooWide(loDepth, pdecWideMarket) Then Return Nothing
        Return New Price(loDepth.Offers(0))
    End Function

    Private Function IsTooWide(ByVal poDepth As Messages.MsgMarketDepth, ByVal pdecWideMarket As Decimal) As Boolean
        If pdecWideMarket <= 0 OrElse poDepth.Bids.Count = 0 OrElse poDepth.Offers.Count = 0 Then Return False
        Return (New Price(poDepth.Offers(0)) - poDepth.Bids(0)).ToCash(Me) > pdecWideMarket
    End Function
#End Region

#Region "Depth subscription"
    ''' <summary> Asks for at least this depth; the subscription sent is the highest that anyone asks for. </summary>
    Public Sub DepthSubscribe(ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        If penBuffer > menBuffer Then menBuffer = penBuffer
        If penLevels > menLevels Then menLevels = penLevels
        CheckSubscription()
    End Sub

    ''' <summary> Drops this market's own request; the depth stays subscribed while a MarketCheckSubscription handler asks for it. </summary>
    Public Sub DepthUnsubscribe()
        menBuffer = DepthBuffer.NoSubscription
        menLevels = DepthLevels.Undefined
        CheckSubscription()
    End Sub

    ''' <summary> Collects what the market and its handlers ask for and sends it when it differs from what was sent. </summary>
    Friend Sub CheckSubscription()
        Dim loArgs As New MarketCheckSubscriptionEventArgs(Me, menBuffer, menLevels)
        Try
            RaiseEvent MarketCheckSubscription(loArgs)
        Catch ex As Exception
            Trace.WriteLine("Market::CheckSubscription Error in user event handler: " & ex.ToString, "Error")
        End Try
        If loArgs.Buffer = menSentBuffer AndAlso loArgs.Levels = menSentLevels Then Exit Sub

        Dim loMessage As New Messages.MsgMarketDepthSubscribe
        loMessage.MarketID = MarketID
        loMessage.Buffer = loArgs.Buffer
        loMessage.Levels = loArgs.Levels
        If moData.Host.SendMessage(loMessage) Then
            menSentBuffer = loArgs.Buffer
            menSentLevels = loArgs.Levels
        End If
    End Sub

    ''' <summary> After a disconnect the depth is stale and the platform holds no subscription. </summary>
    Friend Sub DeInitialiseConnectionData()
        moDepth = Nothing
        menSentBuffer = DepthBuffer.NoSubscription
        menSentLevels = DepthLevels.Undefined
    End Sub
#End Region

#Region "Data processing"
    Friend Sub ProcessDepth(ByVal poMessage As Messages.MsgMarketDepth)
        moDepth = poMessage
        Try
            RaiseEvent MarketDepthUpdate(New MarketDepthUpdateEventArgs(Me))
        Catch ex As Exception
            Trace.WriteLine("Market::ProcessDepth Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    Friend Sub ProcessTrade(ByVal poMessage As Messages.MsgMarketTrade)
        moTradePrice = New Price(poMessage.Price)
    End Sub

    Friend Sub ProcessSettlement(ByVal poMessage As Messages.MsgMarketSettlement)
        Try
            RaiseEvent MarketSettlement(New MarketSettlementEventArgs(Me))
        Catch ex As Exception
            Trace.WriteLine("Market::ProcessSettlement Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

End Class
