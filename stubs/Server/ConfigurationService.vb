' Part of the stand-in server: the server-configuration web service. GET
' /Servers/GetServers?firm=F&app=A&server=Prod|Test&username=U answers any firm with the server
' list: the stand-in's login server as the one Main connection, its chart-data service as the one
' chart-data connection, and the firm URL and version values of App.config.
Public Class ConfigurationService
    Inherits HttpService

    Private ReadOnly miLoginPort As Integer
    Private ReadOnly miChartDataPort As Integer
    Private ReadOnly moSettings As Specialized.NameValueCollection

    Public Sub New(ByVal piPort As Integer, ByVal piLoginPort As Integer, ByVal piChartDataPort As Integer, ByVal poSettings As Specialized.NameValueCollection)
        MyBase.New(piPort)
        miLoginPort = piLoginPort
        miChartDataPort = piChartDataPort
        moSettings = poSettings
    End Sub

    Protected Overrides Function Answer(ByVal psPath As String, ByVal poQuery As Specialized.NameValueCollection) As Object
        If Not String.Equals(psPath, "/Servers/GetServers", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return New With {
            .Message = "",
            .URL = moSettings("FirmURL"),
            .UTCDate = Date.UtcNow,
            .NewVersion = New With {
                .Version = moSettings("Version"),
                .MinVersion = moSettings("MinVersion"),
                .URL = moSettings("URL"),
                .UpgradeURL = moSettings("UpgradeURL"),
                .BetaURL = moSettings("BetaURL"),
                .LatestVersion = moSettings("LatestVersion"),
                .BetaLatestVersion = moSettings("BetaLatestVersion")},
            .Connections = {ServerEntry("127.0.0.1:" & miLoginPort, "Main")},
            .ChartDataConnections = {ServerEntry("http://127.0.0.1:" & miChartDataPort, "ChartData")}}
    End Function

    Private Shared Function ServerEntry(ByVal psHostAddress As String, ByVal psType As String) As Object
        Return New With {.HostAddress = psHostAddress, .Type = psType, .Timer = 5000, .MaxPendingHeartbeats = 3, .InternetProvider = "Level3"}
    End Function

End Class
