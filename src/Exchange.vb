''' <summary> An exchange of the platform and the contracts received for it. </summary>
Public Class Exchange
    Private ReadOnly msExchangeID As String
    Private ReadOnly moContracts As ContractList
    Private mbUDS As Boolean

    Friend Sub New(ByVal poData As MarketData, ByVal psExchangeID As String)
        msExchangeID = psExchangeID
        moContracts = New ContractList(Me, poData)
    End Sub

    Public ReadOnly Property ExchangeID As String
        Get
            Return msExchangeID
        End Get
    End Property

    ''' <summary> True when the exchange takes user-defined strategies, as its details say. </summary>
    Public Property UDS As Boolean
        Get
            Return mbUDS
        End Get
        Friend Set(ByVal value As Boolean)
            mbUDS = value
        End Set
    End Property

    Public ReadOnly Property Contracts As ContractList
        Get
            Return moContracts
        End Get
    End Property
End Class
