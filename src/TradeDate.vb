Public Class TradeDate
    Public Sub New(pdDayChangeTime As Date, psDayChangeTimeExceptions As String, pdDayChangeTimeAlt As Date)
        Throw New NotImplementedException()
    End Sub
    Public Function GetTradeDate(pdTime As Date) As Date
        Throw New NotImplementedException()
    End Function
End Class
