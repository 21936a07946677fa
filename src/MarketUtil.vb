Public Class MarketUtil
    Public Shared Function IsEMiniContract(psDescription As String) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
