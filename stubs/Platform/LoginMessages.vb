' Stand-in for the maker's messages library: the session messages (login, its answer, connection
' settings, two-factor authentication, notifications, disconnection).
Namespace T4.Messages

    Public Class MsgLogin
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Login)
        End Sub

        Public Property Firm As String
        Public Property Username As String
        Public Property Password As String
        Public Property NewPassword As String
        Public Property AppName As String
        Public Property AppLicense As String
        Public Property Culture As String
        Public Property OSPlatform As String
        Public Property OSVersion As String
        Public Property Version As String
        Public Property CompatibilityVersion As String
        Public Property MACAddress As String
        Public Property ClientIP As String
        Public Property VirtualMachine As Boolean
        Public Property InternetProviders As New InternetProviderPings

        Public Class InternetProviderPings
            Public Property Internap As Integer
            Public Property Level3 As Integer
            Public Property Yipes As Integer
            Public Property ATT As Integer
        End Class
    End Class

    Public Class MsgLoginResponse2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.TradeTTLoginResponse2)
        End Sub

        Public Property Result As LoginResult
        Public Property Text As String
        Public Property UserID As String
        Public Property UserName As String
        Public Property ServerVersion As String
        Public Property BrandName As String
        Public Property Roles As New List(Of String)
        Public Property Exchanges As New List(Of Exchange)
        ''' <summary> Messages sent with the answer, processed before it. </summary>
        Public Property Messages As New List(Of Message)

        ''' <summary> An exchange the user may trade, and the kind of market data the user takes from it. </summary>
        Public Class Exchange
            Public Property ExchangeID As String
            Public Property MarketDataType As Integer
        End Class
    End Class

    ''' <summary> Sent by the client every few seconds; the server answers with its own time. </summary>
    Public Class MsgHeartbeat
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Heartbeat)
        End Sub

        Public Property ServerTime As Date
    End Class

    ''' <summary> One account that the user may use. </summary>
    Public Class MsgUserAccount
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.UserAccount)
        End Sub

        Public Property AccountID As String
        Public Property Account As String
        Public Property AccountName As String
        Public Property DisplayName As String
    End Class

    Public Class MsgConnectionSettings
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ConnectionSettings)
        End Sub

        Public Property Application As Application
    End Class

    Public Class Msg2FactorAuthentication
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.TradeTT2FAResponse)
        End Sub

        Public Property UserID As String
    End Class

    Public Class MsgNotification
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Notification)
        End Sub

        Public Property Text As String
        Public Property Important As Boolean
        Public Property ExchangeID As String
        Public Property MarketID As String
    End Class

    Public Class MsgChangePassword
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ChangePassword)
        End Sub

        Public Property UserID As String
        Public Property Password As String
        Public Property NewPassword As String
    End Class

    Public Class MsgChangePasswordResponse
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.ChangePasswordResponse)
        End Sub

        Public Property UserID As String
        Public Property Success As Boolean
        Public Property Text As String
    End Class

    ''' <summary> Built by the receiver when its connection drops; never sent. </summary>
    Public Class MsgDisconnecting
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Disconnecting)
        End Sub
    End Class

End Namespace
