Imports Xunit
Imports T4.Definitions

''' <summary> Subscribing to an account and following it, against the tests' platform helper. </summary>
Public Class AccountTests

    Private Shared Function LoginWith(ByVal poPlatform As TestPlatform, ParamArray ByVal paAccountIDs As String()) As Host
        For Each lsAccountID As String In paAccountIDs
            poPlatform.LoginResponse.Messages.Add(New Messages.MsgUserAccount With {.AccountID = lsAccountID, .Account = "N" & lsAccountID})
        Next
        Return poPlatform.Login()
    End Function

    Private Shared Function Subscriptions(ByVal poPlatform As TestPlatform) As List(Of Messages.MsgAccountSubscribe)
        Return poPlatform.Received.OfType(Of Messages.MsgAccountSubscribe)().ToList()
    End Function

    <Fact>
    Public Sub SubscribeCallbackRunsAfterSync()
        Using loPlatform As New TestPlatform
            Dim loHost As Host = LoginWith(loPlatform, "A1")
            Try
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loComplete As AccountCompleteEventArgs = Nothing
                loAccount.Subscribe(Sub(e) loComplete = e)
                Dim loSubscribe = loPlatform.WaitFor(Of Messages.MsgAccountSubscribe)()
                Assert.Equal(AccountBuffer.Updates, loSubscribe.Subscribe)
                Assert.Equal("A1", loSubscribe.Accounts.Single().AccountID)
                Assert.Equal(0L, loSubscribe.Accounts.Single().LastUpdate)

                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1001", .AccountName = "Main"})
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.Active, .Balance = 10000})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Balance = 10000D))
                Assert.Null(loComplete)
                Assert.Equal("1001", loAccount.AccountNumber)

                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loComplete IsNot Nothing))
                Assert.Same(loAccount, loComplete.Account)
                Assert.True(loComplete.Account.Complete)
                Assert.Equal(10000D, loComplete.Account.Balance)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub NotAccessibleStopsEventsAndDetailsResubscribe()
        Using loPlatform As New TestPlatform
            Dim loHost As Host = LoginWith(loPlatform, "A1")
            Try
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim liUpdates, liDetails As Integer
                AddHandler loAccount.AccountUpdate, Sub(e) liUpdates += 1
                AddHandler loAccount.AccountDetails, Sub(e) liDetails += 1
                loAccount.Subscribe()
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))

                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.NotAccessible})
                Assert.True(TestPlatform.WaitUntil(Function() liUpdates = 1))
                Assert.False(loAccount.Complete)
                ' Updates and details raise nothing until the next completion.
                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1001"})
                loPlatform.Send(New Messages.MsgAccountUpdate3 With {.AccountID = "A1", .Status = AccountStatus.NotAccessible, .Balance = 5})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Balance = 5D))
                Assert.Equal({1, 0}, {liUpdates, liDetails})
                Assert.Single(Subscriptions(loPlatform))

                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))
                loPlatform.Send(New Messages.MsgAccountDetails With {.AccountID = "A1", .Account = "1002"})
                Assert.True(TestPlatform.WaitUntil(Function() Subscriptions(loPlatform).Count = 2))
                Assert.Equal(1, liDetails)
                Assert.Equal("1002", loAccount.AccountNumber)
                Assert.False(loAccount.Complete)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReconnectResubscribesAndUnsubscribeSendsNoBuffer()
        Using loPlatform As New TestPlatform
            Dim loHost As Host = LoginWith(loPlatform, "A1", "A2")
            Try
                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loStatuses As New Concurrent.ConcurrentQueue(Of AccountStatus)
                AddHandler loAccount.AccountUpdate, Sub(e) loStatuses.Enqueue(e.Account.Status)
                loAccount.Subscribe()
                loPlatform.Send(New Messages.MsgAccountSync With {.AccountID = "A1"})
                Assert.True(TestPlatform.WaitUntil(Function() loAccount.Complete))

                loPlatform.DropConnection()
                Assert.True(TestPlatform.WaitUntil(Function() Subscriptions(loPlatform).Count = 2, 10000))
                Assert.Equal(2, loPlatform.LoginCount)
                Assert.All(Subscriptions(loPlatform), Sub(m) Assert.Equal("A1", m.Accounts.Single().AccountID))
                Assert.Contains(AccountStatus.NotInitialized, loStatuses)
                Assert.False(loAccount.Complete)

                loAccount.Unsubscribe()
                Dim loUnsubscribe = loPlatform.WaitFor(Of Messages.MsgAccountSubscribe)(Function(m) m.Subscribe = AccountBuffer.None)
                Assert.Equal({"A1", "0"}, {loUnsubscribe.Accounts.Single().AccountID, loUnsubscribe.Accounts.Single().LastUpdate.ToString()})
                Assert.False(loAccount.Subscribed)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MessagesForAccountsNotHeldAreDropped()
        Using loPlatform As New TestPlatform
            ' Processed in one batch before the user's account: a failure would lose the account.
            loPlatform.LoginResponse.Messages.Add(New Messages.MsgAccountUpdate3 With {.Balance = 1})
            loPlatform.LoginResponse.Messages.Add(New Messages.MsgAccountDetails With {.AccountID = "X"})
            Dim loHost As Host = LoginWith(loPlatform, "A1")
            Try
                Assert.Equal(1, loHost.Accounts.Count)
                Assert.Null(loHost.Accounts("X"))

                Dim loAccount As Account = loHost.Accounts("A1")
                Dim loResponse As OrderMarginInquiryResponseEventArgs = Nothing
                AddHandler loAccount.OrderMarginInquiryResponse, Sub(e) loResponse = e
                loPlatform.Send(New Messages.MsgOrderMarginInquiryResponse With {.AccountID = "X", .Margin = 1})
                loPlatform.Send(New Messages.MsgOrderMarginInquiryResponse With {.AccountID = "A1", .MarginInquiryRequestID = "R1", .Margin = 250})
                Assert.True(TestPlatform.WaitUntil(Function() loResponse IsNot Nothing))
                Assert.Equal(250D, loResponse.Response.Margin)
            Finally
                loHost.Dispose()
            End Try
        End Using
    End Sub

End Class
