Public Class LoginResponseEventArgs
    Inherits EventArgs
    Public ReadOnly User As User
    Public ReadOnly Result As LoginResult
    Public ReadOnly Text As String
    ''' <summary> The two-factor authentication request, when the result asks for one. </summary>
    Public ReadOnly TwoFactorAuthentication As Messages.Msg2FactorAuthentication

    Public Sub New(ByVal poUser As User, ByVal penResult As LoginResult, ByVal psText As String, ByVal po2FA As Messages.Msg2FactorAuthentication)
        User = poUser
        Result = penResult
        Text = psText
        TwoFactorAuthentication = po2FA
    End Sub
End Class
