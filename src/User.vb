Imports System.Collections.Concurrent

''' <summary> A user of the platform: the master user logs the Host in. </summary>
Public Class User
    Private ReadOnly moHost As Host
    Private msUserID As String = ""
    Private msUsername As String
    Private moRoles As New List(Of String)
    Private ReadOnly moExchanges As New UserExchangeList

    Friend ReadOnly Password As String
    Friend ReadOnly NewPassword As String

    Friend Sub New(ByVal poHost As Host, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String)
        moHost = poHost
        msUsername = psUsername
        Password = psPassword
        NewPassword = psNewPassword
    End Sub

    ''' <summary> The platform's ID of the user; "" until the login succeeds. </summary>
    Public ReadOnly Property UserID As String
        Get
            Return msUserID
        End Get
    End Property

    Public ReadOnly Property Username As String
        Get
            Return msUsername
        End Get
    End Property

    Public Function IsInRole(ByVal psRole As String) As Boolean
        Return moRoles.Contains(psRole, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary> The exchanges the user may use, by ExchangeID. </summary>
    Public ReadOnly Property Exchanges As UserExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    ''' <summary> Takes the user's values from a successful login response. </summary>
    Friend Sub ProcessLogin(ByVal poMessage As Messages.MsgLoginResponse2)
        msUserID = poMessage.UserID
        If Not String.IsNullOrEmpty(poMessage.UserName) Then msUsername = poMessage.UserName
        moRoles = New List(Of String)(poMessage.Roles)
        For Each loExchange As Messages.MsgLoginResponse2.Exchange In poMessage.Exchanges
            moExchanges.Add(New UserExchange(loExchange.ExchangeID, CType(loExchange.MarketDataType, MarketDataType)))
        Next
    End Sub

    Friend Sub Process2FAResponse(ByVal poMessage As Messages.Msg2FactorAuthentication)
        moHost.RaiseLoginResponse(Me, LoginResult.TwoFactorAuthentication, "", poMessage)
    End Sub

End Class

Public Class UserExchangeList

    Private ReadOnly moDic As New ConcurrentDictionary(Of String, UserExchange)

    ''' <summary> The exchange, or Nothing when the user may not use it. </summary>
    Default Public ReadOnly Property Item(ByVal psExchangeID As String) As UserExchange
        Get
            Dim loExchange As UserExchange = Nothing
            moDic.TryGetValue(psExchangeID, loExchange)
            Return loExchange
        End Get
    End Property

    Friend Sub Add(ByVal poExchange As UserExchange)
        moDic(poExchange.ExchangeID) = poExchange
    End Sub
End Class

''' <summary> An exchange a user may use, and the kind of market data the user takes from it. </summary>
Public Class UserExchange
    Public ReadOnly ExchangeID As String
    Public ReadOnly MarketDataType As MarketDataType

    Friend Sub New(ByVal psExchangeID As String, ByVal penMarketDataType As MarketDataType)
        ExchangeID = psExchangeID
        MarketDataType = penMarketDataType
    End Sub
End Class
