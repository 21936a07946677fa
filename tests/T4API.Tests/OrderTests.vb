Imports System.Collections.Concurrent
Imports Xunit
Imports M = T4.Messages

''' <summary> Orders through a logged-in Host: submit, margin inquiry, revise, pull, the platform's updates, fills and legs. </summary>
Public Class OrderTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates an instance per test, and Start sets moHost, moAccount and moMarket.
    ''' </summary>
    Private ReadOnly moPlatform As New TestPlatform
    Private moHost As Host
    Private moAccount As Account
    Private moMarket As Market

    Public Sub Dispose() Implements IDisposable.Dispose
        If moHost IsNot Nothing Then moHost.Dispose()
        moPlatform.Dispose()
    End Sub

    ''' <summary> Logs in with accounts A1 and A2, the markets M1 and M2 of CME and the spread S1 (M1 bought, M2 sold); subscribes A1. </summary>
    Private Sub Start(Optional ByVal pbComplete As Boolean = True)
        ' Account and AccountID get the same value, so each account is named A1 or A2 either way.
        For Each lsAccountID As String In {"A1", "A2"}
            moPlatform.LoginResponse.Messages.Add(New M.MsgUserAccount With {.AccountID = lsAccountID, .Account = lsAccountID})
        Next
        For Each lsMarketID As String In {"M1", "M2", "S1"}
            Dim loDetails As New M.MsgMarketDetails With {.ExchangeID = "CME", .ContractID = "ES", .MarketID = lsMarketID, .Currency = "USD", .PointValue = 50, .PriceDecimals = 2}
            ' Only S1 gets legs, so its fills are reported per leg, with M1 as leg 0 and M2 as leg
            ' 1.
            If lsMarketID = "S1" Then
                loDetails.Legs.Add(0, "M1", 0, 1, "", "", "", Nothing, 1)
                loDetails.Legs.Add(1, "M2", 0, -1, "", "", "", Nothing, 1)
            End If
            moPlatform.LoginResponse.Messages.Add(loDetails)
        Next
        moHost = moPlatform.Login()
        moMarket = moHost.MarketData.GetMarket("M1")
        ' Start(False) skips the sync and leaves A1 incomplete, which
        ' FailureIsRaisedBeforeCompletion depends on.
        moAccount = Subscribe("A1", pbComplete)
    End Sub

    Private Function Subscribe(ByVal psAccountID As String, ByVal pbComplete As Boolean) As Account
        Dim loAccount As Account = moHost.Accounts(psAccountID)
        loAccount.Subscribe()
        ' The sync is sent only after the platform has seen this account's subscribe, so it
        ' answers that subscription.
        moPlatform.WaitFor(Of M.MsgAccountSubscribe)(Function(x) x.Accounts(0).AccountID = psAccountID)
        If pbComplete Then
            ' The account sync is what turns Complete to True.
            moPlatform.Send(New M.MsgAccountSync With {.AccountID = psAccountID})
            Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))
        End If
        Return loAccount
    End Function

    Private Function Submissions() As M.MsgOrderSubmission2()
        Return moPlatform.Received.OfType(Of M.MsgOrderSubmission2)().ToArray()
    End Function

    ''' <summary> The platform's full update of the order with its current values. </summary>
    Private Shared Function FullUpdate(ByVal poOrder As Order, ByVal penStatus As OrderStatus) As M.MsgOrderUpdateD
        ' Copies the order's own values so that the update changes only the status. WorkingVolume
        ' equals CurrentVolume, so nothing counts as filled.
        Return New M.MsgOrderUpdateD With {.UniqueID = poOrder.UniqueID, .Time = Date.Now, .TradeDate = Date.Today, .Status = penStatus,
            .BuySell = poOrder.BuySell, .PriceType = poOrder.PriceType, .CurrentVolume = poOrder.CurrentVolume, .WorkingVolume = poOrder.CurrentVolume,
            .CurrentLimitPrice = poOrder.CurrentLimitPrice, .CurrentStopPrice = poOrder.CurrentStopPrice, .TrailPrice = poOrder.TrailPrice, .CurrentMaxShow = poOrder.CurrentMaxShow}
    End Function

    Private Sub SendUpdates(ByVal psMarketID As String, ByVal ParamArray paItems As M.MsgOrderUpdateBaseD())
        ' Always goes out for account A1. Any number of update items are wrapped in one multi
        ' message for one market.
        Dim loMessage As New M.MsgOrderUpdateMultiD With {.AccountID = "A1", .MarketID = psMarketID}
        loMessage.List.AddRange(paItems)
        moPlatform.Send(loMessage)
    End Sub

    Private Function Working(ByVal poOrder As Order) As Order
        ' Sends a full Working update and waits for the status, so the order is no longer pending
        ' when the test goes on.
        SendUpdates(poOrder.Market.MarketID, FullUpdate(poOrder, OrderStatus.Working))
        Assert.True(TestPlatform.WaitUntil(Function() poOrder.Status = OrderStatus.Working))
        Return poOrder
    End Function

    ''' <summary> What the library has sent of type T, once a marker submission sent after it has arrived. </summary>
    Private Function SentSoFar(Of T As M.Message)() As T()
        ' A market buy on M2 is submitted as a marker. Once the platform has it, everything the
        ' library sent earlier has arrived too, so a missing message can be asserted. When T is
        ' MsgOrderSubmission2, the marker is among the results.
        Dim lsMarker As String = moHost.SubmitOrder(moAccount, moHost.MarketData.GetMarket("M2"), BuySell.Buy, PriceType.Market, 1, Nothing).UniqueID
        moPlatform.WaitFor(Of M.MsgOrderSubmission2)(Function(x) x.Orders(0).UniqueID = lsMarker)
        Return moPlatform.Received.OfType(Of T)().ToArray()
    End Function

    <Fact>
    Public Sub SubmitOrderSendsTheOrderAndRaisesOrderUpdate()
        Start()
        Dim loUpdates As New ConcurrentQueue(Of OrderUpdateEventArgs)
        AddHandler moAccount.OrderUpdate, Sub(e) loUpdates.Enqueue(e)
        Dim loOrder As Order = moHost.SubmitOrder(moAccount, moMarket, BuySell.Sell, PriceType.Limit, 3, 100.25D)

        Dim loMessage = moPlatform.WaitFor(Of M.MsgOrderSubmission2)()
        Dim loEntry = loMessage.Orders.Single()
        Assert.Equal({"A1", "M1", "CME", loOrder.UniqueID, "trader"}, {loMessage.AccountID, loMessage.MarketID, loMessage.ExchangeID, loEntry.UniqueID, loEntry.Username})
        ' Sell goes out as -1, alongside the price type and the volume of 3.
        Assert.Equal({-1, PriceType.Limit, 3}, {loEntry.BuySell, loEntry.PriceType, loEntry.Volume})
        Assert.Equal(100.25D, loEntry.LimitPrice)
        ' The order is in the account and announced through one OrderUpdate before the platform
        ' answers.
        Assert.Same(loOrder, moAccount.Orders(loOrder.UniqueID))
        Assert.Same(loOrder, loUpdates.Single().Orders.Single())
        ' IsWorking is already True although no update has arrived.
        Assert.True(loOrder.IsWorking)
    End Sub

    <Fact>
    Public Sub BatchSplitsAtSixteenOrdersAndRaisesOneOrderUpdatePerAccount()
        Start()
        Dim loAccount2 As Account = Subscribe("A2", True)
        Dim loCounts As New ConcurrentDictionary(Of String, Integer)
        For Each loAccount In {moAccount, loAccount2}
            AddHandler loAccount.OrderUpdate, Sub(e) loCounts.AddOrUpdate(e.Account.AccountID & ":" & e.Orders.Count, 1, Function(k, v) v + 1)
        Next
        Dim loBatch As OrderSubmissionBatch = moHost.GetOrderSubmission()
        For liLoop As Integer = 1 To 20
            loBatch.Add(moAccount, moMarket, BuySell.Buy, PriceType.Limit, 1, 100D)
        Next
        loBatch.Add(loAccount2, moMarket, BuySell.Buy, PriceType.Market, 1, Nothing)

        ' Send returns all 21 orders, each with its own UniqueID.
        Assert.Equal(21, loBatch.Send().Select(Function(o) o.UniqueID).Distinct().Count())
        Assert.True(TestPlatform.WaitUntil(Function() Submissions().Length = 3))
        ' A1's 20 orders go out as one message of 16 and one of 4, and A2's order goes in a
        ' message of its own. Sorted as strings, A1:16 comes before A1:4.
        Assert.Equal({"A1:16", "A1:4", "A2:1"}, Submissions().Select(Function(x) x.AccountID & ":" & x.Count).OrderBy(Function(s) s))
        ' Each account raised one OrderUpdate covering all of its orders, 20 for A1 and 1 for A2,
        ' and each key was counted once.
        Assert.Equal({"A1:20", "A2:1"}, loCounts.Keys.OrderBy(Function(s) s))
        Assert.Equal({1, 1}, loCounts.Values)
    End Sub

    <Fact>
    Public Sub LinkedBatchSendsLaterOrdersContingentAndRefusesAnotherMarket()
        Start()
        Dim loBatch As OrderSubmissionBatch = moHost.GetOrderSubmission(OrderLink.OneCancelsOther)
        ' This overload sets the first order's activation to Contingent.
        loBatch.Add(moAccount, moMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, 99D, Nothing, "", Nothing, ActivationType.Contingent, Nothing)
        loBatch.Add(moAccount, moMarket, BuySell.Sell, PriceType.Limit, 1, 101D)
        ' A linked batch refuses an order for another market with ArgumentException, and that
        ' order is not added.
        Assert.Throws(Of ArgumentException)(Sub() loBatch.Add(moAccount, moHost.MarketData.GetMarket("M2"), BuySell.Sell, PriceType.Limit, 1, 101D))
        Dim loOrders As List(Of Order) = loBatch.Send()

        Dim loMessage = moPlatform.WaitFor(Of M.MsgOrderSubmission2)()
        Assert.Equal(OrderLink.OneCancelsOther, loMessage.OrderLink)
        ' A leading Contingent order goes as Immediate for this submission and stays Contingent itself.
        Assert.Equal("Immediate Contingent", String.Join(" ", loMessage.Orders.Select(Function(x) x.ActivationType)))
        ' The second order never had an activation set, so it keeps Unknown, although the message
        ' carried it as Contingent.
        Assert.Equal("Contingent Unknown", String.Join(" ", loOrders.Select(Function(o) o.ActivationType)))
    End Sub

    <Fact>
    Public Sub MarginInquiryIsMarkedAndKeepsItsOrdersOut()
        Start()
        Dim liUpdates As Integer
        AddHandler moAccount.OrderUpdate, Sub(e) liUpdates += 1
        Dim loBatch As OrderSubmissionBatch = moHost.GetMarginInquiryRequest()
        loBatch.Add(moAccount, moMarket, BuySell.Buy, PriceType.Limit, 1, 100D)
        loBatch.Send()
        ' Checked straight after Send: a margin inquiry raises no OrderUpdate.
        Assert.Equal(0, liUpdates)

        Dim loMessage = moPlatform.WaitFor(Of M.MsgOrderSubmission2)()
        Assert.True(loMessage.MarginInquiry)
        ' The batch makes its own request ID, and the message carries the same one.
        Assert.NotEmpty(loBatch.MarginInquiryRequestID)
        Assert.Equal(loBatch.MarginInquiryRequestID, loMessage.MarginInquiryRequestID)
        ' The inquiry's order is not added to the account.
        Assert.Equal(0, moAccount.Orders.Count)
    End Sub

    <Fact>
    Public Sub UpdateMakesTheOrderWorkingAndFillsRaiseTradesAndLegs()
        Start()
        Dim loTrades As New ConcurrentQueue(Of Trade)
        Dim loLegs As New ConcurrentQueue(Of TradeLeg)
        AddHandler moAccount.OrderTrade, Sub(e) e.Trades.ForEach(AddressOf loTrades.Enqueue)
        AddHandler moAccount.OrderTradeLeg, Sub(e) e.TradeLegs.ForEach(AddressOf loLegs.Enqueue)
        ' A buy of 2 on the spread S1 at 1.5, made working first so that the fills land on a
        ' working order.
        Dim loOrder As Order = Working(moHost.SubmitOrder(moAccount, moHost.MarketData.GetMarket("S1"), BuySell.Buy, PriceType.Limit, 2, 1.5D))

        Dim loFill As New M.MsgOrderUpdateD.Trade With {.Volume = 1, .Price = 1.5D}
        ' One message carries a fill of 1 at 1.5 and then one fill per leg. M2's leg has volume
        ' -1.
        SendUpdates("S1", New M.MsgOrderUpdateTradeD With {.UniqueID = loOrder.UniqueID, .Status = OrderStatus.Working, .WorkingVolume = 1, .TotalFillVolume = 1, .Trade = loFill},
                    New M.MsgOrderUpdateTradeLegD With {.UniqueID = loOrder.UniqueID, .TradeLeg = New M.MsgOrderUpdateD.TradeLeg With {.LegIndex = 0, .Volume = 1, .Price = 4200.5D}},
                    New M.MsgOrderUpdateTradeLegD With {.UniqueID = loOrder.UniqueID, .TradeLeg = New M.MsgOrderUpdateD.TradeLeg With {.LegIndex = 1, .Volume = -1, .Price = 4199D}})
        ' The legs come last in the message, so once both are in, the trade has been raised too.
        Assert.True(TestPlatform.WaitUntil(Function() loLegs.Count = 2))
        Dim loTrade As Trade = loTrades.Single()
        ' The trade ID is the order's UniqueID followed by _0_T for fill index 0. ToString gives
        ' volume@price to two decimals, matching PriceDecimals 2.
        Assert.Equal({loOrder.UniqueID & "_0_T", "1@1.50"}, {loTrade.TradeID, loTrade.ToString()})
        ' With 1 of 2 filled, 1 is left working.
        Assert.Equal({1, 1}, {loOrder.TotalFillVolume, loOrder.WorkingVolume})
        ' Leg trade IDs add the leg index and _TL after the UniqueID and an underscore. BuySell
        ' follows the sign of the leg volume, so -1 reads as Sell.
        Assert.Equal({"0_TL:M1:Buy:1@4200.50", "1_TL:M2:Sell:-1@4199.00"}, loLegs.Select(Function(l) String.Format("{0}:{1}:{2}:{3}", l.TradeID.Substring(loOrder.UniqueID.Length + 1), l.Leg.Market.MarketID, l.BuySell, l)))

        ' A full update lists every fill so far: only the ones the order does not hold are new.
        Dim loUpdate As M.MsgOrderUpdateD = FullUpdate(loOrder, OrderStatus.Finished)
        ' The first fill repeats the one already held, so only the 1.75 fill is new. That raises
        ' one more trade, two in all.
        loUpdate.Trades.AddRange({loFill, New M.MsgOrderUpdateD.Trade With {.Volume = 1, .Price = 1.75D}})
        SendUpdates("S1", loUpdate)
        Assert.True(TestPlatform.WaitUntil(Function() loTrades.Count = 2))
        Assert.Equal({0, 1}, loOrder.Trades.Select(Function(t) t.Index))
        Assert.Equal({1.5D, 1.75D}, loOrder.Trades.Select(Function(t) t.Price))
        ' The Finished status ends IsWorking.
        Assert.False(loOrder.IsWorking)
    End Sub

    <Fact>
    Public Sub PerformanceIsSentOnTheFirstAnswerAndRaisedOnlyWhenItChanges()
        Start()
        Dim liRaised As Integer
        AddHandler moAccount.OrderPerformance, Sub(e) liRaised += 1
        Dim loOrder As Order = moHost.SubmitOrder(moAccount, moMarket, BuySell.Buy, PriceType.Market, 1, Nothing)
        ' Two answers come for the order in one message, a full update and then a status update.
        ' The performance report is expected to be sent for the first.
        SendUpdates("M1", FullUpdate(loOrder, OrderStatus.Working), New M.MsgOrderUpdateStatusD With {.UniqueID = loOrder.UniqueID, .Status = OrderStatus.Working})

        Dim loSent = moPlatform.WaitFor(Of M.MsgOrderPerformance3)()
        Assert.Equal(loOrder.UniqueID, loSent.Orders.Single().UniqueID)
        ' The client latency sent is positive and equals the value the order holds.
        Assert.True(loSent(0).ClientLatency > 0 AndAlso loSent(0).ClientLatency = loOrder.ClientLatency)
        ' Server latencies of 12.5, 12.5 and 20 are sent. The repeat changes nothing, so
        ' OrderPerformance is raised twice, and the order ends at 20.
        For Each ldecLatency As Decimal In {12.5D, 12.5D, 20D}
            Dim loAnswer As New M.MsgOrderPerformance3 With {.AccountID = "A1", .MarketID = "M1"}
            loAnswer.Orders.Add(New M.MsgOrderPerformance3.Order With {.UniqueID = loOrder.UniqueID, .ServerLatency = ldecLatency})
            moPlatform.Send(loAnswer)
        Next
        ' The Finished update follows the performance answers, so once it is handled they have
        ' been handled too.
        SendUpdates("M1", New M.MsgOrderUpdateStatusD With {.UniqueID = loOrder.UniqueID, .Status = OrderStatus.Finished})
        Assert.True(TestPlatform.WaitUntil(Function() loOrder.Status = OrderStatus.Finished))
        Assert.Equal({2D, 20D}, {liRaised, loOrder.ServerLatency})
    End Sub

    <Fact>
    Public Sub ReviseKeepsTheOtherValuesAndIsRefusedWhilePendingOrFinished()
        Start()
        ' The stop 99, trail 0.5 and max show 2 set here are the values the revision is checked to
        ' keep.
        Dim loOrder As Order = Working(moHost.SubmitOrder(moAccount, moMarket, BuySell.Buy, PriceType.StopLimit, TimeType.Normal, 5, 100D, 99D, "t", 0.5D, ActivationType.Immediate, Nothing, 2, 0))
        ' The first revision is sent and becomes pending. The second, made while it is pending, is
        ' refused and never sent.
        moHost.ReviseOrder(loOrder, 7, 101D)
        moHost.ReviseOrder(loOrder, 8, 102D)
        moPlatform.WaitFor(Of M.MsgOrderRevision2)()
        ' CurrentVolume stays at 5 until the platform reports the revision.
        Assert.Equal(5, loOrder.CurrentVolume)
        ' The update finishes the order with the revised volume 7 and limit 101.
        SendUpdates("M1", New M.MsgOrderUpdateStatusD With {.UniqueID = loOrder.UniqueID, .Status = OrderStatus.Finished, .CurrentVolume = 7, .CurrentLimitPrice = 101D})
        Assert.True(TestPlatform.WaitUntil(Function() loOrder.Status = OrderStatus.Finished))
        Assert.Equal(7, loOrder.CurrentVolume)
        ' A finished order cannot be revised, so no further revision goes out.
        moHost.ReviseOrder(loOrder, 9, 103D)

        ' Only one revision reached the platform: 7 at 101, with the other values kept.
        Dim loEntry = SentSoFar(Of M.MsgOrderRevision2)().Single().Orders.Single()
        Assert.Equal({7, 2}, {loEntry.Volume, loEntry.MaxShow})
        Assert.Equal(New Decimal?() {101D, 99D, 0.5D}, {loEntry.LimitPrice, loEntry.StopPrice, loEntry.TrailPrice})
    End Sub

    <Fact>
    Public Sub PullIsSentOnceAndRefusedWhilePending()
        Start()
        Dim loOrder As Order = moHost.SubmitOrder(moAccount, moMarket, BuySell.Buy, PriceType.Limit, 1, 100D)
        ' Pulling while the order is still pending is refused and sends nothing.
        moHost.PullOrder(loOrder)
        Working(loOrder)
        ' The first pull after Working is sent. The second is refused while that pull is pending,
        ' which leaves one pull message.
        moHost.PullOrder(loOrder)
        moHost.PullOrder(loOrder)
        Assert.Equal(loOrder.UniqueID, SentSoFar(Of M.MsgOrderPull2)().Single().Orders.Single().UniqueID)
    End Sub

    <Fact>
    Public Sub FailureIsRaisedBeforeCompletion()
        Start(False)
        Dim loUpdates As New ConcurrentQueue(Of OrderUpdateEventArgs)
        AddHandler moAccount.OrderUpdate, Sub(e) loUpdates.Enqueue(e)
        ' An order from the previous trade date with one history item arrives before the sync, as
        ' a known order.
        Dim loKnown As New M.MsgOrderUpdateD With {.UniqueID = "X1", .Status = OrderStatus.Working, .TradeDate = Date.Today.AddDays(-1), .CurrentVolume = 2}
        loKnown.History.Add(New M.MsgOrderHistoryItem2 With {.Status = OrderStatus.Working, .WorkingVolume = 2})
        SendUpdates("M1", loKnown)
        ' A failed update then rejects that same order with a detail text.
        SendUpdates("M1", New M.MsgOrderUpdateFailedD With {.UniqueID = "X1", .Status = OrderStatus.Rejected, .StatusDetail = "Refused"})
        moPlatform.Send(New M.MsgAccountSync With {.AccountID = "A1"})

        ' Before completion only the batch with the failure is raised.
        Assert.True(TestPlatform.WaitUntil(Function() moAccount.Complete))
        ' The single OrderUpdate carries X1 with the rejected status and its text, plus the one
        ' history item from the earlier update.
        Dim loOrder As Order = loUpdates.Single().Orders.Single()
        Assert.Equal({"X1", "Refused", "Rejected", "1", "2"}, {loOrder.UniqueID, loOrder.StatusDetail, loOrder.Status.ToString(), loOrder.History.Count.ToString(), loOrder.History(0).WorkingVolume.ToString()})
    End Sub

End Class
