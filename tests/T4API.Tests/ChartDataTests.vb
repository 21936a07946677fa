Imports System.Net
Imports System.Threading
Imports Xunit
Imports M = T4.Messages

''' <summary> Trade date, trading schedule and chart data of a contract that the tests' platform sends. </summary>
Public Class ChartDataTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test and disposes it afterwards, so every
    ''' test gets its own platform.
    ''' </summary>
    Private ReadOnly moPlatform As New TestPlatform
    Private moHost As Host

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The Host is disposed before the platform. It is Nothing when a test failed before
        ' LoadContract logged in.
        If moHost IsNot Nothing Then moHost.Dispose()
        moPlatform.Dispose()
    End Sub

    ''' <summary> Logs in, has the platform send poDetails as the contract CME ES, and returns the Contract. </summary>
    Private Function LoadContract(ByVal poDetails As M.MsgContractDetails2) As Contract
        ' Logs in, fills in the exchange and contract IDs and an empty JSON object for the
        ' details, then waits until both the exchange CME and its contract ES are held.
        moHost = moPlatform.Login()
        poDetails.ExchangeID = "CME"
        poDetails.ContractID = "ES"
        poDetails.DetailsJSON = "{}"
        moPlatform.Send(poDetails)
        Assert.True(TestPlatform.WaitUntil(Function() moHost.MarketData.Exchanges("CME") IsNot Nothing AndAlso moHost.MarketData.Exchanges("CME").Contracts("ES") IsNot Nothing))
        Return moHost.MarketData.Exchanges("CME").Contracts("ES")
    End Function

    <Fact>
    Public Sub TradeDateChangesAtTheDayChangeTimeAndAtTheAlternateOnExceptionDates()
        ' The day changes at 17:00, moved to 12:00 on the two listed exception dates. Only the
        ' time of day of the 2000 dates counts.
        Dim loES As Contract = LoadContract(New M.MsgContractDetails2 With {.DayChangeTime = #1/1/2000 5:00:00 PM#, .DayChangeTimeExceptions = "2027-12-24, 2027-12-31", .DayChangeTimeAlt = #1/1/2000 12:00:00 PM#})
        ' At 16:59:59 the day has not changed yet; from 17:00 a moment belongs to the next trade
        ' date.
        Assert.Equal(#3/1/2027#, loES.GetTradeDate(#3/1/2027 4:59:59 PM#))
        Assert.Equal(#3/2/2027#, loES.GetTradeDate(#3/1/2027 5:00:00 PM#))
        ' 24 December is an exception date, so the change comes at noon.
        Assert.Equal(#12/24/2027#, loES.GetTradeDate(#12/24/2027 11:59:59 AM#))
        Assert.Equal(#12/25/2027#, loES.GetTradeDate(#12/24/2027 12:00:00 PM#))
        ' 31 December is also an exception, so 13:00 is already past its noon change and belongs
        ' to 1 January 2028.
        Assert.Equal(#1/1/2028#, loES.GetTradeDate(#12/31/2027 1:00:00 PM#))
        ' Without an argument, the trade date is taken from the Host's remote time.
        Assert.Equal(loES.GetTradeDate(moHost.RemoteTime), loES.GetTradeDate())
        ' A day change at midnight keeps every moment on its own date.
        Assert.Equal(#3/1/2027#, New TradeDate(#1/1/2000#, "", #1/1/2000#).GetTradeDate(#3/1/2027 11:59:59 PM#))
    End Sub

    <Fact>
    Public Sub TradingScheduleGivesItsSessionsAndWhetherAMomentFallsInOne()
        Dim loSchedule As TradingSchedule = LoadContract(New M.MsgContractDetails2 With {.TradingSchedule = "Sun 17:00-Mon 16:00; mon 17:00-Tue 16:00;Sat 22:00-Sun 01:00"}).TradingSchedule
        ' Opens are offsets into the week counted from Sunday: Sun 17:00 is 0 days 17 h, Mon is 1
        ' day, Sat is 6 days. The lowercase "mon" is accepted, and so is a separator with or
        ' without a space.
        Assert.Equal({New TimeSpan(0, 17, 0, 0), New TimeSpan(1, 17, 0, 0), New TimeSpan(6, 22, 0, 0)}, loSchedule.Sessions.Select(Function(s) s.Opens))
        ' Sun 01:00 closes at 0 days 1 h, before its Saturday open, so that session wraps over the
        ' end of the week.
        Assert.Equal({New TimeSpan(1, 16, 0, 0), New TimeSpan(2, 16, 0, 0), New TimeSpan(0, 1, 0, 0)}, loSchedule.Sessions.Select(Function(s) s.Closes))
        ' 2027-02-28 is a Sunday, 2027-03-06 a Saturday.
        Assert.True(loSchedule.IsInSession(#2/28/2027 5:00:00 PM#))
        ' A session's open is inside it and its close is not. Monday 16:00 closes the first
        ' session, and the second opens only at 17:00.
        Assert.False(loSchedule.IsInSession(#3/1/2027 4:00:00 PM#))
        Assert.True(loSchedule.IsInSession(#3/1/2027 6:00:00 PM#))
        Assert.True(loSchedule.IsInSession(#3/6/2027 11:00:00 PM#))
        ' 00:30 on Sunday is inside the wrapped Saturday session; 01:00 is its close and is
        ' outside.
        Assert.True(loSchedule.IsInSession(#3/7/2027 12:30:00 AM#))
        Assert.False(loSchedule.IsInSession(#3/7/2027 1:00:00 AM#))
        ' An empty schedule gives no sessions. A session without a close, or with an unknown day
        ' name, throws FormatException.
        Assert.Empty(New TradingSchedule("").Sessions)
        Assert.Throws(Of FormatException)(Function() New TradingSchedule("Sun 17:00"))
        Assert.Throws(Of FormatException)(Function() New TradingSchedule("Sux 17:00-Mon 16:00"))
    End Sub

    <Fact>
    Public Sub ChartDataRequestsAskTheChartDataServerAndCallBackOnce()
        Dim loES As Contract = LoadContract(New M.MsgContractDetails2)
        Dim loAsked As New Concurrent.ConcurrentQueue(Of String)
        Dim loAnswers As New Dictionary(Of String, String) From {
            {"/ChartData/Bars", "[{""MarketID"":""ES_H27"",""TradeDate"":""2027-03-01T00:00:00"",""Open"":5012.25,""High"":5018.75,""Low"":5008.0,""Close"":5011.5,""Volume"":33}]"},
            {"/ChartData/Trades", "[{""MarketID"":""ES_H27"",""TradeDate"":""2027-03-01T00:00:00"",""Time"":""2027-02-28T17:00:05"",""Price"":5012.25,""Volume"":3}]"},
            {"/ChartData/ActiveMarket", "{""MarketID"":""ES_M27""}"},
            {"/ChartData/MarketVolume", "{""ES_H27"":7,""ES_M27"":42}"}}
        ' Stands in for the chart-data server at the platform's chart-data address. It records
        ' each path with its query and answers with the canned JSON for that path.
        Dim loListener As New HttpListener
        loListener.Prefixes.Add(TestPlatform.ChartDataAddress & "/")
        loListener.Start()
        Call New Thread(Sub()
                            ' Closing the listener in Finally makes GetContext throw one of the
                            ' caught exceptions, which ends the loop and the thread.
                            Try
                                Do
                                    Dim loContext As HttpListenerContext = loListener.GetContext()
                                    loAsked.Enqueue(loContext.Request.Url.PathAndQuery)
                                    Dim laBody As Byte() = Text.Encoding.UTF8.GetBytes(loAnswers(loContext.Request.Url.AbsolutePath))
                                    loContext.Response.OutputStream.Write(laBody, 0, laBody.Length)
                                    loContext.Response.Close()
                                Loop
                            Catch ex As HttpListenerException
                            Catch ex As ObjectDisposedException
                            End Try
                        End Sub) With {.IsBackground = True}.Start()
        Try
            Dim loDone As New Concurrent.ConcurrentQueue(Of Object)
            ' Bars are requested with session start and end times; trades are requested without
            ' them, for one day.
            Dim loBars As IChartDataRequest = loES.BeginRequestChartData(#3/1/2027#, #3/2/2027#, #1/1/2000 5:00:00 PM#, #1/1/2000 4:00:00 PM#, ChartDataType.Bars, Sub(r) loDone.Enqueue(r))
            Dim loTrades As IChartDataRequest = loES.BeginRequestChartData(#3/1/2027#, #3/1/2027#, ChartDataType.Trades, Sub(r) loDone.Enqueue(r))
            Dim loActive As ActiveMarketRequest = loES.BeginRequestActiveMarket(#3/3/2027#, Sub(r) loDone.Enqueue(r))
            Dim loVolumes As ChartDataMarketVolumeRequest = loES.BeginRequestMarketTradeVolumeData(#3/3/2027#, Sub(r) loDone.Enqueue(r))
            ' Waits for four callbacks, then a little longer, so that a second callback from any
            ' request would show in the count.
            Assert.True(TestPlatform.WaitUntil(Function() loDone.Count >= 4, 15000))
            Thread.Sleep(200)
            Assert.Equal(4, loDone.Count)
            ' Each callback hands back its own request object, and each of the four arrives once.
            Assert.True(New HashSet(Of Object)(loDone).SetEquals({loBars, loTrades, loActive, loVolumes}))

            Assert.Equal({5012.25D, 5018.75D, 5008D, 5011.5D, 33D}, {loBars.Bars(0).Open, loBars.Bars(0).High, loBars.Bars(0).Low, loBars.Bars(0).Close, loBars.Bars(0).Volume})
            ' A Bars request fills Bars only.
            Assert.Null(loBars.Trades)
            Assert.Equal(#2/28/2027 5:00:05 PM#, loTrades.Trades.Single().Time)
            Assert.Equal("ES_M27", loActive.MarketID)
            Assert.Equal(42, loVolumes.Volumes("ES_M27"))
            ' The four requests may reach the server in any order, so their paths are sorted
            ' ordinally. Dates go out as yyyy-MM-dd and times as HH:mm:ss, with starttime and
            ' endtime only on the bars request that gave them.
            Assert.Equal({"/ChartData/ActiveMarket?exchange=CME&contract=ES&tradedate=2027-03-03",
                          "/ChartData/Bars?exchange=CME&contract=ES&start=2027-03-01&end=2027-03-02&starttime=17:00:00&endtime=16:00:00",
                          "/ChartData/MarketVolume?exchange=CME&contract=ES&tradedate=2027-03-03",
                          "/ChartData/Trades?exchange=CME&contract=ES&start=2027-03-01&end=2027-03-01"}, loAsked.OrderBy(Function(s) s, StringComparer.Ordinal))
        Finally
            loListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableChartDataServerCallsBackOnceWithTheError()
        Dim loES As Contract = LoadContract(New M.MsgContractDetails2)
        Dim loDone As New Concurrent.ConcurrentQueue(Of IChartDataRequest)
        ' No listener is started in this test, so the request to the chart-data address fails.
        Dim loRequest As IChartDataRequest = loES.BeginRequestChartData(#3/1/2027#, #3/2/2027#, ChartDataType.Bars, Sub(r) loDone.Enqueue(r))
        Assert.True(TestPlatform.WaitUntil(Function() loDone.Count > 0))
        ' The pause lets a second callback show before the single one is asserted.
        Thread.Sleep(200)
        Assert.Same(loRequest, loDone.Single())
        ' The failure comes back on the request as a WebException, with no bars.
        Assert.IsType(Of WebException)(loRequest.Error)
        Assert.Null(loRequest.Bars)
    End Sub

End Class
