Imports System.Xml
Imports Xunit

''' <summary> APIConfiguration read from the configuration service's JSON and from the XML section. </summary>
Public Class ConfigTests

    ''' <summary>
    ''' Two Main connections on local ports, a NewVersion object and a download URL, with an empty
    ''' Message.
    ''' </summary>
    Private Const msJson As String = "{""Message"":"""",""URL"":""http://127.0.0.1:18080"",""UTCDate"":""2026-12-15T00:00:00Z""," &
        """NewVersion"":{""Version"":""4.8.1"",""MinVersion"":""4.0.0"",""URL"":""/download"",""UpgradeURL"":""/upgrade""}," &
        """Connections"":[{""HostAddress"":""127.0.0.1:10001"",""Type"":""Main"",""Timer"":5000,""MaxPendingHeartbeats"":3,""InternetProvider"":""Level3""}," &
        "{""HostAddress"":""127.0.0.1:10002"",""Type"":""Main"",""Timer"":5000,""MaxPendingHeartbeats"":3,""InternetProvider"":""ATT""}]}"

    <Fact>
    Public Sub JsonGivesServersAndVersions()
        Dim loConfig As New APIConfiguration(msJson)

        Assert.Equal({"127.0.0.1:10001", "127.0.0.1:10002"}, loConfig.Connections.Select(Function(s) s.HostAddress).ToArray())
        Assert.Equal(3, loConfig.Connections.First().MaxPendingHeartbeats)
        ' NewVerion reads a field of the NewVersion object by its name.
        Assert.Equal("4.8.1", loConfig.NewVerion("Version"))
        Assert.Equal("/upgrade", loConfig.NewVerion("UpgradeURL"))
        Assert.Equal("http://127.0.0.1:18080", loConfig.URL)
        ' Both connections have the type Main, and no chart-data connection is expected among
        ' them.
        Assert.Equal(0, loConfig.ChartDataConnections.Count())
    End Sub

    <Fact>
    Public Sub JsonErrorsThrow()
        ' A JSON holding only a non-empty Message throws a plain Exception carrying that text.
        ' xUnit's Assert.Throws requires that exact type.
        Dim loEx = Assert.Throws(Of Exception)(Function() New APIConfiguration("{""Message"":""Unknown firm""}"))
        Assert.Equal("Unknown firm", loEx.Message)
        ' Text that is only white space throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New APIConfiguration("  "))
    End Sub

    <Fact>
    Public Sub XmlSectionGivesVersionsServersAndDate()
        Dim loDoc As New XmlDocument
        loDoc.LoadXml("<T4API UTCDate=""2026 12 15""><NewVersion Version=""4.8.1"" MinVersion=""4.0.0""/>" &
                      "<Connections><Server HostAddress=""127.0.0.1:10001"" Timer=""2000"" MaxPendingHeartbeats=""2""/></Connections></T4API>")
        ' The handler is called as the configuration system would call it, with no parent object
        ' or context, only the section's XML node.
        Dim loConfig = DirectCast(New APIConfigurationSectionHandler().Create(Nothing, Nothing, loDoc.DocumentElement), APIConfiguration)

        Assert.Equal("4.0.0", loConfig.NewVerion("MinVersion"))
        Assert.Equal("127.0.0.1:10001", loConfig.Connections.Single().HostAddress)
        Assert.Equal(2000, loConfig.Connections.Single().Timer)
        ' A UTCDate in the form "yyyy MM dd" is read as a UTC date and converted to local time.
        Assert.Equal(New Date(2026, 12, 15).ToLocalTime(), loConfig.ServerDate)

        loDoc.DocumentElement.SetAttribute("UTCDate", "not a date")
        loConfig = DirectCast(New APIConfigurationSectionHandler().Create(Nothing, Nothing, loDoc.DocumentElement), APIConfiguration)
        ' A UTCDate that does not parse leaves ServerDate at Date(0) instead of throwing.
        Assert.Equal(New Date(0), loConfig.ServerDate)
    End Sub

End Class
