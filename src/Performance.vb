Imports System.Threading

''' <summary> Counts of what the Host has processed, for diagnostics. </summary>
Friend Class Performance
    ''' <summary>
    ''' The Long counters are read with Interlocked.Read in Dispose, so each 64-bit read is whole
    ''' even in a 32-bit process.
    ''' </summary>
    Private mlAccountUpdates As Long
    Private mlOrderUpdates As Long
    Private mlAccountMarginResponseUpdates As Long
    Private mlMarketUpdates As Long
    ''' <summary>
    ''' An Integer, read plainly in Dispose; it falls below zero if decrements outnumber increments.
    ''' </summary>
    Private miAccountCount As Integer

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

    ''' <summary>
    ''' Only traces the totals; it releases nothing, and the counters keep their values afterwards.
    ''' </summary>
    Public Sub Dispose()
        Trace.WriteLine(String.Format("Performance::Dispose AccountUpdates: {0}, OrderUpdates: {1}, MarginResponses: {2}, MarketUpdates: {3}, Subscribed accounts: {4}",
                                      Interlocked.Read(mlAccountUpdates), Interlocked.Read(mlOrderUpdates), Interlocked.Read(mlAccountMarginResponseUpdates), Interlocked.Read(mlMarketUpdates), miAccountCount), "T4API")
    End Sub
End Class
