''' <summary> Fetches the firm's server configuration from the configuration web service of the best internet provider. </summary>
Friend Class ServerConfigurationClient
    Private ReadOnly msFirm As String
    Private ReadOnly msAppName As String
    Private ReadOnly menServer As APIServerType

    Public Sub New(ByVal psFirm As String, ByVal psAppName As String, ByVal penServer As APIServerType)
        msFirm = psFirm
        msAppName = psAppName
        menServer = penServer
    End Sub

    ''' <summary> The configuration for the user; any failure is thrown to the caller; a failed download, traced by Host.GetServerConfigFile, comes back empty and APIConfiguration refuses it. </summary>
    Public Function Request(ByVal psUsername As String) As APIConfiguration
        Dim loProvider As BestInternetProvider.InternetProvider = BestInternetProvider.GetInternetProviderList(True).FirstOrDefault()
        If loProvider Is Nothing Then Throw New Net.WebException("ServerConfigurationClient::Request No internet provider answers.")

        Dim lsURL As String = String.Format("{0}/Servers/GetServers?firm={1}&app={2}&server={3}&username={4}", loProvider.GetServerURL(menServer),
                                            Uri.EscapeDataString(msFirm), Uri.EscapeDataString(msAppName), menServer, Uri.EscapeDataString(psUsername))
        Return New APIConfiguration(Host.GetServerConfigFile(lsURL, True))
    End Function
End Class
