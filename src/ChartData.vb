Public Interface IChartDataRequest
    Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As IChartDataRequest)
End Interface

Public Class ChartDataBatchRequest
    Implements IChartDataRequest
    Public Sub New(poContract As Contract, penDataType As ChartDataType, pdtStartDate As Date, pdtEndDate As Date, poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Throw New NotImplementedException()
    End Sub
    Public Sub New(poContract As Contract, penDataType As ChartDataType, pdtStartDate As Date, pdtEndDate As Date, pdtStartTime As Date, pdtEndTime As Date, poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessRequest(poState As Object)
        Throw New NotImplementedException()
    End Sub
End Class

Public Class ActiveMarketRequest
    Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ActiveMarketRequest)
    Public Sub New(poContract As Contract, pdTradeDate As Date, poCallback As ChartDataCompleteEventHandler)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessRequest(poState As Object)
        Throw New NotImplementedException()
    End Sub
End Class

Public Class ChartDataMarketVolumeRequest
    Public Delegate Sub ChartDataCompleteEventHandler(ByVal poRequest As ChartDataMarketVolumeRequest)
    Public Sub New(poContract As Contract, pdTradeDate As Date, poCallback As ChartDataCompleteEventHandler)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessRequest(poState As Object)
        Throw New NotImplementedException()
    End Sub
End Class
