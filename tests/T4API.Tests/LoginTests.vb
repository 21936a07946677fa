Imports Xunit

''' <summary> Logging in through New Host, against the tests' platform helper. </summary>
Public Class LoginTests

    <Fact>
    Public Sub LoginAcceptedGivesUserAccountsAndBrand()
        ' Each test builds its own TestPlatform in an outer Using, so its settings and counters
        ' start fresh. The Host is nested inside it and so is disposed first.
        Using loPlatform As New TestPlatform
            loPlatform.LoginResponse.BrandName = "Brand A"
            ' An account message put in the login response is expected to show up in Host.Accounts
            ' under its AccountID A1, with Account 1001 read back as AccountNumber.
            loPlatform.LoginResponse.Messages.Add(New Messages.MsgUserAccount With {.AccountID = "A1", .Account = "1001", .AccountName = "Main"})
            Using loHost As Host = loPlatform.Login("trader")
                Assert.Equal("U1", loHost.MasterUser.UserID)
                Dim loLogin = loPlatform.WaitFor(Of Messages.MsgLogin)()
                ' The platform must have received the login with exactly the values shown.
                ' Comparing two arrays checks all four fields, in this order, in one assert.
                Assert.Equal({"FIRM", "Tests 1.0", "trader", "secret"}, {loLogin.Firm, loLogin.AppName, loLogin.Username, loLogin.Password})
                ' Only the licence's form is checked here: it has to parse as a GUID.
                Assert.True(Guid.TryParse(loLogin.AppLicense, Nothing))
                Assert.Equal("1001", loHost.Accounts("A1").AccountNumber)
                Assert.True(loHost.Brand.Loaded)
                Assert.Equal("Brand A", loHost.Brand.BrandName)
                Assert.True(loHost.IsConnected)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginReachesLoginResponse()
        Using loPlatform As New TestPlatform
            loPlatform.LoginResponse.Result = LoginResult.InvalidAppLicense
            loPlatform.LoginResponse.Text = "The application licence was refused."
            ' The Host is built directly rather than through the helper, so the LoginResponse
            ' handler can be attached. Nothing after the constructor starts the login, yet a
            ' response still arrives, so the handler is attached right away and the result is
            ' polled for.
            Using loHost As New Host(APIServerType.Test, "Tests 1.0", Guid.NewGuid().ToString(), "FIRM", "trader", "secret")
                Dim loResult As LoginResponseEventArgs = Nothing
                AddHandler loHost.LoginResponse, Sub(e) loResult = e
                ' The event can arrive on another thread, so the result is polled with WaitUntil
                ' rather than asserted at once.
                Assert.True(TestPlatform.WaitUntil(Function() loResult IsNot Nothing))
                Assert.Equal(LoginResult.InvalidAppLicense, loResult.Result)
                Assert.Equal("The application licence was refused.", loResult.Text)
                ' After a refused login, the master user's UserID is an empty string, not Nothing.
                Assert.Equal("", loHost.MasterUser.UserID)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NewVersionRequiredConnectsNothing()
        Using loPlatform As New TestPlatform
            ' A minimum version of 99.0.0 is expected to make the host report NewVersionRequired
            ' instead of logging in.
            loPlatform.MinVersion = "99.0.0"
            Using loHost As New Host(APIServerType.Test, "Tests 1.0", Guid.NewGuid().ToString(), "FIRM", "trader", "secret")
                Dim loResult As LoginResponseEventArgs = Nothing
                AddHandler loHost.LoginResponse, Sub(e) loResult = e
                Assert.True(TestPlatform.WaitUntil(Function() loResult IsNot Nothing))
                Assert.Equal(LoginResult.NewVersionRequired, loResult.Result)
                ' A LoginCount of 0 shows that no login message reached the platform, and no
                ' server name was taken either.
                Assert.Equal(0, loPlatform.LoginCount)
                Assert.Equal("", loHost.ServerName)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DroppedConnectionIsReportedAndLoggedInAgain()
        Using loPlatform As New TestPlatform
            Using loHost As Host = loPlatform.Login()
                Dim loResults As New Concurrent.ConcurrentQueue(Of LoginResult)
                Dim lsReason As String = Nothing
                ' Every result is queued in arrival order, and the text of the disconnect result
                ' is kept, so both the order and the reason can be checked.
                AddHandler loHost.LoginResponse, Sub(e)
                                                     If e.Result = LoginResult.ServerDisconnected Then lsReason = e.Text
                                                     loResults.Enqueue(e.Result)
                                                 End Sub
                loPlatform.DropConnection()
                ' Reconnecting takes a disconnect plus a fresh login, so a larger wait bound of
                ' 10000 is passed. At least two results are awaited because more may follow.
                Assert.True(TestPlatform.WaitUntil(Function() loResults.Count >= 2, 10000))
                ' The drop is reported first and the fresh login succeeds next. The platform then
                ' counts two logins in all.
                Assert.Equal({LoginResult.ServerDisconnected, LoginResult.Success}, loResults.Take(2).ToArray())
                Assert.Equal(2, loPlatform.LoginCount)
                Assert.False(String.IsNullOrEmpty(lsReason))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BadLicenceOrNoConfigurationServiceThrows()
        ' A licence that is not a GUID fails to parse, which gives a FormatException.
        Assert.Throws(Of FormatException)(Function() New Host(APIServerType.Test, "Tests 1.0", "not a licence", "FIRM", "trader", "secret"))
        ' No TestPlatform exists in this test, so even a well-formed licence is expected to make
        ' construction fail with some exception.
        Assert.ThrowsAny(Of Exception)(Function() New Host(APIServerType.Test, "Tests 1.0", Guid.NewGuid().ToString(), "FIRM", "trader", "secret"))
    End Sub

End Class
