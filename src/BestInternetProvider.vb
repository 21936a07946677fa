Public Class BestInternetProvider
    Public Shared Sub Init()
        Throw New NotImplementedException()
    End Sub
    Public Shared Function GetPing(psProvider As String) As Integer
        Throw New NotImplementedException()
    End Function
    Public Shared Function GetInternetProviderList(pbArg As Boolean) As List(Of InternetProvider)
        Throw New NotImplementedException()
    End Function
    Public Class InternetProvider
        Public Function GetServerURL(penServer As APIServerType) As String
            Throw New NotImplementedException()
        End Function
    End Class
End Class
