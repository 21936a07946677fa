''' <summary>
''' The contract's further details, read from the JSON text of its details message. The library reads
''' none of them, so the object has no fields of its own.
''' </summary>
Public Class ContractDetails
    Public Sub New()
    End Sub
End Class
