Public Class ServerConfigurationClient
    Public Sub New(psFirm As String, psAppName As String, penServer As APIServerType)
        Throw New NotImplementedException()
    End Sub
    Public Function Request(psUsername As String) As APIConfiguration
        Throw New NotImplementedException()
    End Function
End Class
