Public Class NotificationEventArgs
    Inherits EventArgs
    Public ReadOnly Text As String
    ''' <summary> True if the notification should be highlighted and shown without delay. </summary>
    Public ReadOnly Important As Boolean
    ''' <summary> The exchange the notification is about, or Nothing. </summary>
    Public ReadOnly Exchange As Exchange
    ''' <summary> The market the notification is about, or Nothing. </summary>
    Public ReadOnly Market As Market

    Public Sub New(ByVal psText As String, ByVal pbImportant As Boolean, ByVal poExchange As Exchange, ByVal poMarket As Market)
        Text = psText
        Important = pbImportant
        Exchange = poExchange
        Market = poMarket
    End Sub
End Class

''' <summary> Raised by a market when it works out its depth subscription: each handler asks for the depth it needs. </summary>
Public Class MarketCheckSubscriptionEventArgs
    Inherits EventArgs
    Public ReadOnly Market As Market
    Private menBuffer As DepthBuffer
    Private menLevels As DepthLevels

    Public Sub New(ByVal poMarket As Market, ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        Market = poMarket
        menBuffer = penBuffer
        menLevels = penLevels
    End Sub

    Public Sub DepthSubscribeAtLeast(ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        If penBuffer > menBuffer Then menBuffer = penBuffer
        If penLevels > menLevels Then menLevels = penLevels
    End Sub

    Public ReadOnly Property Buffer As DepthBuffer
        Get
            Return menBuffer
        End Get
    End Property

    Public ReadOnly Property Levels As DepthLevels
        Get
            Return menLevels
        End Get
    End Property
End Class

Public Class MarketDepthUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Market As Market

    Public Sub New(ByVal poMarket As Market)
        Market = poMarket
    End Sub
End Class

Public Class MarketSettlementEventArgs
    Inherits EventArgs
    Public ReadOnly Market As Market

    Public Sub New(ByVal poMarket As Market)
        Market = poMarket
    End Sub
End Class

''' <summary> A message of a contract's quote or trade feed, or the answer to its snapshot request. </summary>
Public Class ContractFeedEventArgs
    Inherits EventArgs
    Public ReadOnly Contract As Contract
    Public ReadOnly Message As Messages.Message

    Public Sub New(ByVal poContract As Contract, ByVal poMessage As Messages.MsgContractSnapshotResponseD)
        Me.New(poContract, DirectCast(poMessage, Messages.Message))
    End Sub

    Public Sub New(ByVal poContract As Contract, ByVal poMessage As Messages.MsgContractTradeD2)
        Me.New(poContract, DirectCast(poMessage, Messages.Message))
    End Sub

    Public Sub New(ByVal poContract As Contract, ByVal poMessage As Messages.MsgContractQuoteD2)
        Me.New(poContract, DirectCast(poMessage, Messages.Message))
    End Sub

    Private Sub New(ByVal poContract As Contract, ByVal poMessage As Messages.Message)
        Contract = poContract
        Message = poMessage
    End Sub
End Class

''' <summary> A market list that has arrived, and the tag given with the request. </summary>
Public Class MarketListCompleteEventArgs
    Inherits EventArgs
    Public ReadOnly Markets As MarketList
    Public ReadOnly Tag As Object

    Public Sub New(ByVal poMarkets As MarketList, ByVal poTag As Object)
        Markets = poMarkets
        Tag = poTag
    End Sub
End Class

Public Class ContractDetailsEventArgs
    Inherits EventArgs
    Public ReadOnly Contract As Contract

    Public Sub New(ByVal poContract As Contract)
        Contract = poContract
    End Sub
End Class
