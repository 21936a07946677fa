' Builds the API's server configuration from either an XML configuration section or a JSON server
' response, exposing the server date, upgrade settings and two sets of connection servers. The
' section handler passes its XML node straight to the Friend constructor. Both constructors fill
' the same fields, so callers read the same properties whichever source was used.
#Region " Namespace Imports "

Option Strict On
Option Explicit On

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Reflection
Imports System.Configuration
Imports System.Xml
Imports Newtonsoft.Json

Imports T4.Exceptions
Imports T4.Connections

#End Region

Public Class APIConfigurationSectionHandler
    Implements IConfigurationSectionHandler

    Public Function Create(parent As Object, configContext As Object, section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Return New APIConfiguration(section)
    End Function

End Class

Public Class APIConfiguration

#Region " Private Member Declarations "

    ''' <summary>
    ''' Both connection sets start empty, so they are not Nothing when the XML lacks a Connections
    ''' or ChartDataConnections element.
    ''' </summary>
    Private moConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration(CType(-1, Connections.Application))
    Private moChartDataConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration(CType(-1, Connections.Application))
    Private moNewVersion As IDictionary
    Private msURL As String
    Private mdServerDate As Date

#End Region

#Region " Constructor "

    Friend Sub New(ByVal poNode As XmlNode)
        Try
            ' UTCDate is read as three space-separated numbers: year, month and day. A missing
            ' attribute, too few parts or a non-numeric part lands in the catch, which leaves the
            ' date at tick zero.
            Dim lsUTCDate = XMLUtil.GetAttribute(poNode, "UTCDate", "").Split(" "c)
            Dim ldDate = New Date(CType(lsUTCDate(0), Integer), CType(lsUTCDate(1), Integer), CType(lsUTCDate(2), Integer))
            ' The new date has unspecified kind, which ToLocalTime treats as UTC before shifting
            ' it to local time.
            mdServerDate = ldDate.ToLocalTime
        Catch ex As Exception
            mdServerDate = New Date(0)
        End Try

        ' SingleTagSectionHandler turns the NewVersion element's attributes into a dictionary of
        ' attribute name to value.
        Dim loSectionHandler As IConfigurationSectionHandler = New SingleTagSectionHandler

        For Each loChildNode As XmlNode In poNode.ChildNodes

            ' Only element children are read. Comments, whitespace and unknown element names are
            ' ignored, and a repeated element overwrites the earlier one.
            If loChildNode.NodeType = XmlNodeType.Element Then

                Select Case loChildNode.Name
                    Case "NewVersion"

                        moNewVersion = CType(loSectionHandler.Create(Nothing, Nothing, loChildNode), IDictionary)

                    Case "Connections"

                        moConnections = New ConnectionSvrConfiguration(loChildNode, CType(-1, Connections.Application))

                    Case "ChartDataConnections"

                        moChartDataConnections = New ConnectionSvrConfiguration(loChildNode, CType(-1, Connections.Application))

                End Select

            End If

        Next

    End Sub

    ''' <summary>
    ''' Throws an ArgumentException for blank text. Throws a general exception when the JSON
    ''' deserializes to Nothing or carries a non-empty Message, so a server error string becomes the
    ''' exception message.
    ''' </summary>
    Public Sub New(jsonText As String)
        If String.IsNullOrWhiteSpace(jsonText) Then
            Throw New ArgumentException("jsonText cannot be empty.", NameOf(jsonText))
        End If

        Dim jsonResp = JsonConvert.DeserializeObject(Of GetServersResponse)(jsonText)
        If jsonResp Is Nothing Then
            Throw New Exception("Invalid server-configuration JSON")
        End If

        If Not String.IsNullOrEmpty(jsonResp.Message) Then
            Throw New Exception(jsonResp.Message)
        End If

        mdServerDate = jsonResp.UTCDate.ToLocalTime
        msURL = jsonResp.URL

        ' The logging flags are fixed strings, not read from the response.
        moNewVersion = New Hashtable From {
            {"Version", jsonResp.NewVersion.Version},
            {"MinVersion", jsonResp.NewVersion.MinVersion},
            {"URL", jsonResp.NewVersion.URL},
            {"UpgradeURL", jsonResp.NewVersion.UpgradeURL},
            {"BetaURL", jsonResp.NewVersion.BetaURL},
            {"LatestVersion", jsonResp.NewVersion.LatestVersion},
            {"BetaLatestVersion", jsonResp.NewVersion.BetaLatestVersion},
            {"LogOrders", "True"},
            {"LogAccounts", "True"},
            {"LogDepth", "False"},
            {"LogMisc", "True"}
            }

        moConnections = BuildConnectionConfig(jsonResp.Connections)
        moChartDataConnections = BuildConnectionConfig(jsonResp.ChartDataConnections)
    End Sub

    ''' <summary>
    ''' A Nothing list yields an empty configuration. Each entry is copied into a hashtable keyed by
    ''' setting name and turned into a server object. That object is appended to the configuration's
    ''' private moList field by reflection, so renaming or retyping that field breaks this at run
    ''' time rather than at compile time.
    ''' </summary>
    Private Shared Function BuildConnectionConfig(list As Generic.List(Of GetServersResponse.ServerConnection)) As ConnectionSvrConfiguration

        Dim retCfg As ConnectionSvrConfiguration = New ConnectionSvrConfiguration(CType(-1, Connections.Application))
        If list IsNot Nothing Then
            For Each conn In list
                Dim loServerSettings = New Hashtable From {
                {"HostAddress", conn.HostAddress},
                {"Type", conn.Type},
                {"Timer", conn.Timer},
                {"MaxPendingHeartbeats", conn.MaxPendingHeartbeats},
                {"InternetProvider", conn.InternetProvider},
                {"LogOrders", "True"},
                {"LogAccounts", "True"},
                {"LogDepth", "False"},
                {"LogMisc", "True"}
                }
                Dim svrCfg As New Connections.ConnectionSvrConfiguration.ConnectionServer(loServerSettings, CType(-1, Connections.Application))
                DirectCast(GetType(ConnectionSvrConfiguration).GetField("moList", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(retCfg), IList).Add(svrCfg)
            Next
        End If
        Return retCfg

    End Function

#End Region

#Region " Public Interface "

    Public ReadOnly Property NewVerion As IDictionary
        Get
            Return moNewVersion
        End Get
    End Property

    Public ReadOnly Property Connections As ConnectionSvrConfiguration
        Get
            Return moConnections
        End Get
    End Property

    Public ReadOnly Property ChartDataConnections As ConnectionSvrConfiguration
        Get
            Return moChartDataConnections
        End Get
    End Property

    Public ReadOnly Property URL As String
        Get
            Return msURL
        End Get
    End Property

    Public ReadOnly Property ServerDate As Date
        Get
            Return mdServerDate
        End Get
    End Property

#End Region

End Class
