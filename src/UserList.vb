Imports System.Collections.Concurrent

''' <summary> The users logged in through a Host: the master user first. </summary>
Public Class UserList

    Private ReadOnly moHost As Host
    Private moMasterUser As User
    Private ReadOnly moUsers As New ConcurrentDictionary(Of String, User)

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary> The user, by UserID, or Nothing. </summary>
    Default Public ReadOnly Property Item(ByVal psUserID As String) As User
        Get
            Dim loUser As User = Nothing
            moUsers.TryGetValue(psUserID, loUser)
            Return loUser
        End Get
    End Property

    ''' <summary> Keeps the master user's credentials for the connection's login. </summary>
    Friend Function CreateMasterUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User
        moMasterUser = New User(moHost, psUsername, psPassword, psNewPassword)
        Return moMasterUser
    End Function

#Region "Messages"
    ''' <summary> A login response of the master user, or of a user it names; every result is raised as LoginResponse. </summary>
    Friend Sub ProcessLoginResponse(ByVal poMessage As Messages.MsgLoginResponse2)
        Dim loUser As User = Me(If(poMessage.UserID, ""))
        If loUser Is Nothing Then loUser = moMasterUser

        If poMessage.Result = LoginResult.Success Then
            loUser.ProcessLogin(poMessage)
            moUsers(loUser.UserID) = loUser
            moHost.Brand.SetBrandName(poMessage.BrandName)
        End If
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("UserList::ProcessLoginResponse [{0}] {1} {2}", loUser.Username, poMessage.Result, poMessage.Text), "T4API")
        moHost.RaiseLoginResponse(loUser, poMessage.Result, If(poMessage.Text, ""))
    End Sub

    Friend Sub Process2FAResponse(ByVal poMessage As Messages.Msg2FactorAuthentication)
        Dim loUser As User = Me(poMessage.UserID)
        If loUser Is Nothing Then
            Trace.WriteLine("UserList::Process2FAResponse Unknown user: " & poMessage.UserID, "Warning")
        Else
            loUser.Process2FAResponse(poMessage)
        End If
    End Sub

    ''' <summary> An account the master user may use goes into Host.Accounts. </summary>
    Friend Sub ProcessUserAccounts(ByVal poMessage As Messages.Message)
        Dim loMessage = DirectCast(poMessage, Messages.MsgUserAccount)
        moHost.Accounts.Add(loMessage.AccountID, loMessage.Account, loMessage.AccountName, loMessage.DisplayName)
    End Sub

    ''' <summary> The user's settings are not used by the library. </summary>
    Friend Sub ProcessUserSettings(ByVal poMessage As Messages.Message)
    End Sub

    ''' <summary> Raised with the platform's answer to a change-password request, for the change-password form. </summary>
    Friend Event ChangePasswordResponse(ByVal poMessage As Messages.MsgChangePasswordResponse)

    Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Messages.Message)
        RaiseEvent ChangePasswordResponse(DirectCast(poMessage, Messages.MsgChangePasswordResponse))
    End Sub
#End Region

    ''' <summary> After a login the users' state comes again with the login response, so nothing is resent here. </summary>
    Friend Sub InitialiseConnectionData()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("UserList::InitialiseConnectionData Users: {0}", moUsers.Count), "T4API")
    End Sub

End Class
