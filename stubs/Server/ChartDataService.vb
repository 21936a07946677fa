' Part of the stand-in server: the chart-data web service. Every answer is computed from the trades
' of a small data file (Trades.csv: Market,Exchange,Contract,TradeDate,Time,Price,Volume, dates as
' yyyy-MM-dd and times as yyyy-MM-dd HH:mm:ss). Each path takes exchange= and contract=:
'   /ChartData/Trades?start=&end=[&starttime=&endtime=]  the trades of the trade dates start..end
'       (yyyy-MM-dd), and whose time of day (HH:mm:ss) is at or after starttime and before endtime
'       (a window over midnight when starttime is later), oldest first:
'       [{"MarketID","TradeDate","Time","Price","Volume"}]
'   /ChartData/Bars (same parameters)  one bar per market and trade date built from those trades:
'       [{"MarketID","TradeDate","Open","High","Low","Close","Volume"}]
'   /ChartData/ActiveMarket?tradedate=   the market that traded the most volume that trade date:
'       {"MarketID"} (null when none traded)
'   /ChartData/MarketVolume?tradedate=   each market's traded volume that day: {"market":volume}
Imports System.Globalization

Public Class ChartDataService
    Inherits HttpService

    Private Class TradeRow
        Public MarketID As String
        Public Exchange As String
        Public Contract As String
        Public TradeDate As Date
        Public Time As Date
        Public Price As Decimal
        Public Volume As Integer
    End Class

    Private ReadOnly moTrades As New List(Of TradeRow)

    Public Sub New(ByVal piPort As Integer, ByVal psTradesFile As String)
        MyBase.New(piPort)
        For Each lsLine As String In IO.File.ReadAllLines(psTradesFile).Skip(1)
            If lsLine.Trim = "" Then Continue For
            Dim laFields As String() = lsLine.Split(","c)
            moTrades.Add(New TradeRow With {
                .MarketID = laFields(0), .Exchange = laFields(1), .Contract = laFields(2),
                .TradeDate = ParseDate(laFields(3)),
                .Time = Date.ParseExact(laFields(4), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                .Price = Decimal.Parse(laFields(5), CultureInfo.InvariantCulture),
                .Volume = Integer.Parse(laFields(6), CultureInfo.InvariantCulture)})
        Next
    End Sub

    Protected Overrides Function Answer(ByVal psPath As String, ByVal poQuery As Specialized.NameValueCollection) As Object
        Select Case psPath.ToLowerInvariant()
            Case "/chartdata/trades"
                Return Selected(poQuery).Select(Function(t) New With {t.MarketID, t.TradeDate, t.Time, t.Price, t.Volume}).ToList()
            Case "/chartdata/bars"
                Return Selected(poQuery).GroupBy(Function(t) New With {Key t.MarketID, Key t.TradeDate}).
                    OrderBy(Function(g) g.Key.TradeDate).ThenBy(Function(g) g.Key.MarketID, StringComparer.Ordinal).
                    Select(Function(g) New With {g.Key.MarketID, g.Key.TradeDate, .Open = g.First.Price, .High = g.Max(Function(t) t.Price),
                                                 .Low = g.Min(Function(t) t.Price), .Close = g.Last.Price, .Volume = g.Sum(Function(t) t.Volume)}).ToList()
            Case "/chartdata/activemarket"
                ' Ties go to the first market ID in ordinal order.
                Return New With {.MarketID = MarketVolumes(poQuery).OrderByDescending(Function(p) p.Value).ThenBy(Function(p) p.Key, StringComparer.Ordinal).
                    Select(Function(p) p.Key).FirstOrDefault()}
            Case "/chartdata/marketvolume"
                Return MarketVolumes(poQuery)
            Case Else
                Return Nothing
        End Select
    End Function

    Private Function ContractTrades(ByVal poQuery As Specialized.NameValueCollection) As IEnumerable(Of TradeRow)
        Dim lsExchange As String = Parameter(poQuery, "exchange")
        Dim lsContract As String = Parameter(poQuery, "contract")
        Return moTrades.Where(Function(t) t.Exchange = lsExchange AndAlso t.Contract = lsContract)
    End Function

    ''' <summary> The contract's trades of the trade dates start..end within the time-of-day window, oldest first. </summary>
    Private Function Selected(ByVal poQuery As Specialized.NameValueCollection) As IEnumerable(Of TradeRow)
        Dim ldStart As Date = ParseDate(Parameter(poQuery, "start"))
        Dim ldEnd As Date = ParseDate(Parameter(poQuery, "end"))
        Dim loTrades As IEnumerable(Of TradeRow) = ContractTrades(poQuery).Where(Function(t) t.TradeDate >= ldStart AndAlso t.TradeDate <= ldEnd)
        If poQuery("starttime") IsNot Nothing OrElse poQuery("endtime") IsNot Nothing Then
            Dim ltsStart As TimeSpan = TimeSpan.ParseExact(Parameter(poQuery, "starttime"), "hh\:mm\:ss", CultureInfo.InvariantCulture)
            Dim ltsEnd As TimeSpan = TimeSpan.ParseExact(Parameter(poQuery, "endtime"), "hh\:mm\:ss", CultureInfo.InvariantCulture)
            If ltsStart <= ltsEnd Then
                loTrades = loTrades.Where(Function(t) t.Time.TimeOfDay >= ltsStart AndAlso t.Time.TimeOfDay < ltsEnd)
            Else
                loTrades = loTrades.Where(Function(t) t.Time.TimeOfDay >= ltsStart OrElse t.Time.TimeOfDay < ltsEnd)
            End If
        End If
        Return loTrades.OrderBy(Function(t) t.Time)
    End Function

    Private Function MarketVolumes(ByVal poQuery As Specialized.NameValueCollection) As Dictionary(Of String, Integer)
        Dim ldTradeDate As Date = ParseDate(Parameter(poQuery, "tradedate"))
        Return ContractTrades(poQuery).Where(Function(t) t.TradeDate = ldTradeDate).GroupBy(Function(t) t.MarketID).
            ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(t) t.Volume))
    End Function

    Private Shared Function ParseDate(ByVal psText As String) As Date
        Return Date.ParseExact(psText, "yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

End Class
