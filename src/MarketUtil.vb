Public Class MarketUtil
    ''' <summary> True when a contract description names an E-mini contract ("E-mini" or "Emini", any case). </summary>
    Public Shared Function IsEMiniContract(ByVal psDescription As String) As Boolean
        If psDescription Is Nothing Then Return False
        Dim lsText As String = psDescription.ToUpperInvariant()
        Return lsText.Contains("E-MINI") OrElse lsText.Contains("EMINI")
    End Function
End Class
