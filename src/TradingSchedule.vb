Public Class TradingSchedule
    Public Sub New(psSchedule As String)
        Throw New NotImplementedException()
    End Sub
End Class
