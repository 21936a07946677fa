Public Class UserList
    Public Sub New(poHost As Host)
        Throw New NotImplementedException()
    End Sub
    Public Function CreateMasterUser(psUsername As String, psPassword As String, psNewPassword As String) As User
        Throw New NotImplementedException()
    End Function
    Public Sub ProcessLoginResponse(poMessage As Messages.MsgLoginResponse2)
        Throw New NotImplementedException()
    End Sub
    Public Sub InitialiseConnectionData()
        Throw New NotImplementedException()
    End Sub
    Public Sub Process2FAResponse(poMessage As Messages.Msg2FactorAuthentication)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessChangePasswordResponse(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessUserAccounts(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
    Public Sub ProcessUserSettings(poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
End Class
