Public Class ContractDetails
    Public Sub New()
    End Sub
End Class
