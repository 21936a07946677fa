' Keeps one trading account's state up to date from incoming messages and republishes it as
' read-only properties and events. The Process* methods store each details or update message whole
' and read every property from those stored messages. Subscribe sends the subscribe request and
' queues completion callbacks, and ProcessAccountComplete marks the initial load done and drains
' the queue. The mbComplete flag holds back details, account-update and most order events until
' that completion, and it is cleared again by status loss, disconnect or unsubscribe. When UPL is
' enabled, position P&L is summed locally into UPL and warning percentages, and any change raises
' AccountUpdate.
Imports T4.Definitions
Imports T4.Messages
Imports System.Collections.Concurrent

Public Class Account
  Public Event AccountDetails(e As AccountDetailsEventArgs)
  ''' <summary>
  ''' Each Raise* method wraps RaiseEvent in Try so an exception thrown by a subscriber's handler is
  ''' only traced and never unwinds back into the message processing that raised it.
  ''' </summary>
  Friend Sub RaiseAccountDetails()
    Try
      RaiseEvent AccountDetails(New AccountDetailsEventArgs(Me))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseAccountDetails Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event AccountUpdate(e As AccountUpdateEventArgs)
  Friend Sub RaiseAccountUpdate()
    Try
      RaiseEvent AccountUpdate(New AccountUpdateEventArgs(Me))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseAccountUpdate Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event AccountNotify(e As AccountNotifyEventArgs)
  Friend Sub RaiseAccountNotify(psText As String, pbImportant As Boolean)
    Try
      RaiseEvent AccountNotify(New AccountNotifyEventArgs(Me, psText, pbImportant))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseAccountNotify Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event PositionUpdate(e As PositionUpdateEventArgs)
  Friend Sub RaisePositionUpdate(poPosition As Position)
    ' A position change first refreshes the account totals when UPL is enabled, and AccountUpdate
    ' fires only when the UPL sums or a warning percentage actually changed; PositionUpdate itself
    ' is raised either way.
    If mbEnableUPL Then
      If CalculateUPL() Then
        RaiseAccountUpdate()
      End If
    End If

    Try
      RaiseEvent PositionUpdate(New PositionUpdateEventArgs(Me, poPosition))
    Catch ex As Exception
      Trace.WriteLine("Account::RaisePositionUpdate Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event OrderUpdate(e As OrderUpdateEventArgs)
  Friend Sub RaiseOrderUpdate(poOrder As Order, pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderUpdate(New OrderUpdateEventArgs(Me, pbPossibleResend, poOrder))
    Catch ex As Exception
      ErrorTrace("Account::RaiseOrderAddedOrUpdated Error in user event handler: {0}", ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' Batch overload: one event carries every order in the list instead of one event per order.
  ''' </summary>
  Friend Sub RaiseOrderUpdate(poOrders As Generic.List(Of Order), pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderUpdate(New OrderUpdateEventArgs(Me, pbPossibleResend, poOrders))
    Catch ex As Exception
      ErrorTrace("Account::RaiseOrderAddedOrUpdated Error in user event handler: {0}", ex.ToString)
    End Try
  End Sub

  Public Event OrderRemoved(e As OrderRemovedEventArgs)
  Friend Sub RaiseOrderRemoved(poOrders As Generic.List(Of Order))
    Try
      RaiseEvent OrderRemoved(New OrderRemovedEventArgs(Me, poOrders))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderRemoved Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event OrderTrade(e As OrderTradeEventArgs)
  Friend Sub RaiseOrderTrade(poOrder As Order, poTrade As Trade, pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderTrade(New OrderTradeEventArgs(Me, pbPossibleResend, poOrder, poTrade))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderFill Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Friend Sub RaiseOrderTrade(poOrder As Order, poTrades As Generic.List(Of Trade), pbPossibleResend As Boolean)
    ' An empty trade list raises nothing, while the single-trade overload always raises.
    If poTrades.Count > 0 Then
      Try
        RaiseEvent OrderTrade(New OrderTradeEventArgs(Me, pbPossibleResend, poOrder, poTrades))
      Catch ex As Exception
        Trace.WriteLine("Account::RaiseOrderFill Error in user event handler: " & ex.ToString, "Error")
      End Try
    End If
  End Sub

  Public Event OrderTradeLeg(e As OrderTradeLegEventArgs)
  Friend Sub RaiseOrderTradeLeg(poOrder As Order, poTradeLeg As TradeLeg, pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderTradeLeg(New OrderTradeLegEventArgs(Me, pbPossibleResend, poOrder, poTradeLeg))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderFillLeg Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Friend Sub RaiseOrderTradeLeg(poOrder As Order, poTradeLegs As Generic.List(Of TradeLeg), pbPossibleResend As Boolean)
    If poTradeLegs.Count > 0 Then
      Try
        RaiseEvent OrderTradeLeg(New OrderTradeLegEventArgs(Me, pbPossibleResend, poOrder, poTradeLegs))
      Catch ex As Exception
        Trace.WriteLine("Account::RaiseOrderFillLeg Error in user event handler: " & ex.ToString, "Error")
      End Try
    End If
  End Sub

  Public Event OrderPerformance(e As OrderPerformanceEventArgs)
  Friend Sub RaiseOrderPerformance(poOrder As Order, pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderPerformance(New OrderPerformanceEventArgs(Me, pbPossibleResend, poOrder))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderPerformance Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub
  Friend Sub RaiseOrderPerformance(poOrders As Generic.List(Of Order), pbPossibleResend As Boolean)
    Try
      RaiseEvent OrderPerformance(New OrderPerformanceEventArgs(Me, pbPossibleResend, poOrders))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderPerformance Error in user event handler: " & ex.ToString, "Error")
    End Try
  End Sub

  Public Event OrderMarginInquiryResponse(e As OrderMarginInquiryResponseEventArgs)
  Friend Sub RaiseOrderMarginInquiryResponse(poResponse As MsgOrderMarginInquiryResponse)
    Try
      RaiseEvent OrderMarginInquiryResponse(New OrderMarginInquiryResponseEventArgs(poResponse))
    Catch ex As Exception
      Trace.WriteLine("Account::RaiseOrderMarginInquiryResponse Error: " & ex.ToString, "Error")
    End Try
  End Sub

  ''' <summary>
  ''' moAccountMessage holds the account settings and limits, and moUpdateMessage holds balance,
  ''' margin and status; each is replaced wholesale by its Process method, and both start as default
  ''' instances until the first messages arrive.
  ''' </summary>
  Private moAccountMessage As New MsgAccountDetails
  Private moUpdateMessage As New MsgAccountUpdate3
  Private mbSubscribed As Boolean = False
  Public ReadOnly Positions As New PositionList(Me)
  Public ReadOnly Orders As New OrderList
  Public ReadOnly Host As Host

  ''' <summary>
  ''' The identity fields are seeded here so AccountID, AccountNumber and Description work before
  ''' any details message arrives; the details message later overwrites them.
  ''' </summary>
  Friend Sub New(poHost As Host, psAccountID As String, psAccount As String, Optional psAccountName As String = "", Optional psDisplayName As String = "")
    Me.Host = poHost
    moAccountMessage.AccountID = psAccountID
    moAccountMessage.Account = psAccount
    moAccountMessage.AccountName = psAccountName
    moAccountMessage.DisplayName = psDisplayName
  End Sub

  ''' <summary>
  ''' True once the initial snapshot has completed; Subscribe, Unsubscribe,
  ''' NotAccessible/NotInitialized status, a resubscribe and DeInitialiseConnectionData all set it
  ''' back to False.
  ''' </summary>
  Private mbComplete As Boolean = False
  ''' <summary>
  ''' UPL is computed once here without raising AccountUpdate, then every callback queued by
  ''' Subscribe is run.
  ''' </summary>
  Friend Sub ProcessAccountComplete()
    mbComplete = True

    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine("Account::ProcessAccountComplete [" & moAccountMessage.Account & "] raising Events", "T4API")
    End If

    If mbEnableUPL Then
      CalculateUPL()
    End If

    RaiseAccountCallbacks()
  End Sub

  Friend Sub ProcessAccountDetails(poMessage As MsgAccountDetails)
    ' The whole details message is swapped in, so every settings property reflects the new message
    ' immediately, even before completion.
    moAccountMessage = poMessage

    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine(String.Format("Account::ProcessAccountDetails  AccountNumber={0} AccountID={1} Status={2} Description={3} Subscribed={4}", _
                                    AccountNumber, AccountID, Status, Description, Subscribed), "T4API")
    End If

    ' During the initial load, details are stored silently and no event is raised.
    If mbComplete Then
      RaiseAccountDetails()

      ' If the last update said NotAccessible while still subscribed, receiving details triggers a
      ' fresh subscribe request and clears completion, so later events wait for the new
      ' completion; the rest of this call still runs.
      If moUpdateMessage.Status = AccountStatus.NotAccessible AndAlso Subscribed Then
        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine(String.Format("Account::ProcessAccountDetails Resubscribing to [{0}], EnableUPL: {1} due to Status=NotAccessible and received AccountDetails", moAccountMessage.AccountID, mbEnableUPL), "T4API")
        End If

        mbComplete = False
        SubscribeImp()
      End If

      ' pbRecalcPositions is True so every position recomputes its own UPL before summing; the
      ' warning percentages also depend on the limits carried in the new details.
      If mbEnableUPL AndAlso CalculateUPL(True) Then
        RaiseAccountUpdate()
      End If
    End If
  End Sub

  Friend Sub ProcessAccountUpdate(poMessage As MsgAccountUpdate3)
    ' The update is always stored, but events fire only after completion. NotAccessible or
    ' NotInitialized clears completion after the event, so later updates stay silent until
    ' completion happens again.
    moUpdateMessage = poMessage
    If mbComplete Then
      If mbEnableUPL Then
        CalculateUPL()
      End If
      RaiseAccountUpdate()

      Select Case moUpdateMessage.Status
        Case AccountStatus.NotAccessible, AccountStatus.NotInitialized
          mbComplete = False

        Case Else
        'do nothing 
      End Select
    End If
  End Sub

  Friend Sub ProcessAccountNotify(poMessage As MsgAccountNotify)
    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine(String.Format("Account::ProcessAccountNotify [{0}] Text: {1}", moAccountMessage.Account, poMessage.Text), "T4API")
    End If

    RaiseAccountNotify(poMessage.Text, poMessage.Important)
  End Sub

  Friend Sub ProcessAccountPosition(poMessage As Messages.MsgAccountPosition2)
    ' The position for the message's market is fetched by MarketID and given the message together
    ' with the current completion flag.
    Positions(poMessage.MarketID).ProcessPosition(poMessage, mbComplete)
  End Sub

  Public ReadOnly Property AccountID As String
    Get
      Return moAccountMessage.AccountID
    End Get
  End Property

  Public ReadOnly Property Description As String
    Get
      ' For example, DisplayName "Main" with AccountName "ACC1" gives "Main (ACC1)"; an empty
      ' DisplayName gives just the AccountName.
      If String.IsNullOrEmpty(moAccountMessage.DisplayName) Then
        Return moAccountMessage.AccountName
      Else
        Return String.Format("{0} ({1})", moAccountMessage.DisplayName, moAccountMessage.AccountName)
      End If
    End Get
  End Property

  Public ReadOnly Property AccountNumber As String
    Get
      Return moAccountMessage.Account
    End Get
  End Property

  Public ReadOnly Property Enabled As AccountEnabled
    Get
      Return moAccountMessage.Enabled
    End Get
  End Property

  Public ReadOnly Property Deleted As Boolean
    Get
      Return moAccountMessage.Deleted
    End Get
  End Property

  Public ReadOnly Property MaxClipSize As Integer
    Get
      Return moAccountMessage.MaxClipSize
    End Get
  End Property
  Public ReadOnly Property MaxPosition As Integer
    Get
      Return moAccountMessage.MaxPosition
    End Get
  End Property

  Public ReadOnly Property MaxAccountPosition As Integer
    Get
      Return moAccountMessage.MaxAccountPosition
    End Get
  End Property

  Public ReadOnly Property StrategyMaxClipSize As Integer
    Get
      Return moAccountMessage.StrategyMaxClipSize
    End Get
  End Property
  Public ReadOnly Property StrategyMaxPosition As Integer
    Get
      Return moAccountMessage.StrategyMaxPosition
    End Get
  End Property

  Public ReadOnly Property PreTradeDisabled As Boolean
    Get
      Return moAccountMessage.PreTradeDisabled
    End Get
  End Property
  Public ReadOnly Property PositionRollover As Boolean
    Get
      Return moAccountMessage.PositionRollover
    End Get
  End Property

  Public ReadOnly Property PLRollover As Boolean
    Get
      Return moAccountMessage.PLRollover
    End Get
  End Property

  Public ReadOnly Property MinBalance As Decimal
    Get
      Return moAccountMessage.MinBalance
    End Get
  End Property
  Public ReadOnly Property MarginPC As Integer
    Get
      Return moAccountMessage.MarginPC
    End Get
  End Property
  Public ReadOnly Property OvernightMarginPC As Integer
    Get
      Return moAccountMessage.OvernightMarginPC
    End Get
  End Property

  Public ReadOnly Property LossLimit As Decimal
    Get
      Return moAccountMessage.LossLimit
    End Get
  End Property
  Public ReadOnly Property DayLossLimit As Decimal
    Get
      Return moAccountMessage.DayLossLimit
    End Get
  End Property
  Public ReadOnly Property LossLimitPC As Integer
    Get
      Return moAccountMessage.LossLimitPC
    End Get
  End Property
  Public ReadOnly Property DayLossLimitPC As Integer
    Get
      Return moAccountMessage.DayLossLimitPC
    End Get
  End Property

  Public ReadOnly Property Status As AccountStatus
    Get
      Return moUpdateMessage.Status
    End Get
  End Property
  Public ReadOnly Property Balance As Decimal
    Get
      Return moUpdateMessage.Balance
    End Get
  End Property
  Public ReadOnly Property PL As Decimal
    Get
      ' Server realised P&L plus the locally summed UPL. mdecUPL is written only by CalculateUPL,
      ' and every call to it here is guarded by mbEnableUPL, so UPL stays zero until enabled and
      ' keeps its last value after Unsubscribe.
      Return moUpdateMessage.RPL + mdecUPL
    End Get
  End Property
  Public ReadOnly Property RPL As Decimal
    Get
      Return moUpdateMessage.RPL
    End Get
  End Property
  Public ReadOnly Property UPL As Decimal
    Get
      Return mdecUPL
    End Get
  End Property
  Public ReadOnly Property OvernightUPL As Decimal
    Get
      Return moUpdateMessage.OvernightUPL
    End Get
  End Property
  Public ReadOnly Property PLTrade As Decimal
    Get
      ' Same as PL but uses the trade-based UPL sum built from each position's UPLTUSD.
      Return moUpdateMessage.RPL + mdecUPLT
    End Get
  End Property
  Public ReadOnly Property UPLTrade As Decimal
    Get
      Return mdecUPLT
    End Get
  End Property

  Public ReadOnly Property Margin As Decimal
    Get
      Return moUpdateMessage.Margin
    End Get
  End Property

  Public ReadOnly Property DayMargin As Decimal
    Get
      Return moUpdateMessage.DayMargin
    End Get
  End Property

  Public ReadOnly Property FullMargin As Decimal
    Get
      Return moUpdateMessage.FullMargin
    End Get
  End Property

  Public ReadOnly Property PreTradeMargin As Decimal
    Get
      Return moUpdateMessage.PreTradeMargin
    End Get
  End Property

  Public ReadOnly Property AvailableCash As Decimal
    Get
      ' For example, Balance 10000, RPL 500, Margin 3000 and UPL -200 give 10000 + 500 - 3000 -
      ' 200 = 7300.
      Return moUpdateMessage.Balance + moUpdateMessage.RPL - moUpdateMessage.Margin + mdecUPL
    End Get
  End Property

  Public ReadOnly Property Subscribed As Boolean
    Get
      Return mbSubscribed
    End Get
  End Property
  Public ReadOnly Property EnableUPL As Boolean
    Get
      Return mbEnableUPL
    End Get
  End Property
  Public ReadOnly Property Complete As Boolean
    Get
      Return mbComplete
    End Get
  End Property

  ''' <summary>
  ''' Highest order Time in ticks seen in ProcessOrderUpdate; it is sent with every subscribe
  ''' request from SubscribeImp.
  ''' </summary>
  Private mlLastUpdate As Long = 0
  Friend ReadOnly Property LastUpdate As Long
    Get
      Return mlLastUpdate
    End Get
  End Property

  Public ReadOnly Property OrderRouting As Boolean
    Get
      Return moAccountMessage.OrderRouting
    End Get
  End Property

  Public ReadOnly Property ActiveTimeStart As String
    Get
      Return moAccountMessage.ActiveTimeStart
    End Get
  End Property
  Public ReadOnly Property ActiveTimeStop As String
    Get
      Return moAccountMessage.ActiveTimeStop
    End Get
  End Property

  Public ReadOnly Property WarningThresholdPL As Integer
    Get
      Return moAccountMessage.WarningThresholdPL
    End Get
  End Property
  Public ReadOnly Property WarningThresholdLossLimit As Integer
    Get
      Return moAccountMessage.WarningThresholdLossLimit
    End Get
  End Property
  Public ReadOnly Property WarningThresholdMargin As Integer
    Get
      Return moAccountMessage.WarningThresholdMargin
    End Get
  End Property

  Private miWarningPL As Integer
  Private miWarningLossLimit As Integer
  Private miWarningMargin As Integer
  ''' <summary>
  ''' Computes three warning percentages, each 0 or more, from P&amp;L net of fees and returns True
  ''' if any of them differs from its stored value.
  ''' </summary>
  Private Function CalcWarning() As Boolean
    Dim lbChanged As Boolean = False
    Dim ldecPLToCheck = moUpdateMessage.RPL - moUpdateMessage.FeesAndCommissions + mdecUPL

    ' Loss as a percentage of balance above MinBalance, where a profit gives a negative amount
    ' that CalcPC clamps to 0. For example, RPL -300, fees 50 and UPL -150 give PL -500; with
    ' Balance 10000 and MinBalance 0 the result is CalcPC(500, 10000) = 5.
    Dim liPLPC = CalcPC(-ldecPLToCheck, moUpdateMessage.Balance - moAccountMessage.MinBalance)
    If miWarningPL <> liPLPC Then
      miWarningPL = liPLPC
      lbChanged = True
    End If

    Dim liLossLimit As Integer
    If moAccountMessage.LossLimit > 0 Then
      ' Takes the worse of the overall loss against LossLimit and the day loss against
      ' DayLossLimit. Day loss leaves out OvernightUPL and fees. The day check only runs when
      ' LossLimit and DayLossLimit are positive.
      liLossLimit = Math.Max(CalcPC(-ldecPLToCheck, moAccountMessage.LossLimit),
                             If(moAccountMessage.DayLossLimit > 0, CalcPC(-(moUpdateMessage.RPL + mdecUPL - moUpdateMessage.OvernightUPL), moAccountMessage.DayLossLimit), 0))
    Else
      liLossLimit = 0
    End If

    Dim liLossLimitPC As Integer
    If moAccountMessage.LossLimitPC > 0 Then
      ' Same comparison with the limits expressed as a percentage of balance above MinBalance. For
      ' example, Balance 10000, MinBalance 2000 and LossLimitPC 10 give a limit of 800, so a loss
      ' of 400 gives 50.
      liLossLimitPC = Math.Max(CalcPC(-ldecPLToCheck, (moUpdateMessage.Balance - moAccountMessage.MinBalance) * moAccountMessage.LossLimitPC / 100),
                               If(moAccountMessage.DayLossLimitPC > 0, CalcPC(-(moUpdateMessage.RPL + mdecUPL - moUpdateMessage.OvernightUPL), (moUpdateMessage.Balance - moAccountMessage.MinBalance) * moAccountMessage.DayLossLimitPC / 100), 0))
    Else
      liLossLimitPC = 0
    End If

    ' The reported loss-limit warning is whichever of the absolute and the percentage-based checks
    ' is closer to its limit.
    Dim liWarningLossLimit = Math.Max(liLossLimit, liLossLimitPC)
    If miWarningLossLimit <> liWarningLossLimit Then
      miWarningLossLimit = liWarningLossLimit
      lbChanged = True
    End If

    ' Margin as a percentage of equity, where equity is balance above MinBalance plus net P&L. For
    ' example, Margin 2000 with equity 8000 gives 25.
    Dim liMarginPC = CalcPC(moUpdateMessage.Margin, moUpdateMessage.Balance - moAccountMessage.MinBalance + ldecPLToCheck)
    If miWarningMargin <> liMarginPC Then
      miWarningMargin = liMarginPC
      lbChanged = True
    End If

    Return lbChanged
  End Function

  ''' <summary>
  ''' The divisor is |total| floored at 1, so a zero or tiny total cannot divide by zero; a total of
  ''' 0 with amount 150 gives 15000. The result is capped at Integer.MaxValue before conversion and
  ''' floored at 0, and Convert.ToInt32 rounds to the nearest integer, so 1/3 gives 33. Any
  ''' exception yields 0.
  ''' </summary>
  Private Function CalcPC(pdecAmount As Decimal, pdecTotal As Decimal) As Integer
    Try
      Dim ldecBase As Decimal = Math.Max(1D, Math.Abs(pdecTotal))
      Dim ldecPC As Decimal = pdecAmount / ldecBase * 100D
      Return Math.Max(0, Convert.ToInt32(Math.Min(ldecPC, Convert.ToDecimal(Integer.MaxValue))))
    Catch ex As Exception
      Return 0
    End Try
  End Function

  Public ReadOnly Property WarningPL As Integer
    Get
      Return miWarningPL
    End Get
  End Property
  Public ReadOnly Property WarningLossLimit As Integer
    Get
      Return miWarningLossLimit
    End Get
  End Property
  Public ReadOnly Property WarningMargin As Integer
    Get
      Return miWarningMargin
    End Get
  End Property

  Public ReadOnly Property Firm As String
    Get
      Return moAccountMessage.Firm
    End Get
  End Property
  Public ReadOnly Property Mode As AccountMode
    Get
      Return moAccountMessage.Mode
    End Get
  End Property

  Public ReadOnly Property FeesAndCommissions As Decimal
    Get
      Return moUpdateMessage.FeesAndCommissions
    End Get
  End Property

  Friend ReadOnly Property WideMarket As Integer
    Get
      Return moAccountMessage.WideMarket
    End Get
  End Property

  Friend ReadOnly Property PriceBanding As Integer
    Get
      Return moAccountMessage.PriceBanding
    End Get
  End Property

  ''' <summary>
  ''' Account-wide sums in USD of each position's UPLUSD and UPLTUSD; only CalculateUPL writes them.
  ''' </summary>
  Private mdecUPL As Decimal
  Private mdecUPLT As Decimal
  Private mbEnableUPL As Boolean = False
  ''' <summary>
  ''' Sums position UPL into the two totals and returns True when either total or any warning
  ''' percentage changed, which callers use to decide whether to raise AccountUpdate.
  ''' </summary>
  Private Function CalculateUPL(Optional pbRecalcPositions As Boolean = False) As Boolean
    Dim lbChanged As Boolean = False
    Dim ldecUPL As Decimal = 0
    Dim ldecUPLT As Decimal = 0

    For Each loPosition In Positions
      If pbRecalcPositions Then
        loPosition.CalculateUPL()
      End If

      Select Case loPosition.Market.ContractType

        ' For these contract types, a long position's contribution is floored at zero and a
        ' short's is capped at zero, while a flat position contributes unclamped. For example, Net
        ' 2 with UPLUSD -40 adds 0, and Net -1 with UPLUSD 25 adds 0.
        Case ContractType.BettingExchange _
             , ContractType.BettingSpread _
             , ContractType.Binary

          If loPosition.Net > 0 Then
            ldecUPL += Math.Max(0D, loPosition.UPLUSD)
            ldecUPLT += Math.Max(0D, loPosition.UPLTUSD)
          ElseIf loPosition.Net < 0 Then
            ldecUPL += Math.Min(0D, loPosition.UPLUSD)
            ldecUPLT += Math.Min(0D, loPosition.UPLTUSD)
          Else
            ldecUPL += loPosition.UPLUSD
            ldecUPLT += loPosition.UPLTUSD
          End If

        Case Else
          ldecUPL += loPosition.UPLUSD
          ldecUPLT += loPosition.UPLTUSD
      End Select
    Next

    If ldecUPL <> mdecUPL OrElse ldecUPLT <> mdecUPLT Then
      mdecUPL = ldecUPL
      mdecUPLT = ldecUPLT
      lbChanged = True
    End If

    ' CalcWarning must run after mdecUPL is updated because it reads it, and it is called first,
    ' ahead of Or, on every pass whether or not the totals changed.
    lbChanged = CalcWarning() Or lbChanged

    Return lbChanged
  End Function

  ''' <summary>
  ''' Applies one batch of updates for a single market. Each update either creates an order, which
  ''' only a full OrderUpdate can do, or is applied to the existing order. Changed orders go out in
  ''' one OrderUpdate event, and performance entries the orders add to loPerformance are sent
  ''' through Host.DelaySendMessage.
  ''' </summary>
  Friend Function ProcessOrderUpdate(poMessage As MsgOrderUpdateMultiD) As Long
    If goSwitchTrace.TraceVerbose Then
      Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order updates: {0}", poMessage.ToXML), "T4API")
    End If

    Dim loOrders As New Generic.List(Of Order)
    Dim loPerformance As New MsgOrderPerformance3
    loPerformance.AccountID = poMessage.AccountID
    loPerformance.MarketID = poMessage.MarketID
    Dim lbFailed As Boolean = False
    Dim loMarket As Market = Host.MarketData.GetMarket(poMessage.MarketID)
    Dim loOrder As Order

    For Each loUpdate As MsgOrderUpdateBaseD In poMessage.List
      ' The Orders indexer is looked up by UniqueID; a Nothing result means the order is not yet
      ' known.
      loOrder = Orders(loUpdate.UniqueID)
      If loOrder Is Nothing Then
        If loUpdate.MessageType = MessageType.OrderUpdate Then
          loOrder = New Order(Me, loMarket, DirectCast(loUpdate, MsgOrderUpdateD))
          Orders.Add(loOrder)
          loOrders.Add(loOrder)
          mlLastUpdate = Math.Max(mlLastUpdate, loOrder.Time.Ticks)
        Else
          ' Partial updates for an unknown order cannot build an Order, so they are traced and
          ' dropped.
          Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order not found and not a complete update: {0}", loUpdate.UniqueID), "Warning")
        End If
      Else
        Select Case loUpdate.MessageType
          Case MessageType.OrderUpdate
            loOrder.ProcessOrderUpdate(loUpdate, loPerformance)
          Case MessageType.OrderUpdateFailed
            loOrder.ProcessOrderFailed(loUpdate, loPerformance)
            lbFailed = True
          Case MessageType.OrderUpdateStatus
            loOrder.ProcessOrderStatus(loUpdate, loPerformance)
          Case MessageType.OrderUpdateTrade
            loOrder.ProcessOrderTrade(loUpdate, loPerformance)
          Case MessageType.OrderUpdateTradeLeg
            loOrder.ProcessOrderTradeLeg(loUpdate, loPerformance)
        End Select

        ' An order that receives several updates in one batch is added once per update, so it can
        ' appear more than once in the event list.
        loOrders.Add(loOrder)
        mlLastUpdate = Math.Max(mlLastUpdate, loOrder.Time.Ticks)
      End If
    Next

    If loOrders.Count > 0 Then
      ' Before completion, order events are held back unless the batch contained a failed update,
      ' which is always reported.
      If mbComplete OrElse lbFailed Then
        RaiseOrderUpdate(loOrders, poMessage.Historical)
      End If
    End If

    ' The performance message is sent only when at least one order added an entry to it.
    If loPerformance.Count > 0 Then
      Host.DelaySendMessage(loPerformance)
    End If
  End Function

  Friend Sub ProcessOrderPerformance(poMessage As MsgOrderPerformance3)
    If goSwitchTrace.TraceVerbose Then
      Trace.WriteLine(String.Format("OrderList::ProcessOrderPerformance Orders: {0}", poMessage.ToXML), "T4API")
    End If

    Dim loOrders As New Generic.List(Of Order)

    ' Only orders that are already known and whose ProcessOrderPerformance reports a change go
    ' into the event, which is raised only after completion and with possible-resend set to False.
    For liLoop As Integer = 0 To poMessage.Count - 1
      Dim loOrderPerformance As MsgOrderPerformance3.Order = poMessage(liLoop)
      Dim loOrder As Order = Orders(loOrderPerformance.UniqueID)
      If loOrder IsNot Nothing Then
        If loOrder.ProcessOrderPerformance(poMessage, loOrderPerformance) Then
          loOrders.Add(loOrder)
        End If
      End If
    Next

    If loOrders.Count > 0 AndAlso mbComplete Then
      RaiseOrderPerformance(loOrders, False)
    End If
  End Sub

  Friend Sub ProcessAccountDayChange(poMessage As MsgAccountDayChange)
    If goSwitchTrace.TraceVerbose Then
      Trace.WriteLine(String.Format("OrderList::ProcessDayChange: {0}", poMessage.ToXML), "T4API")
    End If

    Dim loOldOrders As New Generic.List(Of Order)

    ' Selects non-working orders in the message's market that are older than the new trade date; a
    ' TradeDate of zero ticks selects every non-working order in that market.
    For Each loOrder As Order In Orders
      If loOrder.Market.MarketID = poMessage.MarketID AndAlso
         Not loOrder.IsWorking Then
        If (poMessage.TradeDate.Ticks = 0) OrElse (loOrder.TradeDate < poMessage.TradeDate) Then
          loOldOrders.Add(loOrder)
        End If
      End If
    Next

    ' Removal happens in a second loop so Orders is not modified while it is being enumerated
    ' above.
    For Each loOrder In loOldOrders
      Orders.Remove(loOrder)
    Next

    If loOldOrders.Count > 0 Then
      RaiseOrderRemoved(loOldOrders)
    End If
  End Sub

  Friend Sub ProcessOrderMarginInquiryResponse(poMessage As MsgOrderMarginInquiryResponse)
    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine(String.Format("Account::ProcessOrderMarginInquiryResponse [{0}]", moAccountMessage.Account), "T4API")
    End If

    RaiseOrderMarginInquiryResponse(poMessage)
  End Sub

  ''' <summary>
  ''' Completion callbacks waiting to run. TryDequeue removes each callback before it is invoked, so
  ''' each queued callback runs at most once, even if Subscribe and completion drain the queue at
  ''' the same time.
  ''' </summary>
  Private moCallbacks As New ConcurrentQueue(Of Callback)
  Private Class Callback
    Public ReadOnly Method As OnAccountComplete
    Public ReadOnly Tag As Object

    Public Sub New(poCallback As OnAccountComplete, poTag As Object)
      Me.Method = poCallback
      Me.Tag = poTag
    End Sub
  End Class

  Public Sub Subscribe()
    Subscribe(True, Nothing, Nothing)
  End Sub
  Public Sub Subscribe(poCallback As OnAccountComplete)
    Subscribe(True, poCallback, Nothing)
  End Sub
  Public Sub Subscribe(pbEnableUPL As Boolean, poCallback As OnAccountComplete)
    Subscribe(pbEnableUPL, poCallback, Nothing)
  End Sub
  ''' <summary>
  ''' The callback is queued on every call, but only the first call while unsubscribed sends the
  ''' request and fixes EnableUPL, so a later pbEnableUPL is ignored until Unsubscribe. If the
  ''' account is already complete, the queue is drained at once so the new callback runs
  ''' immediately. The shorter overloads pass True for EnableUPL.
  ''' </summary>
  Public Sub Subscribe(pbEnableUPL As Boolean, poCallback As OnAccountComplete, poTag As Object)
    If poCallback IsNot Nothing Then
      moCallbacks.Enqueue(New Callback(poCallback, poTag))
    End If

    If Not mbSubscribed Then
      mbSubscribed = True
      mbComplete = False
      mbEnableUPL = pbEnableUPL

      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine(String.Format("Account::Subscribe2 Subscribing to [{0}], EnableUPL: {1}", moAccountMessage.AccountID, pbEnableUPL), "T4API")
      End If

      SubscribeImp()
      Host.Performance.IncrementAccountCount()
    End If

    If mbComplete Then
      RaiseAccountCallbacks()
    End If
  End Sub

  Private Sub RaiseAccountCallbacks()
    Dim loCallback As Callback = Nothing
    ' Drains the whole queue, giving each callback its own Tag back in the event args; a failing
    ' callback is traced and the rest still run.
    Do While moCallbacks.TryDequeue(loCallback)
      If loCallback.Method IsNot Nothing Then
        Try
          loCallback.Method.Invoke(New AccountCompleteEventArgs(Me, loCallback.Tag))
        Catch ex As Exception
          Trace.WriteLine("Account::RaiseAccountCallbacks Error in user callback: " & ex.ToString, "Error")
        End Try
      Else
        WarnTrace("Account::RaiseAccountCallbacks No callback method!")
      End If
    Loop
  End Sub

  Public Sub Unsubscribe()
    ' Resets the flags and sends the unsubscribe request, but queued callbacks, orders and
    ' positions are left as they are.
    If mbSubscribed Then
      mbSubscribed = False
      mbComplete = False
      mbEnableUPL = False

      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine("Account::Unsubscribe Unsubscribing from " & moAccountMessage.AccountID, "T4API")
      End If

      UnsubscribeImp()
      Host.Performance.DecrementAccountCount()
    End If
  End Sub

  Friend Sub SubscribeImp()
    Try
      ' The request is built and sent while holding the Host lock, and ExitLock in Finally
      ' releases it even if sending throws.
      Host.EnterLock("Account::SubscribeImp")
      Dim loMessage As New MsgAccountSubscribe
      ' Asks for updates and passes LastUpdate with the account ID.
      loMessage.Subscribe = AccountBuffer.Updates
      loMessage.Add(AccountID, LastUpdate)

      Host.SendMessage(loMessage, False)
    Finally
      Host.ExitLock("Account::SubscribeImp")
    End Try
  End Sub

  Friend Sub UnsubscribeImp()
    Try
      Host.EnterLock("Account::UnsubscribeImp")
      Dim loMessage As New MsgAccountSubscribe
      ' Buffer None with 0 in place of a last-update value withdraws the subscription.
      loMessage.Subscribe = AccountBuffer.None
      loMessage.Add(AccountID, 0)

      Host.SendMessage(loMessage, False)
    Finally
      Host.ExitLock("Account::UnsubscribeImp")
    End Try
  End Sub

  Public Overrides Function ToString() As String
    ' Trim removes the trailing space when Description is empty.
    Return String.Format("{0} {1}", AccountNumber, Description).Trim
  End Function

  Friend Sub InitialiseConnectionData()
    ' On (re)connection, only a subscribed account re-sends its subscribe request, carrying the
    ' current LastUpdate.
    If Subscribed Then
      SubscribeImp()
    End If
  End Sub

  Friend Sub DeInitialiseConnectionData()
    ' On disconnection, the stored update message's status is set to NotInitialized and completion
    ' is cleared, so listeners see the status change through AccountUpdate and later events wait
    ' for a new completion.
    If mbSubscribed Then
      moUpdateMessage.Status = AccountStatus.NotInitialized
      mbComplete = False

      RaiseAccountUpdate()
    End If
  End Sub
End Class
