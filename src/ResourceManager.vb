Imports System.Globalization
Imports System.Reflection

''' <summary> Localised texts, looked up in the resources of a type's assembly. </summary>
Public Class ResourceManager

    ''' <summary> The text for the current UI culture, or the text itself where no resource holds it. </summary>
    Public Shared Function GetResourceString(ByVal poType As Type, ByVal psText As String) As String
        Dim loAssembly As Assembly = poType.Assembly
        For Each lsName As String In loAssembly.GetManifestResourceNames()
            If Not lsName.EndsWith(".resources") Then Continue For
            Try
                Dim loResources As New Resources.ResourceManager(lsName.Substring(0, lsName.Length - ".resources".Length), loAssembly)
                Dim lsText As String = loResources.GetString(psText, CultureInfo.CurrentUICulture)
                If lsText IsNot Nothing Then Return lsText
            Catch ex As Exception
                Trace.WriteLine("ResourceManager::GetResourceString [" & lsName & "] Error: " & ex.Message, "T4API")
            End Try
        Next
        Return psText
    End Function

    Public Shared ReadOnly Property CurrentCulture As String
        Get
            Return CultureInfo.CurrentUICulture.Name
        End Get
    End Property

End Class
