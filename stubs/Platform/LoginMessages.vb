' Stand-in for the maker's messages library: the session messages (login, its answer, connection
' settings, two-factor authentication, notifications, disconnection).
Namespace T4.Messages

    Public Class MsgLogin
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Login)
        End Sub

        Public Property Firm As String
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
        Public Property UserID As String
        Public Property UserName As String
        Public Property ServerVersion As String
        ''' <summary> Messages sent with the answer, processed before it. </summary>
        Public Property Messages As New List(Of Message)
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

    ''' <summary> Built by the receiver when its connection drops; never sent. </summary>
    Public Class MsgDisconnecting
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.Disconnecting)
        End Sub
    End Class

End Namespace
