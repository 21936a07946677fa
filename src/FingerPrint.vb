Public Class FingerPrint
    Public Shared Sub CalcFingerPrint(pbArg1 As Boolean, pbArg2 As Boolean)
        Throw New NotImplementedException()
    End Sub
    Public Shared ReadOnly Property FingerPrint As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Shared Function IsVirtualMachine() As Boolean
        Throw New NotImplementedException()
    End Function
End Class
