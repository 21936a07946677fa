Imports System.Net

''' <summary> Fetches the firm's server configuration from the configuration web service of the best internet provider. </summary>
Friend Class ServerConfigurationClient
    Private Const miTimeout As Integer = 10000

    Private ReadOnly msFirm As String
    Private ReadOnly msAppName As String
    Private ReadOnly menServer As APIServerType

    Public Sub New(ByVal psFirm As String, ByVal psAppName As String, ByVal penServer As APIServerType)
        msFirm = psFirm
        msAppName = psAppName
        menServer = penServer
    End Sub

    ''' <summary> The configuration for the user; any failure is thrown to the caller. </summary>
    Public Function Request(ByVal psUsername As String) As APIConfiguration
        Dim loProvider As BestInternetProvider.InternetProvider = BestInternetProvider.GetInternetProviderList(True).FirstOrDefault()
        If loProvider Is Nothing Then Throw New WebException("ServerConfigurationClient::Request No internet provider answers.")

        Dim lsURL As String = String.Format("{0}/Servers/GetServers?firm={1}&app={2}&server={3}&username={4}", loProvider.GetServerURL(menServer),
                                            Uri.EscapeDataString(msFirm), Uri.EscapeDataString(msAppName), menServer, Uri.EscapeDataString(psUsername))
        Trace.WriteLine("ServerConfigurationClient::Request " & lsURL, "T4API")
        Dim loRequest As HttpWebRequest = DirectCast(WebRequest.Create(lsURL), HttpWebRequest)
        loRequest.Timeout = miTimeout
        Using loResponse As WebResponse = loRequest.GetResponse(), loReader As New IO.StreamReader(loResponse.GetResponseStream())
            Return New APIConfiguration(loReader.ReadToEnd())
        End Using
    End Function
End Class
