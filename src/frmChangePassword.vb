Public Class frmChangePassword
    Inherits System.Windows.Forms.Form
    Public Function Display(poHost As Host, poUser As User) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Sub New()
    End Sub
End Class
