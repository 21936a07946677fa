''' <summary> The answer of the server-configuration web service, read by APIConfiguration. </summary>
Public Class GetServersResponse
    Public Property Message As String
    ''' <summary> The firm's base URL, which relative version URLs are read against. </summary>
    Public Property URL As String
    Public Property UTCDate As Date
    Public Property NewVersion As NewVersionInfo
    Public Property Connections As List(Of ServerConnection)
    Public Property ChartDataConnections As List(Of ServerConnection)
    Public Class NewVersionInfo
        Public Property Version As String
        Public Property MinVersion As String
        Public Property URL As String
        Public Property UpgradeURL As String
        Public Property BetaURL As String
        Public Property LatestVersion As String
        Public Property BetaLatestVersion As String
    End Class
    Public Class ServerConnection
        Public Property HostAddress As String
        Public Property Type As String
        Public Property Timer As Integer
        Public Property MaxPendingHeartbeats As Integer
        Public Property InternetProvider As String
    End Class
End Class
