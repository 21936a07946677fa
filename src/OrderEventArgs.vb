''' <summary> Called by OrderSubmissionBatch.Send with the orders of the batch. </summary>
Public Delegate Sub OnOrderSend(ByVal e As OrderSendEventArgs)

''' <summary>
''' Carries order updates for one account; the one-order constructor wraps its order in a new
''' one-element list, so Orders is a list in either case.
''' </summary>
Public Class OrderUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly PossibleResend As Boolean
    Public ReadOnly Orders As List(Of Order)

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order)
        ' Me.New has to be the first statement, so the one-element list is built inline; that list
        ' belongs to this object alone.
        Me.New(poAccount, pbPossibleResend, New List(Of Order) From {poOrder})
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrders As List(Of Order))
        Account = poAccount
        PossibleResend = pbPossibleResend
        ' Keeps the caller's list itself, not a copy, so later changes to that list show through
        ' Orders.
        Orders = poOrders
    End Sub
End Class

''' <summary>
''' Carries the trades of one order; a single trade is wrapped in a new one-element list and passed
''' to the list constructor.
''' </summary>
Public Class OrderTradeEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly PossibleResend As Boolean
    Public ReadOnly Order As Order
    Public ReadOnly Trades As List(Of Trade)

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTrade As Trade)
        Me.New(poAccount, pbPossibleResend, poOrder, New List(Of Trade) From {poTrade})
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTrades As List(Of Trade))
        Account = poAccount
        PossibleResend = pbPossibleResend
        Order = poOrder
        Trades = poTrades
    End Sub
End Class

''' <summary>
''' Carries the trade legs of one order, built the same way as the trades: one leg becomes a
''' one-element list.
''' </summary>
Public Class OrderTradeLegEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly PossibleResend As Boolean
    Public ReadOnly Order As Order
    Public ReadOnly TradeLegs As List(Of TradeLeg)

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        Me.New(poAccount, pbPossibleResend, poOrder, New List(Of TradeLeg) From {poTradeLeg})
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTradeLegs As List(Of TradeLeg))
        Account = poAccount
        PossibleResend = pbPossibleResend
        Order = poOrder
        TradeLegs = poTradeLegs
    End Sub
End Class

''' <summary>
''' Same shape as OrderUpdateEventArgs: one order or a list of them, always exposed through Orders.
''' </summary>
Public Class OrderPerformanceEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly PossibleResend As Boolean
    Public ReadOnly Orders As List(Of Order)

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order)
        Me.New(poAccount, pbPossibleResend, New List(Of Order) From {poOrder})
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrders As List(Of Order))
        Account = poAccount
        PossibleResend = pbPossibleResend
        Orders = poOrders
    End Sub
End Class

Public Class OrderSendEventArgs
    Inherits EventArgs
    Public ReadOnly Orders As List(Of Order)
    ''' <summary> The tag given to OrderSubmissionBatch.Send. </summary>
    Public ReadOnly Tag As Object

    ''' <summary>
    ''' Both references are stored as given; a Nothing tag stays Nothing.
    ''' </summary>
    Public Sub New(ByVal poOrders As List(Of Order), ByVal poTag As Object)
        Orders = poOrders
        Tag = poTag
    End Sub
End Class
