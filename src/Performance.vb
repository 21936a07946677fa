Imports System.Threading

''' <summary> Counts of what the Host has processed, for diagnostics. </summary>
Friend Class Performance
    Private mlAccountUpdates As Long
    Private mlOrderUpdates As Long
    Private mlAccountMarginResponseUpdates As Long
    Private mlMarketUpdates As Long
    Private miAccountCount As Integer

    Public ReadOnly Property AccountUpdates As Long
        Get
            Return Interlocked.Read(mlAccountUpdates)
        End Get
    End Property

    Public ReadOnly Property OrderUpdates As Long
        Get
            Return Interlocked.Read(mlOrderUpdates)
        End Get
    End Property

    Public ReadOnly Property AccountMarginResponseUpdates As Long
        Get
            Return Interlocked.Read(mlAccountMarginResponseUpdates)
        End Get
    End Property

    Public ReadOnly Property MarketUpdates As Long
        Get
            Return Interlocked.Read(mlMarketUpdates)
        End Get
    End Property

    Public Sub IncrementAccountUpdates()
        Interlocked.Increment(mlAccountUpdates)
    End Sub

    Public Sub IncrementOrderUpdates()
        Interlocked.Increment(mlOrderUpdates)
    End Sub

    Public Sub IncrementAccountMarginResponseUpdates()
        Interlocked.Increment(mlAccountMarginResponseUpdates)
    End Sub

    Public Sub IncrementMarketUpdates()
        Interlocked.Increment(mlMarketUpdates)
    End Sub

    Public Sub IncrementAccountCount()
        Interlocked.Increment(miAccountCount)
    End Sub

    Public Sub DecrementAccountCount()
        Interlocked.Decrement(miAccountCount)
    End Sub

    Public Sub Dispose()
        Trace.WriteLine(String.Format("Performance::Dispose AccountUpdates: {0}, OrderUpdates: {1}, MarginResponses: {2}, MarketUpdates: {3}, Subscribed accounts: {4}",
                                      AccountUpdates, OrderUpdates, AccountMarginResponseUpdates, MarketUpdates, miAccountCount), "T4API")
    End Sub
End Class
