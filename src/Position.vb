' Tracks an account's position in one market together with its unrealised profit and loss.
' Position keeps the latest MsgAccountPosition2 passed to ProcessPosition and reads most of its
' values straight from it, while UPL and UPLTrade are computed locally from market prices. When
' the account has UPL enabled, a position with a nonzero net holds a level-1 depth subscription.
' The market's depth and settlement events then trigger recalculation, and a position update is
' raised only when a value changes. PositionList holds one Position per market ID and creates it
' on first lookup.
Imports System.Collections
Imports System.Collections.Generic
Imports M = T4.Messages
Imports System.ComponentModel
Imports System.Collections.Concurrent

Public Class Position
    ''' <summary>
    ''' Starts as an empty message, so properties can be read before the first ProcessPosition call.
    ''' </summary>
    Private moMessage As New M.MsgAccountPosition2()
    Private WithEvents moMarket As Market
    Public ReadOnly Account As Account
    Private mdecUPL As Decimal
    Private mdecUPLT As Decimal

    Friend Sub New(ByVal poMarket As Market, ByVal poAccount As Account)
        Account = poAccount
        moMarket = poMarket
    End Sub

    ''' <summary>
    ''' Replaces the stored message as a whole. UPL is recomputed and the depth subscription
    ''' adjusted before the update event, so listeners see current values. The event is raised only
    ''' when pbAccountComplete is True.
    ''' </summary>
    Friend Sub ProcessPosition(ByVal poMessage As M.MsgAccountPosition2, pbAccountComplete As Boolean)
        moMessage = poMessage
        If Account.EnableUPL Then
            CalculateUPL()
            ' Subscribe only to level 1 (best bid and ask prices) Depth updates to calculate the Position's UPL
            If Net <> 0 Then
                moMarket.DepthSubscribe(DepthBuffer.Small, DepthLevels.Level1)
            Else
                moMarket.DepthUnsubscribe()
            End If
        End If

        If pbAccountComplete Then Call Account.RaisePositionUpdate(Me)
    End Sub

    ''' <summary>
    ''' Returns True only when UPL or UPLTrade changed, so callers raise updates only on change. A
    ''' long position is valued at the bid and a short one at the offer. The net quantity keeps its
    ''' sign, so one formula serves both cases. Long 3 at average 100 with a bid of 102 gives (102 -
    ''' 100) × 3 = 6 before ToCash. Short 2 at average 100 with an offer of 98 gives (98 - 100) × -2
    ''' = 4.
    ''' </summary>
    Friend Function CalculateUPL() As Boolean
        Dim blnChanged As Boolean = False
        ' Both start at zero, so a flat position or a missing price yields zero, and a position
        ' that has just gone flat resets its stored values.
        Dim decUPL As Decimal = 0
        Dim decUPLT As Decimal = 0
        If moMessage.Buys > moMessage.Sells Then
            ' Net long
            Dim oBid As Price? = moMarket.GetBidPrice(FromUSD(Account.WideMarket))
            If oBid.HasValue Then
                decUPL = ((oBid.Value - AverageOpenPrice) * CLng(moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
            ' UPLTrade uses the last trade price instead of the bid or offer.
            If moMarket.TradePrice.HasValue Then
                decUPLT = ((moMarket.TradePrice.Value - moMessage.AverageOpenPrice(moMarket.IMarketConversion)) * CLng(moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
        ElseIf moMessage.Buys < moMessage.Sells Then
            ' Net short
            Dim oAsk As Price? = moMarket.GetOfferPrice(FromUSD(Account.WideMarket))
            If oAsk.HasValue Then
                decUPL = ((oAsk.Value - AverageOpenPrice) * CLng(moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
            If moMarket.TradePrice.HasValue Then
                decUPLT = ((moMarket.TradePrice.Value - moMessage.AverageOpenPrice(moMarket.IMarketConversion)) * CLng(moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
        End If
        If mdecUPL <> decUPL OrElse mdecUPLT <> decUPLT Then
            mdecUPL = decUPL
            mdecUPLT = decUPLT
            blnChanged = True
        End If
        Return blnChanged
    End Function

    Public ReadOnly Property Buys As Integer
        Get
            Return moMessage.Buys
        End Get
    End Property

    Public ReadOnly Property Sells As Integer
        Get
            Return moMessage.Sells
        End Get
    End Property

    Public ReadOnly Property WorkingBuys As Integer
        Get
            Return moMessage.WorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells As Integer
        Get
            Return moMessage.WorkingSells
        End Get
    End Property

    Public ReadOnly Property UPL As Decimal
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property RPL As Decimal
        Get
            Return moMessage.RPL
        End Get
    End Property

    Public ReadOnly Property UPLTrade As Decimal
        Get
            Return mdecUPLT
        End Get
    End Property

    Public ReadOnly Property OvernightUPL As Decimal
        Get
            Return moMessage.OvernightUPL
        End Get
    End Property

    Public ReadOnly Property AverageOpenPrice As Decimal
        Get
            Return moMessage.AverageOpenPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillPrice As Decimal
        Get
            Return moMessage.TotalBuyFillPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property TotalSellFillPrice As Decimal
        Get
            Return moMessage.TotalSellFillPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property Margin As Decimal
        Get
            Return moMessage.Margin
        End Get
    End Property

    Public ReadOnly Property Net As Integer
        Get
            Return moMessage.Buys - moMessage.Sells
        End Get
    End Property

    ''' <summary>
    ''' Returns whichever is larger: the net after all working buys fill, or the size of the net
    ''' after all working sells fill. The chosen side keeps its sign. Net 2 with 3 working buys and
    ''' 10 working sells compares 5 with |2 - 10| = 8 and returns -8. With 1 working sell it
    ''' compares 5 with 1 and returns 5.
    ''' </summary>
    Public ReadOnly Property Worst As Integer
        Get
            Return Convert.ToInt32(IIf(Net + moMessage.WorkingBuys > Math.Abs(Net - moMessage.WorkingSells), Net + moMessage.WorkingBuys, Net - moMessage.WorkingSells))
        End Get
    End Property

    ''' <summary>
    ''' Realised plus bid/offer-based unrealised profit. PLTrade uses the trade-price figure
    ''' instead.
    ''' </summary>
    Public ReadOnly Property PL As Decimal
        Get
            Return moMessage.RPL + mdecUPL
        End Get
    End Property

    Public ReadOnly Property PLTrade As Decimal
        Get
            Return moMessage.RPL + mdecUPLT
        End Get
    End Property

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' USD form of UPL, converted with the market's currency entry in Host.CurrencyData.
    ''' </summary>
    Friend ReadOnly Property UPLUSD As Decimal
        Get
            Return ToUSD(mdecUPL)
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD As Decimal
        Get
            Return ToUSD(mdecUPLT)
        End Get
    End Property

    Private Function ToUSD(ByVal pdecValue As Decimal) As Decimal
        Return Account.Host.CurrencyData.GetCurrency(moMarket.Currency).ToUSD(pdecValue)
    End Function

    Private Function FromUSD(ByVal pdecValue As Decimal) As Decimal
        Return Account.Host.CurrencyData.GetCurrency(moMarket.Currency).FromUSD(pdecValue)
    End Function

    Public ReadOnly Property FeesAndCommissions As Decimal
        Get
            Return moMessage.FeesAndCommissions
        End Get
    End Property

    ''' <summary>
    ''' Keeps level-1 depth requested whenever subscriptions are re-evaluated, so a nonzero position
    ''' keeps the prices its UPL needs.
    ''' </summary>
    Private Sub moMarket_MarketCheckSubscription(e As MarketCheckSubscriptionEventArgs) Handles moMarket.MarketCheckSubscription
        If Account.EnableUPL Then
            If Net <> 0 Then e.DepthSubscribeAtLeast(DepthBuffer.Small, DepthLevels.Level1)
        End If
    End Sub

    Private Sub moMarket_MarketDepthUpdate(e As MarketDepthUpdateEventArgs) Handles moMarket.MarketDepthUpdate
        If Account.EnableUPL Then
            ' A nonzero stored UPL also triggers recalculation, which lets the stored values
            ' return to zero once the net is zero.
            If Net <> 0 OrElse mdecUPL <> 0 OrElse mdecUPLT <> 0 Then
                If CalculateUPL() Then Call Account.RaisePositionUpdate(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Settlement events recalculate in the same way as depth updates.
    ''' </summary>
    Private Sub moMarket_MarketSettlement(e As MarketSettlementEventArgs) Handles moMarket.MarketSettlement
        If Account.EnableUPL Then
            If Net <> 0 OrElse mdecUPL <> 0 OrElse mdecUPLT <> 0 Then
                If CalculateUPL() Then Call Account.RaisePositionUpdate(Me)
            End If
        End If
    End Sub

End Class

''' <summary>
''' Thread-safe map from market ID to Position for one account.
''' </summary>
Public Class PositionList
    Implements IEnumerable(Of Position)

    Private moDic As New ConcurrentDictionary(Of String, Position)
    Private ReadOnly Account As Account

    Friend Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub

    ''' <summary>
    ''' Throws when the market ID is not loaded in Host.MarketData. Otherwise it returns the
    ''' existing Position or creates one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Position
        Get
            Dim oMarket As Market = Account.Host.MarketData.GetMarket(MarketID)
            If oMarket Is Nothing Then Throw New ArgumentException("MarketID not loaded")
            Return GetPosition(oMarket)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal poMarket As Market) As Position
        Get
            Return GetPosition(poMarket)
        End Get
    End Property

    ''' <summary>
    ''' Checks only positions already created. Unlike the indexers, it never adds one.
    ''' </summary>
    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moDic.ContainsKey(MarketID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moDic.Count
        End Get
    End Property

#Region "IEnumerable(Of Position) Members"

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Position) Implements System.Collections.Generic.IEnumerable(Of Position).GetEnumerator
        ' Enumerates ConcurrentDictionary.Values, which is a snapshot taken at the time of the
        ' call.
        Return moDic.Values.GetEnumerator()
    End Function

#End Region

#Region "IEnumerable Members"

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function

#End Region

    Private Function GetPosition(ByVal poMarket As Market) As Position
        ' GetOrAdd returns the single Position stored for the market ID, so repeated lookups share
        ' one instance. This is also why a read through an indexer can raise Count.
        Return moDic.GetOrAdd(poMarket.MarketID, Function(key) New Position(poMarket, Account))
    End Function
End Class
