Imports System.Collections.Concurrent

''' <summary> Called once a requested market list has arrived. </summary>
Public Delegate Sub OnMarketListComplete(ByVal e As MarketListCompleteEventArgs)

''' <summary>
''' The markets of one contract, optionally for one expiry and strategy type, filled from the
''' platform's market-list result. The request is sent once; every caller waiting for it is called
''' back when the result arrives.
''' </summary>
Public Class MarketList
    Implements IEnumerable(Of Market)

#Region "Private member variables"
    Private ReadOnly moData As MarketData
    Private ReadOnly msExchangeID As String
    Private ReadOnly msContractID As String
    Private ReadOnly miExpiryDate As Integer
    Private ReadOnly menStrategyType As StrategyType?
    Private ReadOnly mbIncludeExpired As Boolean
    Private ReadOnly moDic As New ConcurrentDictionary(Of String, Market)
    Private ReadOnly moWaiting As New List(Of KeyValuePair(Of OnMarketListComplete, Object))
    Private moRequest As Messages.MsgMarketListRequest
    Private mbComplete As Boolean = False
#End Region

#Region "Constructor"
    ''' <summary> All the markets of the contract. </summary>
    Friend Sub New(ByVal poData As MarketData, ByVal psExchangeID As String, ByVal psContractID As String, ByVal pbIncludeExpired As Boolean)
        Me.New(poData, psExchangeID, psContractID, 0, Nothing, pbIncludeExpired)
    End Sub

    Friend Sub New(ByVal poData As MarketData, ByVal psExchangeID As String, ByVal psContractID As String, ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType?, ByVal pbIncludeExpired As Boolean)
        moData = poData
        msExchangeID = psExchangeID
        msContractID = psContractID
        miExpiryDate = piExpiryDate
        menStrategyType = penStrategyType
        mbIncludeExpired = pbIncludeExpired
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary> True once the platform's list has arrived. </summary>
    Public ReadOnly Property Complete As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Market) Implements IEnumerable(Of Market).GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function
#End Region

#Region "Request"
    ''' <summary> Calls back at once when the list is complete; otherwise waits for it, sending the request if nobody has. </summary>
    Friend Sub GetMarkets(ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
        SyncLock moWaiting
            If Not mbComplete Then
                moWaiting.Add(New KeyValuePair(Of OnMarketListComplete, Object)(poCallback, poTag))
                If moRequest Is Nothing Then
                    moRequest = New Messages.MsgMarketListRequest
                    moRequest.ExchangeID = msExchangeID
                    moRequest.ContractID = msContractID
                    moRequest.ExpiryDate = miExpiryDate
                    moRequest.StrategyType = menStrategyType
                    moRequest.IncludeExpired = mbIncludeExpired
                    moData.RequestMarkets(Me, moRequest)
                End If
                Exit Sub
            End If
        End SyncLock
        CallBack(poCallback, poTag)
    End Sub

    Private Sub CallBack(ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
        Try
            poCallback(New MarketListCompleteEventArgs(Me, poTag))
        Catch ex As Exception
            Trace.WriteLine("MarketList::CallBack Error in user callback: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary> A request not answered before a disconnect stays with MarketData, which sends it again after the login. </summary>
    Friend Sub DeInitialiseConnectionData()
    End Sub
#End Region

#Region "Data processing"
    ''' <summary> Fills the list with the platform's result, marks it complete and calls every waiting caller. </summary>
    Friend Sub ProcessFilterResult(ByVal poMarkets As List(Of Market))
        Dim loWaiting As List(Of KeyValuePair(Of OnMarketListComplete, Object))
        SyncLock moWaiting
            For Each loMarket As Market In poMarkets
                moDic(loMarket.MarketID) = loMarket
            Next
            mbComplete = True
            loWaiting = New List(Of KeyValuePair(Of OnMarketListComplete, Object))(moWaiting)
            moWaiting.Clear()
        End SyncLock
        For Each loPair In loWaiting
            CallBack(loPair.Key, loPair.Value)
        Next
    End Sub

    ''' <summary> A market whose details arrive after the list was asked for joins it. </summary>
    Friend Sub ProcessFilterMarket(ByVal poMarket As Market, ByVal pbNew As Boolean)
        moDic(poMarket.MarketID) = poMarket
    End Sub
#End Region

End Class
