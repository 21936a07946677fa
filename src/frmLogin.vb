Public Class frmLogin
    Inherits System.Windows.Forms.Form
    Public Function Display(penServer As APIServerType, psAppName As String, psAppLicense As String, pbSubscribeToAccounts As Boolean, pbIncludeTestEnvironments As Boolean) As Host
        Throw New NotImplementedException()
    End Function
    Public Sub New()
    End Sub
End Class
