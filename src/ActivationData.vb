Imports System.Globalization
Imports Newtonsoft.Json

''' <summary> The details of an order's activation, kept as culture-invariant JSON in the order history. </summary>
Public Class ActivationData
    Public Property SubmitTime As Date

    Private Shared ReadOnly moSettings As New JsonSerializerSettings With {.Culture = CultureInfo.InvariantCulture, .DateFormatHandling = DateFormatHandling.IsoDateFormat}

    Public Shared Function ToInvariant(ByVal poData As ActivationData) As String
        If poData Is Nothing Then Return Nothing
        Return JsonConvert.SerializeObject(poData, moSettings)
    End Function

    Public Shared Function FromInvariant(ByVal psText As String) As ActivationData
        If String.IsNullOrWhiteSpace(psText) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of ActivationData)(psText, moSettings)
    End Function
End Class
