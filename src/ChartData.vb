Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' A request for a contract's trades or bars (Contract.BeginRequestChartData). Once the chart-data
''' server has answered, or the request has failed, the callback is called once with the request:
''' Trades or Bars holds the answer, or Error the failure.
''' </summary>
Public Interface IChartDataRequest
    Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As IChartDataRequest)
    ''' <summary> The trades, oldest first, for ChartDataType.Trades; otherwise Nothing. </summary>
    ReadOnly Property Trades As List(Of ChartTrade)
    ''' <summary> One bar per market and trade date, for ChartDataType.Bars; otherwise Nothing. </summary>
    ReadOnly Property Bars As List(Of ChartBar)
    ''' <summary> Why the request failed, or Nothing. </summary>
    ReadOnly Property [Error] As Exception
End Interface

''' <summary> One trade of a contract's chart data. </summary>
Public Class ChartTrade
    Public Property MarketID As String
    Public Property TradeDate As Date
    Public Property Time As Date
    Public Property Price As Decimal
    Public Property Volume As Integer
End Class

''' <summary> A market's trades of one trade date as a bar (first, highest, lowest, last price and total volume). </summary>
Public Class ChartBar
    Public Property MarketID As String
    Public Property TradeDate As Date
    Public Property Open As Decimal
    Public Property High As Decimal
    Public Property Low As Decimal
    Public Property Close As Decimal
    Public Property Volume As Integer
End Class

''' <summary>
''' The chart-data web service as the requests ask it: GET
''' {server}/ChartData/{path}?exchange=E&amp;contract=C&amp;{parameters}, answered with JSON; the server
''' is the first of Host.Config.ChartDataConnections, its HostAddress a base URL.
''' </summary>
Friend Module ChartDataClient
    Friend Function Request(Of T)(ByVal poContract As Contract, ByVal psPath As String, ByVal psParameters As String) As T
        Dim loServer As Connections.ConnectionSvrConfiguration.ConnectionServer = poContract.Host.Config.ChartDataConnections.FirstOrDefault()
        If loServer Is Nothing Then Throw New Exception("The server configuration names no chart-data server")
        Dim lsURL As String = String.Format("{0}/ChartData/{1}?exchange={2}&contract={3}&{4}", loServer.HostAddress.TrimEnd("/"c), psPath,
                                            Uri.EscapeDataString(poContract.Exchange.ExchangeID), Uri.EscapeDataString(poContract.ContractID), psParameters)
        Trace.WriteLine("ChartDataClient::Request " & lsURL, "T4API")
        Using loClient As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Return JsonConvert.DeserializeObject(Of T)(loClient.DownloadString(lsURL))
        End Using
    End Function

    Friend Function DateText(ByVal pdDate As Date) As String
        Return pdDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary> Calls the caller's callback; an exception from it is traced, as it runs on the thread pool. </summary>
    Friend Sub Complete(ByVal psClass As String, ByVal poCallback As Action)
        Try
            poCallback()
        Catch ex As Exception
            Trace.WriteLine(psClass & "::ProcessRequest Error in user callback: " & ex.ToString, "Error")
        End Try
    End Sub

    Friend Sub Failed(ByVal psClass As String, ByVal poError As Exception)
        Trace.WriteLine(psClass & "::ProcessRequest Error: " & poError.Message, "Error")
    End Sub
End Module

''' <summary> The trades or bars of a contract between two trade dates and, for the second constructor, between two times of day. </summary>
Public Class ChartDataBatchRequest
    Implements IChartDataRequest

    Private ReadOnly moContract As Contract
    Private ReadOnly menDataType As ChartDataType
    Private ReadOnly msParameters As String
    Private ReadOnly moCallback As IChartDataRequest.ChartDataCompleteEventHandler
    Private moTrades As List(Of ChartTrade)
    Private moBars As List(Of ChartBar)
    Private moError As Exception

    Public Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        moContract = poContract
        menDataType = penDataType
        moCallback = poCallback
        msParameters = "start=" & DateText(pdtStartDate) & "&end=" & DateText(pdtEndDate)
    End Sub

    ''' <summary> Only the trades whose time of day is at or after pdtStartTime's and before pdtEndTime's; the window runs over midnight when the start is the later. </summary>
    Public Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, poCallback)
        msParameters &= "&starttime=" & pdtStartTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & "&endtime=" & pdtEndTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
    End Sub

    Public Sub ProcessRequest(ByVal poState As Object)
        Try
            If menDataType = ChartDataType.Trades Then
                moTrades = ChartDataClient.Request(Of List(Of ChartTrade))(moContract, "Trades", msParameters)
            Else
                moBars = ChartDataClient.Request(Of List(Of ChartBar))(moContract, "Bars", msParameters)
            End If
        Catch ex As Exception
            moError = ex
            Failed("ChartDataBatchRequest", ex)
        End Try
        Complete("ChartDataBatchRequest", Sub() moCallback?.Invoke(Me))
    End Sub

    Public ReadOnly Property Trades As List(Of ChartTrade) Implements IChartDataRequest.Trades
        Get
            Return moTrades
        End Get
    End Property
    Public ReadOnly Property Bars As List(Of ChartBar) Implements IChartDataRequest.Bars
        Get
            Return moBars
        End Get
    End Property
    Public ReadOnly Property [Error] As Exception Implements IChartDataRequest.Error
        Get
            Return moError
        End Get
    End Property
End Class

''' <summary> The contract's market that traded the most volume on a trade date. </summary>
Public Class ActiveMarketRequest
    Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ActiveMarketRequest)

    Private ReadOnly moContract As Contract
    Private ReadOnly mdtTradeDate As Date
    Private ReadOnly moCallback As ChartDataCompleteEventHandler
    Private msMarketID As String
    Private moError As Exception

    Public Sub New(ByVal poContract As Contract, ByVal pdTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        moContract = poContract
        mdtTradeDate = pdTradeDate
        moCallback = poCallback
    End Sub

    Public Sub ProcessRequest(ByVal poState As Object)
        Try
            msMarketID = ChartDataClient.Request(Of Dictionary(Of String, String))(moContract, "ActiveMarket", "tradedate=" & DateText(mdtTradeDate))("MarketID")
        Catch ex As Exception
            moError = ex
            Failed("ActiveMarketRequest", ex)
        End Try
        Complete("ActiveMarketRequest", Sub() moCallback?.Invoke(Me))
    End Sub

    ''' <summary> Nothing when no market traded that day or the request failed. </summary>
    Public ReadOnly Property MarketID As String
        Get
            Return msMarketID
        End Get
    End Property
    Public ReadOnly Property [Error] As Exception
        Get
            Return moError
        End Get
    End Property
End Class

''' <summary> The traded volume of each of the contract's markets on a trade date. </summary>
Public Class ChartDataMarketVolumeRequest
    Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ChartDataMarketVolumeRequest)

    Private ReadOnly moContract As Contract
    Private ReadOnly mdtTradeDate As Date
    Private ReadOnly moCallback As ChartDataCompleteEventHandler
    Private moVolumes As Dictionary(Of String, Integer)
    Private moError As Exception

    Public Sub New(ByVal poContract As Contract, ByVal pdTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        moContract = poContract
        mdtTradeDate = pdTradeDate
        moCallback = poCallback
    End Sub

    Public Sub ProcessRequest(ByVal poState As Object)
        Try
            moVolumes = ChartDataClient.Request(Of Dictionary(Of String, Integer))(moContract, "MarketVolume", "tradedate=" & DateText(mdtTradeDate))
        Catch ex As Exception
            moError = ex
            Failed("ChartDataMarketVolumeRequest", ex)
        End Try
        Complete("ChartDataMarketVolumeRequest", Sub() moCallback?.Invoke(Me))
    End Sub

    ''' <summary> Volume by market ID; Nothing when the request failed. </summary>
    Public ReadOnly Property Volumes As Dictionary(Of String, Integer)
        Get
            Return moVolumes
        End Get
    End Property
    Public ReadOnly Property [Error] As Exception
        Get
            Return moError
        End Get
    End Property
End Class
