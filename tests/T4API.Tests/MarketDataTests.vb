Imports Xunit
Imports M = T4.Messages

''' <summary> The market-data side (exchanges, contracts, markets, depth, lists, UDS, notifications) through a logged-in Host. </summary>
Public Class MarketDataTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test gets its own platform.
    ''' moHost is set by the test or by LoadMarkets, and stays Nothing if a test stops before
    ''' logging in.
    ''' </summary>
    Private ReadOnly moPlatform As New TestPlatform
    Private moHost As Host

    ''' <summary>
    ''' The host is disposed before the platform it talks to. The Nothing check covers tests that
    ''' failed before login.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moHost IsNot Nothing Then moHost.Dispose()
        moPlatform.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a minimal contract message, with an empty JSON object as its details.
    ''' </summary>
    Private Shared Function ContractMsg(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psDescription As String) As M.MsgContractDetails2
        Return New M.MsgContractDetails2 With {.ExchangeID = psExchangeID, .ContractID = psContractID, .Description = psDescription, .DetailsJSON = "{}"}
    End Function

    Private Shared Function MarketMsg(ByVal psExchangeID As String, ByVal psMarketID As String) As M.MsgMarketDetails
        ' Every market belongs to contract ES with expiry 202612, which is the expiry the requests
        ' below ask for. Point value 50 turns the price spread in the depth test into cash.
        Return New M.MsgMarketDetails With {.ExchangeID = psExchangeID, .ContractID = "ES", .MarketID = psMarketID, .ExpiryDate = 202612, .Currency = "USD", .PointValue = 50, .PriceDecimals = 2}
    End Function

    ''' <summary> Logs in, sends the contract ES and its markets M1 and M2 of CME, and waits until they are loaded. </summary>
    Private Function LoadMarkets() As Contract
        moHost = moPlatform.Login()
        moPlatform.Send(ContractMsg("CME", "ES", "E-mini S&P 500"))
        moPlatform.Send(MarketMsg("CME", "M1"))
        moPlatform.Send(MarketMsg("CME", "M2"))
        ' M2 is sent last, so waiting for it relies on messages being handled in order; that order
        ' means the contract and M1 are loaded as well.
        Assert.True(TestPlatform.WaitUntil(Function() moHost.MarketData.GetMarket("M2") IsNot Nothing))
        Return moHost.MarketData.Exchanges("CME").Contracts("ES")
    End Function

    ''' <summary>
    ''' Returns a snapshot of everything the library has sent so far, filtered by message type, so
    ''' counts can be polled and compared.
    ''' </summary>
    Private Function Sent(Of T As M.Message)() As T()
        Return moPlatform.Received.OfType(Of T)().ToArray()
    End Function

    <Fact>
    Public Sub ContractDetailsMakeContractsAndTheEMiniFilterAppliesOnlyToAnEMiniExchange()
        ' CME is marked EMINI and ICE RealTime. The E-mini filter of GetSortedList(True) is
        ' expected to act only on CME.
        moPlatform.LoginResponse.Exchanges.Add(New M.MsgLoginResponse2.Exchange With {.ExchangeID = "CME", .MarketDataType = MarketDataType.EMINI})
        moPlatform.LoginResponse.Exchanges.Add(New M.MsgLoginResponse2.Exchange With {.ExchangeID = "ICE", .MarketDataType = MarketDataType.RealTime})
        moHost = moPlatform.Login()
        Dim loRaised As New Concurrent.ConcurrentQueue(Of String)
        AddHandler moHost.MarketData.ContractDetails, Sub(e) loRaised.Enqueue(e.Contract.ContractID)
        Dim loES = ContractMsg("CME", "ES", "E-mini S&P 500")
        loES.Relations.Add(New M.MsgContractDetails2.Relation With {.ExchangeID = "CME", .ContractID = "ESO", .ContractType = ContractType.OPTION_, .Priority = 5})
        moPlatform.Send(loES)
        moPlatform.Send(ContractMsg("CME", "CL", "Crude Oil"))
        Dim loMulti As New M.MsgContractDetailsMulti
        loMulti.Items.Add(ContractMsg("ICE", "EMX", "Emini Index"))
        loMulti.Items.Add(ContractMsg("ICE", "B", "Brent"))
        ' The multi message carries both ICE contracts. Waiting until ICE holds two covers
        ' everything sent before it.
        moPlatform.Send(loMulti)
        Assert.True(TestPlatform.WaitUntil(Function() moHost.MarketData.Exchanges("ICE") IsNot Nothing AndAlso moHost.MarketData.Exchanges("ICE").Contracts.Count = 2))

        Dim loCME As ContractList = moHost.MarketData.Exchanges("CME").Contracts
        ' Only the two single contract messages raised ContractDetails, in arrival order. The
        ' contracts from the multi message were added without raising it.
        Assert.Equal({"ES", "CL"}, loRaised.ToArray())
        Assert.Equal("ESO", loCME("ES").Relations.GetOptionsRelations().Single().ContractID)
        ' GetSortedList orders by ContractID, so CL comes before ES.
        Assert.Equal({"CL", "ES"}, loCME.GetSortedList().Select(Function(c) c.ContractID))
        ' With the filter, CME keeps only the E-mini contract ES. ICE keeps both its contracts,
        ' Brent included, because ICE is not an EMINI exchange.
        Assert.Equal({"ES"}, loCME.GetSortedList(True).Select(Function(c) c.ContractID))
        Assert.Equal({"B", "EMX"}, moHost.MarketData.Exchanges("ICE").Contracts.GetSortedList(True).Select(Function(c) c.ContractID))
    End Sub

    <Fact>
    Public Sub GetMarketsRequestsOnceAndFillsTheContractsList()
        Dim loContract As Contract = LoadMarkets()
        Dim loTags As New Concurrent.ConcurrentQueue(Of Object)
        Dim loCallback As OnMarketListComplete = Sub(e) loTags.Enqueue(e.Tag)
        ' Before any list is loaded, GetMarkets without a callback returns Nothing. Together with
        ' the two calls below it causes a single request: the later wait for exactly two requests,
        ' after one more expiry call, proves it.
        Assert.Null(loContract.GetMarkets())
        loContract.GetMarkets(loCallback, "a")
        loContract.GetMarkets(loCallback, "b")
        Dim loRequest = moPlatform.WaitFor(Of M.MsgMarketListRequest)()
        Assert.Equal({"CME", "ES"}, {loRequest.ExchangeID, loRequest.ContractID})

        ' The result answers the pending request by its RequestID. It holds M1 and M3 but not M2,
        ' so the list checked below must come from this result and not from the loaded markets.
        Dim loResult As New M.MsgMarketListResult With {.RequestID = loRequest.RequestID}
        loResult.Markets.Add(MarketMsg("CME", "M1"))
        loResult.Markets.Add(MarketMsg("CME", "M3"))
        moPlatform.Send(loResult)
        Assert.True(TestPlatform.WaitUntil(Function() loTags.Count = 2))
        ' Both callbacks ran once each, in the order they were registered, and each got back its
        ' own tag.
        Assert.Equal({"a", "b"}, loTags.ToArray())
        Assert.Equal({"M1", "M3"}, loContract.GetMarkets().Select(Function(x) x.MarketID).OrderBy(Function(s) s))

        ' A complete list answers at once; the overloads with an expiry ask the platform every time.
        loContract.GetMarkets(loCallback, "c")
        ' This is asserted with no wait, so with a complete list the callback runs before
        ' GetMarkets returns.
        Assert.Equal("c", loTags.Last())
        loContract.GetMarkets(202612, StrategyType.None, loCallback)
        Assert.True(TestPlatform.WaitUntil(Function() Sent(Of M.MsgMarketListRequest)().Length = 2))
        ' The second request carries the expiry that was asked for, 202612.
        Assert.Equal(202612, Sent(Of M.MsgMarketListRequest)().Last().ExpiryDate)

        ' A result that answers no request fills the contract's list when it has none.
        Dim loExpired As New M.MsgMarketListResult With {.ExchangeID = "CME", .ContractID = "ES", .IncludeExpired = True}
        loExpired.Markets.Add(MarketMsg("CME", "M0"))
        moPlatform.Send(loExpired)
        ' IncludeExpired fills the list that GetMarkets(True) reads, which is kept apart from the
        ' list filled above.
        Assert.True(TestPlatform.WaitUntil(Function() loContract.GetMarkets(True) IsNot Nothing))
        Assert.Equal("M0", loContract.GetMarkets(True).Single().MarketID)
    End Sub

    <Fact>
    Public Sub QuoteFeedSubscribesAndResolvesIdentOnlyItems()
        Dim loContract As Contract = LoadMarkets()
        Dim loFeed As New Concurrent.ConcurrentQueue(Of ContractFeedEventArgs)
        AddHandler loContract.ContractFeed, Sub(e) loFeed.Enqueue(e)
        ' The platform must then receive a quote subscription with Subscribe set.
        loContract.Subscribe(True, False)
        Assert.True(moPlatform.WaitFor(Of M.MsgContractQuoteSubscribe)().Subscribe)

        ' The first quote carries both M1 and ident 7. The second carries only ident 7, and the
        ' library is expected to fill in M1 from what the first quote taught it.
        For Each lsMarketID As String In {"M1", Nothing}
            Dim loQuote As New M.MsgContractQuoteD2 With {.ExchangeID = "CME", .ContractID = "ES"}
            loQuote.Quotes.Add(New M.MsgContractQuoteD2.Quote With {.MarketID = lsMarketID, .MarketIdent = 7, .BidPrice = 100D})
            moPlatform.Send(loQuote)
        Next
        Assert.True(TestPlatform.WaitUntil(Function() loFeed.Count = 2))
        Assert.Equal("M1", DirectCast(loFeed.Last().Message, M.MsgContractQuoteD2).Quotes.Single().MarketID)
    End Sub

    <Fact>
    Public Sub DepthGivesBestPricesAndIsSubscribedAtTheHighestLevelAsked()
        LoadMarkets()
        Dim loMarket As Market = moHost.MarketData.GetMarket("M1")
        Dim liDepthUpdates, liSettlements As Integer
        AddHandler loMarket.MarketDepthUpdate, Sub(e) liDepthUpdates += 1
        AddHandler loMarket.MarketSettlement, Sub(e) liSettlements += 1
        Assert.Null(loMarket.GetBidPrice(0))

        ' Best bid is 100.25 and best offer 100.5. The trade sets TradePrice, and the settlement,
        ' sent last, is what the test waits on.
        moPlatform.Send(New M.MsgMarketDepth With {.MarketID = "M1", .Bids = {100.25D, 100D}.ToList(), .Offers = {100.5D}.ToList()})
        moPlatform.Send(New M.MsgMarketTrade With {.MarketID = "M1", .Price = 100.5D})
        moPlatform.Send(New M.MsgMarketSettlement With {.MarketID = "M1"})
        Assert.True(TestPlatform.WaitUntil(Function() liSettlements = 1))
        ' Only the depth message raised MarketDepthUpdate; the trade and the settlement did not.
        Assert.Equal(1, liDepthUpdates)
        Assert.Equal({100.25D, 100.5D, 100.5D}, {loMarket.GetBidPrice(0).Value.Value, loMarket.GetOfferPrice(0).Value.Value, loMarket.TradePrice.Value.Value})
        ' The spread of 0.25 is 12.50 in cash at a point value of 50.
        Assert.Equal(100.25D, loMarket.GetBidPrice(12.5D).Value.Value)
        ' A limit of 12 is below the 12.50 cash spread, so neither side returns a price.
        Assert.Null(loMarket.GetBidPrice(12D))
        Assert.Null(loMarket.GetOfferPrice(12D))

        ' With no offer there is no spread to compare.
        moPlatform.Send(New M.MsgMarketDepth With {.MarketID = "M1", .Bids = {100D}.ToList()})
        Assert.True(TestPlatform.WaitUntil(Function() liDepthUpdates = 2))
        ' With no offer, the bid is returned even under a limit of 1, and GetOfferPrice has
        ' nothing to return.
        Assert.Equal(100D, loMarket.GetBidPrice(1D).Value.Value)
        Assert.Null(loMarket.GetOfferPrice(0))

        ' The subscription sent is the highest that the market or a handler asks for.
        Dim loHandler As Market.MarketCheckSubscriptionEventHandler = Sub(e) e.DepthSubscribeAtLeast(DepthBuffer.Small, DepthLevels.Level1)
        AddHandler loMarket.MarketCheckSubscription, loHandler
        ' Trace of the calls: Normal/All is sent first, then dropping to Small/Level1 sends that.
        ' Unsubscribing while the handler still asks for Small/Level1 changes nothing, so nothing
        ' is sent. With the handler removed, unsubscribing sends zero levels, and the repeat sends
        ' nothing, which makes three messages.
        loMarket.DepthSubscribe(DepthBuffer.Normal, DepthLevels.All)
        loMarket.DepthSubscribe(DepthBuffer.Small, DepthLevels.Level1)
        loMarket.DepthUnsubscribe()
        RemoveHandler loMarket.MarketCheckSubscription, loHandler
        loMarket.DepthUnsubscribe()
        loMarket.DepthUnsubscribe()
        Assert.True(TestPlatform.WaitUntil(Function() Sent(Of M.MsgMarketDepthSubscribe)().Length = 3))
        Assert.Equal({"M1:2:3", "M1:1:1", "M1:0:0"}, Sent(Of M.MsgMarketDepthSubscribe)().Select(Function(x) String.Format("{0}:{1}:{2}", x.MarketID, x.Buffer, x.Levels)))
    End Sub

    <Fact>
    Public Sub UDSWithTwoLegsIsSentOnceAndAnsweredWithItsMarket()
        ' UDS is enabled on both exchanges, and ICE's market I1 arrives with the login so that a
        ' leg on another exchange can be tried.
        moPlatform.LoginResponse.Messages.Add(New M.MsgUserAccount With {.AccountID = "A1", .Account = "1001"})
        moPlatform.LoginResponse.Messages.Add(New M.MsgExchangeDetails With {.ExchangeID = "CME", .UDS = True})
        moPlatform.LoginResponse.Messages.Add(New M.MsgExchangeDetails With {.ExchangeID = "ICE", .UDS = True})
        moPlatform.LoginResponse.Messages.Add(MarketMsg("ICE", "I1"))
        LoadMarkets()
        Dim loData As MarketData = moHost.MarketData
        Dim loUDS As CreateUDS = loData.CreateUDS(StrategyType.None, moHost.Accounts("A1"))
        Dim loDone As CreateUDS = Nothing
        AddHandler loUDS.RequestComplete, Sub(e) loDone = e

        ' AddLeg returns an empty string when it accepts a leg and the error text when it refuses
        ' one. The ICE leg is refused, which leaves two CME legs.
        Assert.Equal("", loUDS.AddLeg(New CreateUDS.Leg(loData.GetMarket("M1"), BuySell.Buy, 1)))
        Assert.Equal("", loUDS.AddLeg(New CreateUDS.Leg(loData.GetMarket("M2"), BuySell.Sell, 2)))
        Assert.Equal("All legs must be for the same exchange", loUDS.AddLeg(New CreateUDS.Leg(loData.GetMarket("I1"), BuySell.Buy, 1)))
        ' Calling Send twice still produces a single MsgCreateUDS, as the last assert checks.
        loUDS.Send()
        loUDS.Send()
        Dim loRequest = moPlatform.WaitFor(Of M.MsgCreateUDS)()
        ' A sell leg's volume goes out negative, so the Sell of 2 is sent as -2.
        Assert.Equal({1, -2}, loRequest.Details.Legs.Items.Select(Function(l) l.Volume))

        moPlatform.Send(New M.MsgCreateUDSResponse With {.RequestID = loRequest.RequestID, .MarketRef = "S1"})
        Assert.True(TestPlatform.WaitUntil(Function() loDone IsNot Nothing))
        ' RequestComplete passes the same CreateUDS object, which now holds the MarketRef from the
        ' response matched by RequestID.
        Assert.Same(loUDS, loDone)
        Assert.Equal("S1", loUDS.MarketRef)
        Assert.Single(Sent(Of M.MsgCreateUDS)())
    End Sub

    <Fact>
    Public Sub NotificationNamesLoadedExchangeAndMarketOnly()
        LoadMarkets()
        Dim loNotes As New Concurrent.ConcurrentQueue(Of NotificationEventArgs)
        AddHandler moHost.Notification, Sub(e) loNotes.Enqueue(e)
        ' M9 is not a loaded market, so this notification is expected to be dropped. Halt is sent
        ' after it, so once halt has been raised the first one has been handled too.
        moPlatform.Send(New M.MsgNotification With {.Text = "unknown", .ExchangeID = "CME", .MarketID = "M9"})
        moPlatform.Send(New M.MsgNotification With {.Text = "halt", .ExchangeID = "CME", .MarketID = "M1"})
        Assert.True(TestPlatform.WaitUntil(Function() loNotes.Count = 1))
        Dim loNote As NotificationEventArgs = loNotes.Single()
        Assert.Equal("halt", loNote.Text)
        ' The event arguments refer to the same Exchange and Market objects that MarketData holds.
        Assert.Same(moHost.MarketData.Exchanges("CME"), loNote.Exchange)
        Assert.Same(moHost.MarketData.GetMarket("M1"), loNote.Market)
    End Sub

    <Fact>
    Public Sub ReconnectSubscribesContractFeedAndDepthAgain()
        Dim loContract As Contract = LoadMarkets()
        ' Both flags are set, and quote and trade subscriptions are each expected twice after the
        ' reconnect.
        loContract.Subscribe(True, True)
        moHost.MarketData.GetMarket("M1").DepthSubscribe(DepthBuffer.Small, DepthLevels.Level1)
        ' The callback does nothing and no result is ever sent, so this expiry request stays
        ' pending through the drop.
        loContract.GetMarkets(202612, StrategyType.None, Sub(e)
                                                         End Sub)
        ' Waiting for both messages makes sure they went out before the drop, so each count after
        ' the reconnect is exactly two.
        moPlatform.WaitFor(Of M.MsgMarketDepthSubscribe)()
        Dim lsRequestID As String = moPlatform.WaitFor(Of M.MsgMarketListRequest)().RequestID
        moPlatform.DropConnection()
        ' Only the second depth subscription is awaited; the quote and trade counts are read at
        ' once, relying on them being sent no later.
        Assert.True(TestPlatform.WaitUntil(Function() Sent(Of M.MsgMarketDepthSubscribe)().Length = 2, 10000))
        Assert.Equal(2, moPlatform.LoginCount)
        Assert.Equal(2, Sent(Of M.MsgContractQuoteSubscribe)().Count(Function(x) x.Subscribe))
        Assert.Equal(2, Sent(Of M.MsgContractTradeSubscribe)().Count(Function(x) x.Subscribe))
        ' A market list still unanswered is asked for again.
        Assert.Equal({lsRequestID, lsRequestID}, Sent(Of M.MsgMarketListRequest)().Select(Function(x) x.RequestID))
    End Sub

End Class
