Imports System.Collections.Concurrent

''' <summary>
''' The market-data side of a Host: its exchanges with their contracts, the markets loaded so far,
''' and the requests waiting for the platform's answer (market lists, user-defined strategies).
''' </summary>
Public Class MarketData

#Region "Public Events"
    Public Event ContractDetails(ByVal e As ContractDetailsEventArgs)
    ''' <summary> Raised after each single contract details message, not for a multi message. </summary>
    Friend Sub RaiseContractDetails(ByVal poContract As Contract)
        Try
            RaiseEvent ContractDetails(New ContractDetailsEventArgs(poContract))
        Catch ex As Exception
            Trace.WriteLine("MarketData::RaiseContractDetails Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region "Private member variables"
    Private ReadOnly moHost As Host
    Private ReadOnly moExchanges As New ExchangeList
    Private ReadOnly moMarkets As New ConcurrentDictionary(Of String, Market)
    Private ReadOnly moListRequests As New ConcurrentDictionary(Of String, KeyValuePair(Of MarketList, Messages.MsgMarketListRequest))
    Private ReadOnly moUDSRequests As New ConcurrentDictionary(Of String, CreateUDS)
#End Region

#Region "Constructor and connection"
    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Friend Sub Dispose()
        moListRequests.Clear()
        moUDSRequests.Clear()
        moMarkets.Clear()
        moExchanges.Clear()
    End Sub

    ''' <summary> After a login: the contract feeds and the markets' depth subscriptions are sent again. </summary>
    Friend Sub InitialiseConnectionData(ByVal penMode As DriverMode)
        ' An order-route connection carries no market data.
        If penMode = DriverMode.OrderRoute Then Exit Sub
        For Each loExchange As Exchange In moExchanges
            For Each loContract As Contract In loExchange.Contracts
                loContract.Resubscribe()
            Next
        Next
        For Each loMarket As Market In moMarkets.Values
            loMarket.CheckSubscription()
        Next
        For Each loRequest In moListRequests.Values
            moHost.SendMessage(loRequest.Value)
        Next
    End Sub

    ''' <summary> After a disconnect: the contracts and markets forget what the connection gave them. </summary>
    Friend Sub DeInitialiseConnectionData()
        For Each loExchange As Exchange In moExchanges
            For Each loContract As Contract In loExchange.Contracts
                loContract.DeInitialiseConnectionData()
            Next
        Next
        For Each loMarket As Market In moMarkets.Values
            loMarket.DeInitialiseConnectionData()
        Next
    End Sub
#End Region

#Region "Public Properties and Methods"
    Public ReadOnly Property Exchanges As ExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    ''' <summary> The market, or Nothing when its details have not been received. </summary>
    Public Function GetMarket(ByVal psMarketID As String) As Market
        Dim loMarket As Market = Nothing
        moMarkets.TryGetValue(psMarketID, loMarket)
        Return loMarket
    End Function

    ''' <summary> Requests the markets of a contract for one expiry (0 for all) and strategy type; the callback gets them. </summary>
    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
        GetMarkets(psExchangeID, psContractID, piExpiryDate, penStrategyType, False, poCallback, poTag)
    End Sub
    Public Sub GetMarkets(ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal pbIncludeExpired As Boolean, ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
        Dim loList As New MarketList(Me, psExchangeID, psContractID, piExpiryDate, penStrategyType, pbIncludeExpired)
        loList.GetMarkets(poCallback, poTag)
    End Sub

    ''' <summary> A new user-defined strategy request for the account; add its legs, then Send it. </summary>
    Public Function CreateUDS(ByVal penStrategyType As StrategyType, ByVal poAccount As Account) As CreateUDS
        Return New CreateUDS(Me, penStrategyType, poAccount)
    End Function
#End Region

#Region "Requests"
    ''' <summary> Sends the list's market request and keeps it, sending it again after each login, until the answer with its RequestID fills the list. </summary>
    Friend Sub RequestMarkets(ByVal poList As MarketList, ByVal poRequest As Messages.MsgMarketListRequest)
        moListRequests(poRequest.RequestID) = New KeyValuePair(Of MarketList, Messages.MsgMarketListRequest)(poList, poRequest)
        moHost.SendMessage(poRequest)
    End Sub

    ''' <summary> Sends the strategy's details and keeps it until the answer with its RequestID. </summary>
    Friend Function SendUDS(ByVal poUDS As CreateUDS) As Boolean
        moUDSRequests(poUDS.RequestID) = poUDS
        If moHost.SendMessage(poUDS.Details) Then Return True
        moUDSRequests.TryRemove(poUDS.RequestID, Nothing)
        Return False
    End Function
#End Region

#Region "Data processing"
    Friend Sub Message(ByVal poMessage As Messages.Message)
        Select Case poMessage.MessageType
            Case Messages.MessageType.ExchangeDetails
                Dim loMsg = DirectCast(poMessage, Messages.MsgExchangeDetails)
                moExchanges.GetOrAdd(Me, loMsg.ExchangeID).UDS = loMsg.UDS
            Case Messages.MessageType.ContractDetails
                moExchanges.GetOrAdd(Me, DirectCast(poMessage, Messages.MsgContractDetails2).ExchangeID).Contracts.ProcessContractDetails(poMessage)
            Case Messages.MessageType.ContractDetailsMulti
                ' One multi message holds the contracts of one exchange.
                Dim loMulti = DirectCast(poMessage, Messages.MsgContractDetailsMulti)
                If loMulti.Items.Count > 0 Then
                    moExchanges.GetOrAdd(Me, DirectCast(loMulti.Items(0), Messages.MsgContractDetails2).ExchangeID).Contracts.ProcessContractDetailsMulti(poMessage)
                End If
            Case Messages.MessageType.MarketDetails
                ProcessMarketDetails(DirectCast(poMessage, Messages.MsgMarketDetails))
            Case Messages.MessageType.MarketListResult
                ProcessMarketListResult(DirectCast(poMessage, Messages.MsgMarketListResult))
            Case Messages.MessageType.ContractQuote
                Dim loMsg = DirectCast(poMessage, Messages.MsgContractQuoteD2)
                Dim loContract As Contract = GetContract(loMsg.ExchangeID, loMsg.ContractID)
                If loContract IsNot Nothing Then loContract.ProcessContractQuote(loMsg)
            Case Messages.MessageType.ContractTrade
                Dim loMsg = DirectCast(poMessage, Messages.MsgContractTradeD2)
                Dim loContract As Contract = GetContract(loMsg.ExchangeID, loMsg.ContractID)
                If loContract IsNot Nothing Then loContract.ProcessContractTrade(loMsg)
            Case Messages.MessageType.ContractSnapshot
                Dim loMsg = DirectCast(poMessage, Messages.MsgContractSnapshotResponseD)
                Dim loContract As Contract = GetContract(loMsg.ExchangeID, loMsg.ContractID)
                If loContract IsNot Nothing Then loContract.ProcessContractSnapshotResponse(loMsg)
            Case Messages.MessageType.Quote
                Dim loMsg = DirectCast(poMessage, Messages.MsgMarketDepth)
                Dim loMarket As Market = GetMarket(loMsg.MarketID)
                If loMarket IsNot Nothing Then loMarket.ProcessDepth(loMsg)
            Case Messages.MessageType.Trade
                Dim loMsg = DirectCast(poMessage, Messages.MsgMarketTrade)
                Dim loMarket As Market = GetMarket(loMsg.MarketID)
                If loMarket IsNot Nothing Then loMarket.ProcessTrade(loMsg)
            Case Messages.MessageType.MarketSettlement
                Dim loMsg = DirectCast(poMessage, Messages.MsgMarketSettlement)
                Dim loMarket As Market = GetMarket(loMsg.MarketID)
                If loMarket IsNot Nothing Then loMarket.ProcessSettlement(loMsg)
            Case Messages.MessageType.CreateUDSResponse
                Dim loMsg = DirectCast(poMessage, Messages.MsgCreateUDSResponse)
                Dim loUDS As CreateUDS = Nothing
                If moUDSRequests.TryRemove(loMsg.RequestID, loUDS) Then loUDS.ProcessCreateUDSResponse(loMsg)
            Case Messages.MessageType.OrderUpdateMulti,
              Messages.MessageType.OrderPerformance,
              Messages.MessageType.AccountNotify,
              Messages.MessageType.AccountDayChange
                ' Account-side messages that Host routes here.
                moHost.Accounts.Message(poMessage)
            Case Else
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("MarketData::Message Ignored: " & poMessage.MessageType.ToString, "T4API")
        End Select
    End Sub

    Friend Function GetContract(ByVal psExchangeID As String, ByVal psContractID As String) As Contract
        Dim loExchange As Exchange = moExchanges(psExchangeID)
        If loExchange Is Nothing Then Return Nothing
        Return loExchange.Contracts(psContractID)
    End Function

    ''' <summary> Creates the market on its first details and updates it on later ones. </summary>
    Private Function UpdateMarket(ByVal poDetails As Messages.MsgMarketDetails, ByRef pbNew As Boolean) As Market
        moExchanges.GetOrAdd(Me, poDetails.ExchangeID)
        Dim loMarket As Market = GetMarket(poDetails.MarketID)
        pbNew = (loMarket Is Nothing)
        If pbNew Then
            loMarket = moMarkets.GetOrAdd(poDetails.MarketID, New Market(Me, poDetails))
        Else
            loMarket.ProcessMarketDetails(poDetails)
        End If
        Return loMarket
    End Function

    Private Sub ProcessMarketDetails(ByVal poMessage As Messages.MsgMarketDetails)
        Dim lbNew As Boolean
        Dim loMarket As Market = UpdateMarket(poMessage, lbNew)
        Dim loContract As Contract = loMarket.Contract
        If loContract IsNot Nothing Then loContract.ProcessFilterMarket(loMarket, lbNew)
    End Sub

    ''' <summary>
    ''' An answer goes to the list that asked for it. A result that answers no request fills the
    ''' contract's own list when that list does not exist yet.
    ''' </summary>
    Private Sub ProcessMarketListResult(ByVal poMessage As Messages.MsgMarketListResult)
        Dim loMarkets As New List(Of Market)
        For Each loDetails As Messages.MsgMarketDetails In poMessage.Markets
            loMarkets.Add(UpdateMarket(loDetails, False))
        Next
        Dim loRequest As KeyValuePair(Of MarketList, Messages.MsgMarketListRequest) = Nothing
        If poMessage.RequestID IsNot Nothing AndAlso moListRequests.TryRemove(poMessage.RequestID, loRequest) Then
            loRequest.Key.ProcessFilterResult(loMarkets)
        Else
            Dim loContract As Contract = GetContract(poMessage.ExchangeID, poMessage.ContractID)
            If loContract IsNot Nothing Then loContract.ProcessFilterMarket(loMarkets, poMessage.IncludeExpired)
        End If
    End Sub
#End Region

End Class

''' <summary> The exchanges known to a Host, keyed by ExchangeID. </summary>
Public Class ExchangeList
    Implements IEnumerable(Of Exchange)

    Private ReadOnly moDic As New ConcurrentDictionary(Of String, Exchange)

    ''' <summary> The exchange, or Nothing when it is unknown. </summary>
    Default Public ReadOnly Property Item(ByVal psExchangeID As String) As Exchange
        Get
            Dim loExchange As Exchange = Nothing
            moDic.TryGetValue(psExchangeID, loExchange)
            Return loExchange
        End Get
    End Property

    Friend Function GetOrAdd(ByVal poData As MarketData, ByVal psExchangeID As String) As Exchange
        Return moDic.GetOrAdd(psExchangeID, Function(key) New Exchange(poData, psExchangeID))
    End Function

    Friend Sub Clear()
        moDic.Clear()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Exchange) Implements IEnumerable(Of Exchange).GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function
End Class
