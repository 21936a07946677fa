Imports System.Configuration
Imports System.Net.Sockets

''' <summary>
''' The internet providers through which the platform's web services can be reached, read from
''' appSettings (one key per provider name, each a base URL). Init measures how long a TCP connect to
''' each takes; the best provider is the one that answered fastest.
''' </summary>
Friend Class BestInternetProvider

    Public Shared ReadOnly ProviderNames As String() = {"Internap", "Level3", "Yipes", "ATT"}
    Private Const miConnectTimeout As Integer = 2000

    Private Shared moProviders As New List(Of InternetProvider)

    Public Class InternetProvider
        Public ReadOnly Name As String
        Public ReadOnly URL As String
        ''' <summary> Milliseconds of a TCP connect, or -1 when it did not answer. </summary>
        Public ReadOnly Ping As Integer

        Friend Sub New(ByVal psName As String, ByVal psURL As String, ByVal piPing As Integer)
            Name = psName
            URL = psURL.TrimEnd("/"c)
            Ping = piPing
        End Sub

        ''' <summary> The base URL of the platform's web services through this provider. </summary>
        Public Function GetServerURL(ByVal penServer As APIServerType) As String
            Return URL
        End Function
    End Class

    Public Shared Sub Init()
        Dim loProviders As New List(Of InternetProvider)
        For Each lsName As String In ProviderNames
            Dim lsURL As String = ConfigurationManager.AppSettings(lsName)
            If Not String.IsNullOrWhiteSpace(lsURL) Then loProviders.Add(New InternetProvider(lsName, lsURL, MeasurePing(lsURL)))
        Next
        moProviders = loProviders
    End Sub

    Private Shared Function MeasurePing(ByVal psURL As String) As Integer
        Try
            Dim loUri As New Uri(psURL)
            Dim loTimer As New PerformanceTimer(True)
            Using loClient As New TcpClient
                If Not loClient.ConnectAsync(loUri.Host, loUri.Port).Wait(miConnectTimeout) Then Return -1
            End Using
            Return CInt(loTimer.StopMilliseconds())
        Catch ex As Exception
            Trace.WriteLine("BestInternetProvider::MeasurePing [" & psURL & "] Error: " & ex.Message, "T4API")
            Return -1
        End Try
    End Function

    ''' <summary> The milliseconds measured for the provider, -1 when it is not configured or did not answer. </summary>
    Public Shared Function GetPing(ByVal psProvider As String) As Integer
        Dim loProvider As InternetProvider = moProviders.Find(Function(p) p.Name = psProvider)
        If loProvider Is Nothing Then Return -1
        Return loProvider.Ping
    End Function

    ''' <summary> The providers, fastest first; with pbAnsweredOnly those that did not answer are left out. </summary>
    Public Shared Function GetInternetProviderList(ByVal pbAnsweredOnly As Boolean) As List(Of InternetProvider)
        Return moProviders.Where(Function(p) Not pbAnsweredOnly OrElse p.Ping >= 0).
            OrderBy(Function(p) If(p.Ping < 0, Integer.MaxValue, p.Ping)).ToList()
    End Function

End Class
