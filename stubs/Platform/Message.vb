' Stand-in for the maker's messages library (T4.Messages): the message base class, its tags and
' the wire format. One frame is a 4-byte little-endian length N, then N bytes of UTF-8 JSON whose
' "$type" names the message class.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Namespace T4.Messages

    Public Enum MessageType
        Unknown
        Disconnecting
        TradeTT2FAResponse
        TradeTTLoginResponse2
        ChangePasswordResponse
        Notification
        AccountDetails
        AccountUpdate
        AccountPosition
        AccountSummary
        OrderFill
        AccountSync
        AccountMargin
        OrderAccept
        OrderComplete
        OrderFailed
        AccountMarginResponse
        Quote
        MboOrder
        DepthOrder
        Trade
        Greeks
        QuoteEnhanced
        TradeEnhanced
        MarketSettlement
        MarketHighLow
        Bar
        MboOrderSnapshot
        UserAccount
        UserSetting
        DumpDataResponse
        SubscribeResponse
        SubscribeDataCompressed
        AccountCurrency
        QuoteEnhanced2
        TradeSummary2
        TradeSummaryResponse
        AccountListRequestResponse
        AccountListRequest
        AccountMarginRequest
        ConnectionSettingRequestResponse
        SendAuthenticationApplicationDetailsResponse
        DumpDataRequest
        OrderUpdate
        OrderUpdateFailed
        OrderUpdateStatus
        OrderUpdateTrade
        OrderUpdateTradeLeg
        ' Messages that the library's Host names in no case of its own.
        Login
        ConnectionSettings
        AccountSubscribe
        AccountNotify
        AccountDayChange
        OrderUpdateMulti
        OrderPerformance
        OrderSubmission
        OrderRevision
        OrderPull
        ContractDetails
        ContractDetailsMulti
        ContractSnapshot
        ContractTradeSubscribe
        ContractQuoteSubscribe
        ContractTrade
        ContractQuote
        MarketDetails
        CreateUDS
        CreateUDSResponse
        Heartbeat
        ExchangeDetails
        MarketListRequest
        MarketListResult
        MarketDepthSubscribe
        ChangePassword
    End Enum

    ''' <summary> Values that the receiver attaches to a message; they never go on the wire. </summary>
    Public Class TagData
        Private ReadOnly moTags As New Concurrent.ConcurrentDictionary(Of String, Object)

        Public Property Tag(ByVal psKey As String) As Object
            Get
                Dim loValue As Object = Nothing
                moTags.TryGetValue(psKey, loValue)
                Return loValue
            End Get
            Set(ByVal value As Object)
                moTags(psKey) = value
            End Set
        End Property

        Friend Sub CopyFrom(ByVal poTags As TagData)
            For Each loPair In poTags.moTags
                moTags(loPair.Key) = loPair.Value
            Next
        End Sub
    End Class

    Public Class Message
        Private ReadOnly menMessageType As MessageType
        Private ReadOnly moTagData As New TagData
        ' A received message is built as it is read, so its age counts from its arrival.
        Private ReadOnly moAge As Stopwatch = Stopwatch.StartNew()

        Protected Sub New(ByVal penMessageType As MessageType)
            menMessageType = penMessageType
        End Sub

        <JsonIgnore>
        Public ReadOnly Property MessageType As MessageType
            Get
                Return menMessageType
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property TagData As TagData
            Get
                Return moTagData
            End Get
        End Property

        ''' <summary> Milliseconds since the message was received (or built). </summary>
        <JsonIgnore>
        Public ReadOnly Property TagAge As Double
            Get
                Return moAge.Elapsed.TotalMilliseconds
            End Get
        End Property

        Public Sub TagDataCopyFrom(ByVal poMessage As Message)
            moTagData.CopyFrom(poMessage.TagData)
        End Sub

        ''' <summary> The message as text, for traces. </summary>
        Public Function ToXML() As String
            Return MessageFrame.ToJson(Me)
        End Function
    End Class

    ''' <summary> A message that carries a list of other messages. </summary>
    Public Class MessageArray
        Inherits Message
        Implements IEnumerable

        Public Property Items As New List(Of Message)

        Protected Sub New(ByVal penMessageType As MessageType)
            MyBase.New(penMessageType)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary> The one reader and writer of the wire format. </summary>
    Public Module MessageFrame
        Private ReadOnly moSettings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}

        Public Function ToJson(ByVal poMessage As Message) As String
            Return JsonConvert.SerializeObject(poMessage, moSettings)
        End Function

        Public Sub WriteMessage(ByVal poStream As Stream, ByVal poMessage As Message)
            Dim laBody As Byte() = Encoding.UTF8.GetBytes(ToJson(poMessage))
            Dim laFrame(laBody.Length + 3) As Byte
            BitConverter.GetBytes(laBody.Length).CopyTo(laFrame, 0)
            If Not BitConverter.IsLittleEndian Then Array.Reverse(laFrame, 0, 4)
            laBody.CopyTo(laFrame, 4)
            poStream.Write(laFrame, 0, laFrame.Length)
            poStream.Flush()
        End Sub

        ''' <summary> Reads one message, or returns Nothing when the stream ends. </summary>
        Public Function ReadMessage(ByVal poStream As Stream) As Message
            Dim laLength As Byte() = ReadExactly(poStream, 4)
            If laLength Is Nothing Then Return Nothing
            If Not BitConverter.IsLittleEndian Then Array.Reverse(laLength)
            Dim laBody As Byte() = ReadExactly(poStream, BitConverter.ToInt32(laLength, 0))
            If laBody Is Nothing Then Return Nothing
            Return DirectCast(JsonConvert.DeserializeObject(Encoding.UTF8.GetString(laBody), moSettings), Message)
        End Function

        Private Function ReadExactly(ByVal poStream As Stream, ByVal piCount As Integer) As Byte()
            Dim laData(piCount - 1) As Byte
            Dim liRead As Integer = 0
            Do While liRead < piCount
                Dim liChunk As Integer = poStream.Read(laData, liRead, piCount - liRead)
                If liChunk <= 0 Then Return Nothing
                liRead += liChunk
            Loop
            Return laData
        End Function
    End Module

End Namespace
