' Stand-in for the maker's connections library (T4.Connections): the list of servers that a
' connection may use, read from an XML element or filled from the server configuration.
Imports System.Xml

Namespace T4.Connections

    Public Enum Application
        General
    End Enum

    Public Class ConnectionSvrConfiguration
        Implements IEnumerable(Of ConnectionServer)

        ' Read by name through reflection by the library's configuration: keep the name.
        Private moList As New ArrayList

        Public Sub New(ByVal penApplication As Application)
        End Sub

        ''' <summary> One server per child element, its attributes giving the server's values. </summary>
        Public Sub New(ByVal poNode As XmlNode, ByVal penApplication As Application)
            Me.New(penApplication)
            For Each loChild As XmlNode In poNode.ChildNodes
                If loChild.NodeType <> XmlNodeType.Element Then Continue For
                Dim loAttributes As New Hashtable
                For Each loAttribute As XmlAttribute In loChild.Attributes
                    loAttributes(loAttribute.Name) = loAttribute.Value
                Next
                moList.Add(New ConnectionServer(loAttributes, penApplication))
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ConnectionServer) Implements IEnumerable(Of ConnectionServer).GetEnumerator
            Return moList.Cast(Of ConnectionServer)().GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function

        Public Class ConnectionServer
            Public ReadOnly HostAddress As String
            Public ReadOnly Timer As Integer
            Public ReadOnly MaxPendingHeartbeats As Integer

            Public Sub New(ByVal poAttributes As Hashtable, ByVal penApplication As Application)
                HostAddress = CStr(poAttributes("HostAddress"))
                Timer = ToInteger(poAttributes("Timer"))
                MaxPendingHeartbeats = ToInteger(poAttributes("MaxPendingHeartbeats"))
            End Sub

            Private Shared Function ToInteger(ByVal poValue As Object) As Integer
                If poValue Is Nothing OrElse CStr(poValue) = "" Then Return 0
                Return Convert.ToInt32(poValue, Globalization.CultureInfo.InvariantCulture)
            End Function
        End Class

    End Class

End Namespace
