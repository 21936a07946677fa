' Stand-in for the platform's servers: starts the configuration web service, the login server (the
' application licence server, which always refuses) and the chart-data web service, all on
' 127.0.0.1, with the ports and version values of App.config, and runs until it is stopped.
Imports System.Configuration

Module Program

    Sub Main()
        Dim loSettings As Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Dim liConfigPort As Integer = CInt(loSettings("ConfigPort"))
        Dim liLoginPort As Integer = CInt(loSettings("LoginPort"))
        Dim liChartDataPort As Integer = CInt(loSettings("ChartDataPort"))

        Dim loConfiguration As New ConfigurationService(liConfigPort, liLoginPort, liChartDataPort, loSettings)
        Dim loLogin As New LoginServer(liLoginPort, loSettings("ServerVersion"))
        Dim loChartData As New ChartDataService(liChartDataPort, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Trades.csv"))

        Console.WriteLine("Configuration service on http://127.0.0.1:{0}/, login server on 127.0.0.1:{1}, chart-data service on http://127.0.0.1:{2}/", liConfigPort, liLoginPort, liChartDataPort)
        Console.WriteLine("Running; stop with Ctrl+C.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
