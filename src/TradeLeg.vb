' Wraps one leg of a trade from an order-update message and ties it to its parent order, its
' position in that order's trades and the market leg it fills. Most properties pass straight
' through to the message data. TradeID, BuySell and ToString derive values by combining that data
' with the order and leg. TradeLegList collects these wrappers in a concurrent queue that keeps
' arrival order and can be indexed or enumerated while other threads add to it.
#Region " Namespace Imports "

Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.Concurrent

#End Region

Public Class TradeLeg

#Region " Private Member Declarations "

    Private ReadOnly moTradeLeg As T4.Messages.MsgOrderUpdateD.TradeLeg
    Public ReadOnly Order As Order
    Public ReadOnly Index As Integer
    Public ReadOnly Leg As Market.LegItem

#End Region

    Public ReadOnly Property TradeID As String
        Get
            ' For example, an order with UniqueID ABC and Index 2 gives ABC_2_TL.
            Return String.Format("{0}_{1}_TL", Order.UniqueID, Index)
        End Get
    End Property

    Public ReadOnly Property LegIndex As Integer
        Get
            Return moTradeLeg.LegIndex
        End Get
    End Property

    ''' <summary>
    '''     Positive volume indicates a trade (or leg of a trade) in the same direction as the submitted order, while negative
    '''     volume indicates a trade (or leg of a trade) in the opposite direction as the corresponding order.
    ''' </summary>
    Public ReadOnly Property Volume As Integer
        Get
            Return moTradeLeg.Volume
        End Get
    End Property

    Public ReadOnly Property ResidualVolume As Integer
        Get
            Return moTradeLeg.ResidualVolume
        End Get
    End Property

    Public ReadOnly Property Price As Decimal
        Get
            Return moTradeLeg.Price
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            Return moTradeLeg.Time
        End Get
    End Property

    Public ReadOnly Property ExchangeTradeID As String
        Get
            Return moTradeLeg.ExchangeTradeID
        End Get
    End Property

    ''' <summary>
    '''     Exchange Timestamp. Measured to millisecond for most exchanges and to nanosecond for some exchanges (CME, OPRA,
    '''     C2).
    ''' </summary>
    Public ReadOnly Property ExchangeTime As Date
        Get
            Return moTradeLeg.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property ContraTrader As String
        Get
            Return moTradeLeg.ContraTrader
        End Get
    End Property

    Public ReadOnly Property ContraBroker As String
        Get
            Return moTradeLeg.ContraBroker
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return moTradeLeg.TradeDate
        End Get
    End Property

    Public ReadOnly Property SequenceOrder As Integer
        Get
            Return moTradeLeg.SequenceOrder
        End Get
    End Property

    ''' <summary>
    '''     Direction of this trade. (1) if it is a buy, (-1) if it is a sell
    ''' </summary>
    Public ReadOnly Property BuySell As API.BuySell
        Get
            ' The volume sign is read relative to the order side. A buy order with volume 5 gives
            ' Buy and with -5 gives Sell, while any non-buy order with 5 gives Sell. Zero volume
            ' takes the else branch, so it reports the side opposite the order.
            If Order.BuySell = API.BuySell.Buy Then
                If moTradeLeg.Volume > 0 Then
                    Return API.BuySell.Buy
                Else
                    Return API.BuySell.Sell
                End If
            Else
                If moTradeLeg.Volume > 0 Then
                    Return API.BuySell.Sell
                Else
                    Return API.BuySell.Buy
                End If
            End If
        End Get
    End Property

#Region " Constructor "

    Friend Sub New(ByVal poOrder As Order, ByVal piIndex As Integer, poLeg As Market.LegItem, ByVal poTradeLeg As T4.Messages.MsgOrderUpdateD.TradeLeg)
        Order = poOrder
        Me.Index = piIndex
        Me.Leg = poLeg
        moTradeLeg = poTradeLeg
    End Sub

#End Region

    Public Overrides Function ToString() As String
        ' Shows volume and price, with the price formatted through the leg market's conversion, so
        ' Leg and its Market must be set.
        Return String.Format("{0}@{1}", Volume, T4.Price.ToDisplay(Leg.Market.IMarketConversion, New T4.Price(Me.Price)))
    End Function

End Class

Public Class TradeLegList
    Implements IEnumerable(Of TradeLeg)

    Private moQueue As ConcurrentQueue(Of TradeLeg)

    Friend Sub New()
        MyBase.New()
        moQueue = New ConcurrentQueue(Of API.TradeLeg)
    End Sub

    Friend Sub Add(ByVal poTradeLeg As TradeLeg)
        moQueue.Enqueue(poTradeLeg)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As TradeLeg
        Get
            ' Indexing copies the queue to an array on every call, so a loop over Item costs
            ' quadratic time. An index outside 0 to Count-1 throws.
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

#Region "Iterator"

    Public Function GetEnumerator() As IEnumerator(Of TradeLeg) Implements IEnumerable(Of TradeLeg).GetEnumerator
        ' Enumeration walks a snapshot of the queue, so legs added during a loop are not seen and
        ' no exception is raised.
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

#End Region

End Class
