Imports Xunit
Imports T4.Definitions

''' <summary> Subscribing to an account and following it, against the tests' platform helper. </summary>
Public Class AccountTests

    ''' <summary>
    ''' Adds one MsgUserAccount per ID to the canned login response, each with the account number
    ''' "N" plus its ID, and then logs in. Anything added earlier, such as the markets from
    ''' AddMarket, comes before the accounts in that response.
    ''' </summary>
    Private Shared Function LoginWith(ByVal poPlatform As TestPlatform, ParamArray ByVal paAccountIDs As String()) As Host
        For Each lsAccountID As String In paAccountIDs
            poPlatform.LoginResponse.Messages.Add(New Messages.MsgUserAccount With {.AccountID = lsAccountID, .Account = "N" & lsAccountID})
        Next
        Return poPlatform.Login()
    End Function

    ''' <summary> Bundles a market of CME and its currency's rate with the next login. </summary>
    Private Shared Sub AddMarket(ByVal poPlatform As TestPlatform, ByVal psMarketID As String, ByVal psCurrency As String, ByVal pdecRateToUSD As Decimal, Optional ByVal penType As ContractType = ContractType.FUTURE, Optional ByVal pdecPointValue As Decimal = 1)
        ' The currency message is added ahead of its market, so in the login response each market
        ' follows the rate of its currency. Every market here has the exchange CME and contract ES
        ' and differs only in psMarketID.
        poPlatform.LoginResponse.Messages.Add(New Messages.MsgAccountCurrency With {.Currency = psCurrency, .RateToUSD = pdecRateToUSD})
        poPlatform.LoginResponse.Messages.Add(New Messages.MsgMarketDetails With {.ExchangeID = "CME", .ContractID = "ES", .MarketID = psMarketID, .ContractType = penType, .Currency = psCurrency, .PointValue = pdecPointValue, .PriceDecimals = 2})
    End Sub

    ''' <summary>
    ''' Every account subscribe message the platform has received so far, unsubscribes included. The
    ''' tests count these to see whether the client subscribed again.
    ''' </summary>
    Private Shared Function Subscriptions(ByVal poPlatform As TestPlatform) As List(Of Messages.MsgAccountSubscribe)
        Return poPlatform.Received.OfType(Of Messages.MsgAccountSubscribe)().ToList()
    End Function

    <Fact>
    Public Sub SubscribeCallbackRunsAfterSync()
        Using loPlatform As New TestPlatform
            AddMarket(loPlatform, "M1", "USD", 1D)
            Using loHost As Host = LoginWith(loPlatform, "A1")
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loComplete As AccountCompleteEventArgs = Nothing
                loAccount.Subscribe(Sub(e) loComplete = e)
                ' The first subscription asks for the Updates buffer for this one account, with
                ' LastUpdate 0.
                Dim loSubscribe = loPlatform.WaitFor(Of Messages.MsgAccountSubscribe)()
                Assert.Equal(AccountBuffer.Updates, loSubscribe.Subscribe)
                Assert.Equal("A1", loSubscribe.Accounts.Single().AccountID)
                Assert.Equal(0L, loSubscribe.Accounts.Single().LastUpdate)

                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1001", .AccountName = "Main"})
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.Active, .Balance = 10000})
                loPlatform.Send(New Messages.MsgAccountPosition2 With {.AccountID = "A1", .MarketID = "M1", .Buys = 2, .AverageOpen = 100})
                ' The messages were sent in this order, so waiting for the position (Buys 2 gives
                ' Net 2) also covers the details and the update. The null check that follows then
                ' shows the callback waits for the sync, not just for data.
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Positions.Contains("M1") AndAlso loAccount.Positions("M1").Net = 2))
                Assert.Null(loComplete)
                Assert.Equal("1001", loAccount.AccountNumber)

                ' The sync ends the initial load. Only after it does the Subscribe callback run,
                ' with the same Account object, now Complete.
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loComplete IsNot Nothing))
                Assert.Same(loAccount, loComplete.Account)
                Assert.True(loComplete.Account.Complete)
                Assert.Equal(10000D, loComplete.Account.Balance)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DepthUpdatesUPLInUSDAndBinaryLongAddsOnlyGains()
        Using loPlatform As New TestPlatform
            ' M1 is a EUR future worth 50 per point at 1.5 USD per EUR. M2 is a USD binary worth 1
            ' per point.
            AddMarket(loPlatform, "M1", "EUR", 1.5D, ContractType.FUTURE, 50)
            AddMarket(loPlatform, "M2", "USD", 1D, ContractType.Binary)
            Using loHost As Host = LoginWith(loPlatform, "A1")
                Dim loAccount As Account = loHost.Accounts("A1")
                loAccount.Subscribe()
                ' Overall loss limits only: a zero day limit takes no part in the warning.
                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .LossLimit = 1000, .LossLimitPC = 10})
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.Active, .Balance = 10000, .RPL = -200, .Margin = 3000})
                loPlatform.Send(New Messages.MsgAccountPosition2 With {.AccountID = "A1", .MarketID = "M1", .Buys = 3, .Sells = 1, .AverageOpen = 100})
                loPlatform.Send(New Messages.MsgAccountPosition2 With {.AccountID = "A1", .MarketID = "M2", .Buys = 1, .AverageOpen = 60})
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                ' Holding a position in M1 makes the client subscribe to M1's depth, with the
                ' Small buffer and Level1 as asserted next.
                Dim loDepth = loPlatform.WaitFor(Of Messages.MsgMarketDepthSubscribe)(Function(m) m.MarketID = "M1")
                Assert.Equal({DepthBuffer.Small, DepthLevels.Level1}, {CType(loDepth.Buffer, DepthBuffer), CType(loDepth.Levels, DepthLevels)})

                ' M2's bid of 40 against a long opened at 60 gives its UPL of -20. M1 gets a bid
                ' of 101 and an offer of 101.25. Its expected UPL of 100 on a net long of 3 - 1 =
                ' 2 matches the bid; the offer would give 125.
                loPlatform.Send(New Messages.MsgMarketDepth With {.MarketID = "M2", .Bids = {40D}.ToList()})
                loPlatform.Send(New Messages.MsgMarketDepth With {.MarketID = "M1", .Bids = {101D}.ToList(), .Offers = {101.25D}.ToList()})
                ' Both UPLs must have moved off zero before the values are read. The expected
                ' available cash is 10000 balance - 3000 margin - 200 RPL + 150 UPL = 6950. The
                ' net loss of 50 is RPL -200 + UPL 150.
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Positions("M1").UPL <> 0 AndAlso loAccount.Positions("M2").UPL <> 0))
                ' M1: (101 - 100) * 2 * 50 = 100 EUR = 150 USD; the binary long's loss of 20 is left out.
                Assert.Equal({100D, -20D, 150D, 6950D}, {loAccount.Positions("M1").UPL, loAccount.Positions("M2").UPL, loAccount.UPL, loAccount.AvailableCash})
                ' A net loss of 50 against a limit of 1000 (and 10 % of 10000).
                Assert.Equal(5, loAccount.WarningLossLimit)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DayChangeRemovesFinishedOrdersOfItsMarketOnly()
        Using loPlatform As New TestPlatform
            AddMarket(loPlatform, "M1", "USD", 1D)
            AddMarket(loPlatform, "M2", "USD", 1D)
            Using loHost As Host = LoginWith(loPlatform, "A1")
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loRemoved As New Concurrent.ConcurrentQueue(Of String)
                AddHandler loAccount.OrderRemoved, Sub(e) loRemoved.Enqueue(String.Join(",", e.Orders.Select(Function(o) o.UniqueID)))
                ' Each entry is a market, a unique ID and a status. All three orders carry today's
                ' trade date, and only F1 and F2 are finished.
                For Each loOrder In {({"M1", "F1", OrderStatus.Finished}), ({"M1", "W1", OrderStatus.Working}), ({"M2", "F2", OrderStatus.Finished})}
                    Dim loUpdate As New Messages.MsgOrderUpdateMultiD With {.AccountID = "A1", .MarketID = loOrder(0)}
                    loUpdate.List.Add(New Messages.MsgOrderUpdateD With {.UniqueID = loOrder(1), .Status = loOrder(2), .TradeDate = Date.Today})
                    loPlatform.Send(loUpdate)
                Next
                ' F2 is the last order sent, so once it is held the day changes below act on all
                ' three orders.
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Orders.Contains("F2")))

                ' An order of the new trade date stays, unless the day change carries no date.
                loPlatform.Send(New Messages.MsgAccountDayChange With {.AccountID = "A1", .MarketID = "M1", .TradeDate = Date.Today})
                ' This tomorrow-dated change for M1 removes F1, which is dated today. The change
                ' before it, dated today, removes nothing, so the first OrderRemoved event lists
                ' F1 alone.
                loPlatform.Send(New Messages.MsgAccountDayChange With {.AccountID = "A1", .MarketID = "M1", .TradeDate = Date.Today.AddDays(1)})
                ' A day change with no trade date removes M2's finished order F2. The working W1
                ' in M1 stays through both M1 changes.
                loPlatform.Send(New Messages.MsgAccountDayChange With {.AccountID = "A1", .MarketID = "M2"})
                Assert.True(TestPlatform.WaitUntil(Function() loRemoved.Count = 2))
                ' There are two events, each listing one order: M1's removal first, then M2's.
                Assert.Equal({"F1", "F2"}, loRemoved.ToArray())
                Assert.True(loAccount.Orders.Contains("W1"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NotAccessibleStopsEventsAndDetailsResubscribe()
        Using loPlatform As New TestPlatform
            Using loHost As Host = LoginWith(loPlatform, "A1")
                Dim loAccount As Account = loHost.Accounts("A1")
                ' These count raised events. The NotAccessible update below is expected to be the
                ' only AccountUpdate raised. No AccountDetails should be raised until the account
                ' completes again.
                Dim liUpdates, liDetails As Integer
                AddHandler loAccount.AccountUpdate, Sub(e) liUpdates += 1
                AddHandler loAccount.AccountDetails, Sub(e) liDetails += 1
                loAccount.Subscribe()
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))

                ' A NotAccessible status takes the account out of Complete. This update still
                ' raises AccountUpdate once.
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.NotAccessible})
                Assert.True(TestPlatform.WaitUntil(Function() liUpdates = 1))
                Assert.False(loAccount.Complete)
                ' Updates and details raise nothing until the next completion.
                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1001"})
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.NotAccessible, .Balance = 5})
                ' The balance of 5 shows the second update was applied although no event was
                ' raised for it. The details sent before it raised nothing either.
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Balance = 5D))
                Assert.Equal({1, 0}, {liUpdates, liDetails})
                ' Details received while the account is not complete do not make the client
                ' subscribe again.
                Assert.Single(Subscriptions(loPlatform))

                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))
                ' Details that arrive after completion with a new account number make the client
                ' subscribe again, giving a second subscribe message. They raise AccountDetails
                ' once and leave the account not Complete until another sync.
                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1002"})
                Assert.True(TestPlatform.WaitUntil(Function() Subscriptions(loPlatform).Count = 2))
                Assert.Equal(1, liDetails)
                Assert.Equal("1002", loAccount.AccountNumber)
                Assert.False(loAccount.Complete)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectResubscribesAndUnsubscribeSendsNoBuffer()
        Using loPlatform As New TestPlatform
            Using loHost As Host = LoginWith(loPlatform, "A1", "A2")
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loStatuses As New Concurrent.ConcurrentQueue(Of AccountStatus)
                AddHandler loAccount.AccountUpdate, Sub(e) loStatuses.Enqueue(e.Account.Status)
                loAccount.Subscribe()
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))

                ' Dropping the connection makes the client log in again (LoginCount 2) and
                ' resubscribe. Reconnecting can take longer, hence the 10-second wait.
                loPlatform.DropConnection()
                Assert.True(TestPlatform.WaitUntil(Function() Subscriptions(loPlatform).Count = 2, 10000))
                Assert.Equal(2, loPlatform.LoginCount)
                ' Only A1 was subscribed, so both subscribe messages name A1 alone, though A2 is
                ' also held.
                Assert.All(Subscriptions(loPlatform), Sub(m) Assert.Equal("A1", m.Accounts.Single().AccountID))
                ' During the reconnect, AccountUpdate reports A1 as NotInitialized, and A1 stays
                ' not Complete until a new sync.
                Assert.Contains(AccountStatus.NotInitialized, loStatuses)
                Assert.False(loAccount.Complete)

                loAccount.Unsubscribe()
                ' An unsubscribe is a subscribe message with the None buffer for this account,
                ' with LastUpdate 0.
                Dim loUnsubscribe = loPlatform.WaitFor(Of Messages.MsgAccountSubscribe)(Function(m) m.Subscribe = AccountBuffer.None)
                Assert.Equal({"A1", "0"}, {loUnsubscribe.Accounts.Single().AccountID, loUnsubscribe.Accounts.Single().LastUpdate.ToString()})
                Assert.False(loAccount.Subscribed)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MessagesForAccountsNotHeldAreDropped()
        Using loPlatform As New TestPlatform
            ' Processed in one batch before the user's account: a failure would lose the account.
            loPlatform.LoginResponse.Messages.Add(New Messages.MsgAccountUpdate3 With {.Balance = 1})
            loPlatform.LoginResponse.Messages.Add(New Messages.MsgAccountDetails With {.AccountID = "X"})
            Using loHost As Host = LoginWith(loPlatform, "A1")
                ' The details for X create no account, and the update without an account ID is
                ' ignored. Only A1, from the login response, is held.
                Assert.Equal(1, loHost.Accounts.Count)
                Assert.Null(loHost.Accounts("X"))

                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loResponse As OrderMarginInquiryResponseEventArgs = Nothing
                Dim loNotify As AccountNotifyEventArgs = Nothing
                AddHandler loAccount.OrderMarginInquiryResponse, Sub(e) loResponse = e
                AddHandler loAccount.AccountNotify, Sub(e) loNotify = e
                ' This margin response for X, an account not held, must not reach A1's handler.
                ' A1's own response, with margin 250, is the one asserted.
                loPlatform.Send(New Messages.MsgOrderMarginInquiryResponse With {.AccountID = "X", .Margin = 1})
                loPlatform.Send(New Messages.MsgOrderMarginInquiryResponse With {.AccountID = "A1", .MarginInquiryRequestID = "R1", .Margin = 250})
                ' The notify text and the Important flag are expected to pass unchanged to the
                ' AccountNotify event.
                loPlatform.Send(New Messages.MsgAccountNotify With {.AccountID = "A1", .Text = "Margin call", .Important = True})
                Assert.True(TestPlatform.WaitUntil(Function() loResponse IsNot Nothing AndAlso loNotify IsNot Nothing))
                Assert.Equal(250D, loResponse.Response.Margin)
                Assert.Equal({"Margin call", "True"}, {loNotify.Text, loNotify.Important.ToString()})
            End Using
        End Using
    End Sub

End Class
