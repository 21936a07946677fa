''' <summary>
''' Wraps one contract's details message and hands out its fields, its market lists, its relations
''' and its live quote and trade feeds, together with a list of contracts, a list of relations and a
''' builder for user-defined strategy requests. ContractList creates or updates a Contract each time
''' a details message arrives; Contract.ProcessContractDetails then swaps in the new message,
''' deserialises its JSON and merges its relations into the contract's ContractRelationList. Market
''' lists are built lazily, either by a filter result or by a GetMarkets callback call, and kept in
''' separate fields for live and expired markets. Feed messages pass through ResolveMarketID, which
''' learns ident-to-MarketID pairs and fills in missing IDs, before ContractFeed is raised.
''' CreateUDS gathers legs with AddLeg, is sent once with Send, and raises RequestComplete when a
''' response arrives or the send fails.
''' </summary>
Public Class Contract

#Region "Public Events"
  Event ContractFeed(ByVal e As ContractFeedEventArgs)
  ''' <summary>
  ''' Catches any exception thrown by a subscriber and traces it, so a faulty handler cannot break
  ''' the feed-processing method that raised the event. Handlers later in the invocation list than
  ''' the one that threw are not called for that message.
  ''' </summary>
  Private Sub RaiseContractFeed(ByVal e As ContractFeedEventArgs)
    Try
      RaiseEvent ContractFeed(e)
    Catch ex As Exception
      Trace.WriteLine("Contract::RaiseContractFeed Error in user event handler: " + ex.ToString, "Error")
    End Try
  End Sub
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' Builds a new TradeDate from the three day-change fields of the current details message on
  ''' every call, so the result follows the latest details, and evaluates it at the host's remote
  ''' time rather than the local clock.
  ''' </summary>
  Public Function GetTradeDate() As Date
    Return New TradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, moDetails.DayChangeTimeAlt).GetTradeDate(Host.RemoteTime)
  End Function
  ''' <summary>
  ''' Same as the parameterless form but for a caller-supplied time, for example to find the trade
  ''' date of a historical timestamp.
  ''' </summary>
  Public Function GetTradeDate(ByVal pdTime As Date) As Date
    Return New TradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, moDetails.DayChangeTimeAlt).GetTradeDate(pdTime)
  End Function
  ''' <summary>
  ''' This property and the pass-throughs below read the current details message; before the first
  ''' ProcessContractDetails they read the default message created with the field.
  ''' </summary>
  Public ReadOnly Property DayChangeTime() As Date
    Get
      Return moDetails.DayChangeTime
    End Get
  End Property
  Public ReadOnly Property DayChangeTimeExceptions() As String
    Get
      Return moDetails.DayChangeTimeExceptions
    End Get
  End Property
  Public ReadOnly Property DayChangeTimeAlt() As Date
    Get
      Return moDetails.DayChangeTimeAlt
    End Get
  End Property
  Public ReadOnly Property Currency() As String
    Get
      Return moDetails.Currency
    End Get
  End Property
  Public ReadOnly Property Category() As CategoryType
    Get
      Return moDetails.Category
    End Get
  End Property

  ''' <summary>
  ''' Holds the object deserialised from DetailsJSON; it is Nothing until ProcessContractDetails has
  ''' run once, and is never Nothing after that.
  ''' </summary>
  Friend ReadOnly Property Details() As ContractDetails
    Get
      Return moContractDetails
    End Get
  End Property
#End Region

#Region "Private member variables"
  Private moData As MarketData
  ''' <summary>
  ''' Starts as an empty message so every getter works before details arrive; ProcessContractDetails
  ''' replaces it as a whole rather than updating its fields.
  ''' </summary>
  Private moDetails As New T4.Messages.MsgContractDetails2
  Private moContractDetails As ContractDetails
  ''' <summary>
  ''' Nothing means no non-expired list has been requested yet; created by the callback GetMarkets
  ''' overloads or by the list form of ProcessFilterMarket.
  ''' </summary>
  Private moMarkets As MarketList = Nothing
  ''' <summary>
  ''' Expired-inclusive counterpart of moMarkets, built with the includeExpired flag True and kept
  ''' apart so the two lists never mix.
  ''' </summary>
  Private moExpiredMarkets As MarketList = Nothing
  Private moRelations As ContractRelationList
  Private moExchange As Exchange
#End Region

#Region "internal member variables"
  ''' <summary>
  ''' The relation list is created here and lives as long as the contract; the contract's IDs come
  ''' only from the later details message, so nothing here depends on them.
  ''' </summary>
  Friend Sub New(ByVal poData As MarketData, ByVal poExchange As Exchange)
    moData = poData
    moExchange = poExchange
    moRelations = New ContractRelationList(moData.Host, Me)
  End Sub
  ''' <summary>
  ''' Raw schedule text used to build the cached TradingSchedule; compared on every read to detect a
  ''' change.
  ''' </summary>
  Private msLastTradingSchedule As String = ""
  Private moTradingSchedule As TradingSchedule = Nothing
  ''' <summary>
  ''' Parses the schedule only when its text differs from the last parsed text, so repeated reads
  ''' reuse one object until a details message brings a new schedule; the Is Nothing test makes the
  ''' first read parse even when the text matches the initial value.
  ''' </summary>
  Public ReadOnly Property TradingSchedule() As TradingSchedule
    Get
      Dim lsSchedule As String = TradingScheduleData
      If (lsSchedule <> msLastTradingSchedule OrElse moTradingSchedule Is Nothing) Then
        msLastTradingSchedule = lsSchedule
        moTradingSchedule = New TradingSchedule(lsSchedule)
      End If
      Return moTradingSchedule
    End Get
  End Property
  Protected ReadOnly Property TradingScheduleData() As String
    Get
      Return moDetails.TradingSchedule
    End Get
  End Property
  ''' <summary>
  ''' Replaces the whole details message, then rebuilds the JSON details object; when
  ''' deserialisation yields Nothing an empty ContractDetails is used, so Details is never Nothing
  ''' afterwards.
  ''' </summary>
  Friend Sub ProcessContractDetails(ByVal poMessage As Messages.MsgContractDetails2)
    moDetails = poMessage
    moContractDetails = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ContractDetails)(moDetails.DetailsJSON)
    If moContractDetails Is Nothing Then
      moContractDetails = New ContractDetails
    End If

    ' Relations are merged, not replaced: relations from earlier messages stay even when a later
    ' message omits them.
    moRelations.ProcessContractRelationDetails(poMessage)
  End Sub

  ''' <summary>
  ''' Forwards a single added or changed market to the non-expired list only, and drops it when that
  ''' list has not been created yet.
  ''' </summary>
  Friend Sub ProcessFilterMarket(ByVal poMarket As Market, ByVal pbNew As Boolean)
    If moMarkets IsNot Nothing Then
      moMarkets.ProcessFilterMarket(poMarket, pbNew)
    End If
  End Sub
  ''' <summary>
  ''' Builds a list from a filter result only when that list does not exist yet; if it already
  ''' exists, from an earlier result or a GetMarkets call, the result is not applied.
  ''' </summary>
  Friend Sub ProcessFilterMarket(ByVal poMarkets As List(Of Market), ByVal pbIncludeExpired As Boolean)
    If pbIncludeExpired Then
      If moExpiredMarkets Is Nothing Then
        moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, True)
        moExpiredMarkets.ProcessFilterResult(poMarkets)
      End If
    Else
      If moMarkets Is Nothing Then
        moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, False)
        moMarkets.ProcessFilterResult(poMarkets)
      End If
    End If
  End Sub
#End Region

#Region "Public Properties"
  Public ReadOnly Property Host() As Host
    Get
      Return moData.Host
    End Get
  End Property

  Public ReadOnly Property ContractID() As String
    Get
      Return moDetails.ContractID
    End Get
  End Property

  Public ReadOnly Property ContractType() As ContractType
    Get
      Return moDetails.ContractType
    End Get
  End Property

  Public ReadOnly Property Description() As String
    Get
      Return moDetails.Description
    End Get
  End Property

  Public Function GetMarkets() As MarketList
    Return GetMarkets(False)
  End Function
  ''' <summary>
  ''' Synchronous lookup that never creates a list: it returns Nothing both when the list was never
  ''' requested and while it is still loading, so callers that need loading use the callback
  ''' overloads.
  ''' </summary>
  Public Function GetMarkets(ByVal pbIncludeExpired As Boolean) As MarketList
    If pbIncludeExpired Then
      If (moExpiredMarkets IsNot Nothing AndAlso moExpiredMarkets.Complete) Then
        Return moExpiredMarkets
      End If
    Else
      If (moMarkets IsNot Nothing AndAlso moMarkets.Complete) Then
        Return moMarkets
      End If
    End If
    Return Nothing
  End Function
  Public Sub GetMarkets(ByVal poCallback As OnMarketListComplete)
    GetMarkets(poCallback, Nothing)
  End Sub
  ''' <summary>
  ''' Creates the non-expired list on first use and lets MarketList decide when to call poCallback,
  ''' so repeated calls share one list.
  ''' </summary>
  Public Sub GetMarkets(ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
    If (moMarkets Is Nothing) Then moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, False)
    moMarkets.GetMarkets(poCallback, poTag)
  End Sub
  ''' <summary>
  ''' Skips the cached lists and asks MarketData directly for markets of one expiry and strategy
  ''' type, identified by this contract's exchange and contract IDs.
  ''' </summary>
  Public Sub GetMarkets(ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal poCallback As OnMarketListComplete)
    moData.GetMarkets(Me.Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, poCallback, Nothing)
  End Sub
  Public Sub GetMarkets(ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
    moData.GetMarkets(Me.Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, poCallback, poTag)
  End Sub

  Public Sub GetMarkets(ByVal pbIncludeExpired As Boolean, ByVal poCallback As OnMarketListComplete)
    GetMarkets(pbIncludeExpired, poCallback, Nothing)
  End Sub
  ''' <summary>
  ''' Routes by pbIncludeExpired: the expired-inclusive list is created lazily here, while the live
  ''' case reuses the plain callback overload.
  ''' </summary>
  Public Sub GetMarkets(ByVal pbIncludeExpired As Boolean, ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
    If (pbIncludeExpired) Then
      If (moExpiredMarkets Is Nothing) Then moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, True)
      moExpiredMarkets.GetMarkets(poCallback, poTag)
    Else
      GetMarkets(poCallback, poTag)
    End If
  End Sub
  ''' <summary>
  ''' Direct MarketData query like the one above, with the expired flag passed through instead of
  ''' choosing a cached list.
  ''' </summary>
  Public Sub GetMarkets(ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
    moData.GetMarkets(Me.Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, pbIncludeExpired, poCallback, Nothing)
  End Sub
  Public Sub GetMarkets(ByVal piExpiryDate As Integer, ByVal penStrategyType As StrategyType, ByVal pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, ByVal poTag As Object)
    moData.GetMarkets(Me.Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, pbIncludeExpired, poCallback, poTag)
  End Sub

  Public ReadOnly Property Relations() As ContractRelationList
    Get
      Return moRelations
    End Get
  End Property

  ''' <summary>
  ''' Inverts the message's Disabled flag, so a default details message yields whatever its Disabled
  ''' default makes it.
  ''' </summary>
  Public ReadOnly Property Enabled() As Boolean
    Get
      Return Not moDetails.Disabled
    End Get
  End Property

  Public ReadOnly Property Exchange() As Exchange
    Get
      Return moExchange
    End Get
  End Property
#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Queues the request's ProcessRequest on the thread pool and returns at once, so the caller gets
  ''' the request object back before the work has started or finished.
  ''' </summary>
  Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
    Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)
    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function
  ''' <summary>
  ''' Same pattern with an extra time-of-day window passed to the batch request.
  ''' </summary>
  Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
    Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function

  ''' <summary>
  ''' Same queue-and-return pattern for the active-market request for one trade date.
  ''' </summary>
  Public Function BeginRequestActiveMarket(ByVal pdTradeDate As Date, ByVal poCallback As ActiveMarketRequest.ChartDataCompleteEventHandler) As ActiveMarketRequest
    Dim loRequest As New ActiveMarketRequest(Me, pdTradeDate, poCallback)
    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function

  ''' <summary>
  ''' Same queue-and-return pattern for per-market trade volume on one trade date.
  ''' </summary>
  Public Function BeginRequestMarketTradeVolumeData(ByVal pdTradeDate As Date, ByVal poCallback As ChartDataMarketVolumeRequest.ChartDataCompleteEventHandler) As ChartDataMarketVolumeRequest
    Dim loRequest As New ChartDataMarketVolumeRequest(Me, pdTradeDate, poCallback)
    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function

  ''' <summary>
  ''' Description is also what ContractComparer sorts by.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return Description
  End Function
#End Region

#Region "Market Data Subscription Methods"
  ''' <summary>
  ''' Resends subscribe messages only for feeds whose flags are on, leaving the flags unchanged; the
  ''' quote sequence is reset first so the next quote message starts a fresh sequence.
  ''' </summary>
  Friend Sub Resubscribe()
    If (mbTradeFeed) Then SubscribeTradeFeedImp(True)
    If (mbQuoteFeed) Then
      miQuoteSequence = -1
      SubscribeQuoteFeedImp(True)
    End If
  End Sub

  ''' <summary>
  ''' Returns early only when every requested feed is already on; for example, Subscribe(True, True)
  ''' with quotes on and trades off resends the quote subscription as well. It never turns a feed
  ''' off and returns True whatever SendMessage reports.
  ''' </summary>
  Public Function Subscribe(ByVal pbQuotes As Boolean, ByVal pbTrades As Boolean) As Boolean
    If (pbQuotes AndAlso mbQuoteFeed) OrElse (Not pbQuotes) Then
      If (pbTrades AndAlso mbTradeFeed) OrElse (Not pbTrades) Then
        Return True ' Already subscribed
      End If
    End If
    If (pbTrades) Then
      mbTradeFeed = True
      SubscribeTradeFeedImp(True)
    End If
    If (pbQuotes) Then
      mbQuoteFeed = True
      miQuoteSequence = -1
      SubscribeQuoteFeedImp(True)
    End If
    Return True
  End Function
  ''' <summary>
  ''' Sends unsubscribe messages for both feeds even when only one was on, then clears both flags;
  ''' there is no way to drop just one feed.
  ''' </summary>
  Public Sub Unsubscribe()
    If (mbQuoteFeed OrElse mbTradeFeed) Then
      SubscribeQuoteFeedImp(False)
      mbQuoteFeed = False
      SubscribeTradeFeedImp(False)
      mbTradeFeed = False
    End If
  End Sub

  ''' <summary>
  ''' The cast throws InvalidCastException if the message is not a snapshot response, and that
  ''' happens outside the handler Try block.
  ''' </summary>
  Friend Sub ProcessContractSnapshotResponse(ByVal poMessage As Messages.Message)
    RaiseContractFeed(New ContractFeedEventArgs(Me, CType(poMessage, Messages.MsgContractSnapshotResponseD)))
  End Sub
#End Region

#Region "Trade Feed - Private members"
  ''' <summary>
  ''' Records that a trade feed was requested; it is set before the message is sent and does not
  ''' confirm the server accepted it.
  ''' </summary>
  Private mbTradeFeed As Boolean = False
  Public ReadOnly Property TradeFeedSubscribed() As Boolean
    Get
      Return mbTradeFeed
    End Get
  End Property

  ''' <summary>
  ''' Builds the message from the current details' exchange ID and the contract ID, so subscribing
  ''' before details arrive sends the default message's values. The send result is returned but
  ''' every caller here ignores it.
  ''' </summary>
  Private Function SubscribeTradeFeedImp(ByVal pbSubscribe As Boolean) As Boolean
    Dim loMessage As New Messages.MsgContractTradeSubscribe()
    loMessage.ExchangeID = moDetails.ExchangeID
    loMessage.ContractID = ContractID
    loMessage.Subscribe = pbSubscribe
    Return Host.SendMessage(loMessage, False)
  End Function
#End Region

#Region "Trade Feed - Internal member functions"
  ''' <summary>
  ''' Fills in missing MarketIDs from the ident map, and learns new pairs, before raising the event,
  ''' so handlers can use MarketID even for items that carried only an ident.
  ''' </summary>
  Friend Sub ProcessContractTrade(ByVal poMessage As Messages.Message)
    With CType(poMessage, T4.Messages.MsgContractTradeD2)
      For Each loItem As T4.Messages.MsgContractTradeD2.Item In .Items
        ResolveMarketID(loItem.MarketID, loItem.MarketIdent)
      Next
    End With
    RaiseContractFeed(New ContractFeedEventArgs(Me, CType(poMessage, Messages.MsgContractTradeD2)))
  End Sub
#End Region

#Region "Quote Feed - Private members"
  Private mbQuoteFeed As Boolean = False
  ''' <summary>
  ''' Last non-negative quote sequence seen; reset to -1 on each subscribe or resubscribe, so -1
  ''' means no sequenced quote has arrived since then.
  ''' </summary>
  Private miQuoteSequence As Integer = -1
  Public ReadOnly Property QuoteFeedSubscribed() As Boolean
    Get
      Return mbQuoteFeed
    End Get
  End Property
  ''' <summary>
  ''' Mirrors SubscribeTradeFeedImp with the quote subscribe message; the same details-first rule
  ''' applies.
  ''' </summary>
  Private Function SubscribeQuoteFeedImp(ByVal pbSubscribe As Boolean) As Boolean
    Dim loMessage As New Messages.MsgContractQuoteSubscribe()
    loMessage.ExchangeID = moDetails.ExchangeID
    loMessage.ContractID = ContractID
    loMessage.Subscribe = pbSubscribe
    Return Host.SendMessage(loMessage, False)
  End Function
#End Region

#Region "Quote Feed - Internal member functions"
  Friend Sub ProcessContractQuote(ByVal poMessage As T4.Messages.MsgContractQuoteD2)
    ' A negative sequence leaves the previously stored value in place rather than overwriting it.
    If (poMessage.Sequence >= 0) Then
      miQuoteSequence = poMessage.Sequence
    End If

    ' Each quote goes through the same ident resolution as trades, so one map serves both feeds.
    For Each loItem As T4.Messages.MsgContractQuoteD2.Quote In poMessage.Quotes
      ResolveMarketID(loItem.MarketID, loItem.MarketIdent)
    Next
    RaiseContractFeed(New ContractFeedEventArgs(Me, poMessage))
  End Sub
#End Region

  ''' <summary>
  ''' Maps market idents to MarketIDs learned from feed messages; ConcurrentDictionary lets reads
  ''' and writes proceed without a separate lock.
  ''' </summary>
  Private ReadOnly moIdentMap As New Concurrent.ConcurrentDictionary(Of Integer, String)

#Region "Private functions"
  ''' <summary>
  ''' Works both ways: a non-empty ID records or overwrites the pair, while an empty or Nothing ID
  ''' is filled from the map. For example, a quote with ID "X" and ident 7 stores 7 to "X", and a
  ''' later item with ident 7 and no ID receives "X". An unknown ident leaves the ID unchanged, and
  ''' because the argument is a property passed ByRef, the value is written back after the call.
  ''' </summary>
  Private Sub ResolveMarketID(ByRef psMarketID As String, ByVal piMarketIdent As Integer)
    If (Not String.IsNullOrEmpty(psMarketID)) Then
      moIdentMap.Item(piMarketIdent) = psMarketID
    Else
      Dim lsMarketID As String = Nothing
      If moIdentMap.TryGetValue(piMarketIdent, lsMarketID) Then psMarketID = lsMarketID
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Drops every ident pair, so idents resolve again only after messages supply their MarketIDs;
  ''' only the non-expired list is told, and the feed flags stay so Resubscribe can restore them.
  ''' </summary>
  Friend Sub DeInitialiseConnectionData()
    moIdentMap.Clear()
    If Not moMarkets Is Nothing Then
      moMarkets.DeInitialiseConnectionData()
    End If
  End Sub
End Class

Friend Class ContractComparer : Implements IComparer(Of Contract)
  ''' <summary>
  ''' Nothing sorts before any contract and the same reference compares equal; otherwise
  ''' String.Compare orders by Description using the current culture, case-sensitively. Distinct
  ''' contracts with equal descriptions compare 0, and List.Sort may place them in either order.
  ''' </summary>
  Public Function Compare(x As Contract, y As Contract) As Integer Implements IComparer(Of Contract).Compare
    If x Is y Then
      Return 0
    ElseIf x Is Nothing Then
      Return -1
    ElseIf y Is Nothing Then
      Return 1
    Else
      Return String.Compare(x.Description, y.Description)
    End If
  End Function
End Class

Public Class ContractList : Implements IEnumerable(Of Contract)
#Region "Private member variables"
  Private moExchange As Exchange
  Private moData As MarketData
  ''' <summary>
  ''' Keyed by ContractID; entries are added by the details processors and never removed here.
  ''' </summary>
  Private moDic As New Concurrent.ConcurrentDictionary(Of String, Contract)
#End Region

#Region "Constructor and internal properties and methods"
  Friend Sub New(ByVal poExchange As Exchange, ByVal poData As MarketData)
    moExchange = poExchange
    moData = poData
  End Sub
#End Region

#Region "Public Properties and methods"
  ''' <summary>
  ''' Returns Nothing for an unknown ID instead of throwing; a Nothing ID makes TryGetValue throw
  ''' ArgumentNullException.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal ContractID As String) As Contract
    Get
      Dim loContract As Contract = Nothing
      moDic.TryGetValue(ContractID, loContract)
      Return loContract
    End Get
  End Property
  Public Function Contains(ByVal ContractID As String) As Boolean
    Return moDic.ContainsKey(ContractID)
  End Function
  Public ReadOnly Property Count() As Integer
    Get
      Return moDic.Count
    End Get
  End Property

  ''' <summary>
  ''' Enumerates a snapshot of the dictionary's values in no defined order; use GetSortedList for
  ''' Description order.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Contract) Implements System.Collections.Generic.IEnumerable(Of Contract).GetEnumerator
    Return moDic.Values.GetEnumerator
  End Function
  Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moDic.Values.GetEnumerator
  End Function
  ''' <summary>
  ''' Sorts a copy, so callers may change the returned list without affecting this collection.
  ''' </summary>
  Public Function GetSortedList() As List(Of Contract)
    Dim loList As New List(Of Contract)(moDic.Values)
    loList.Sort(New ContractComparer)
    Return loList
  End Function
  ''' <summary>
  ''' Filters only when pbPermissionedOnly is True and the master user's entry for this exchange
  ''' exists with the EMINI data type; then only contracts whose Description passes
  ''' MarketUtil.IsEMiniContract are kept. In every other case, including an exchange missing from
  ''' the user's list, the full sorted list comes back, though the user lookup runs either way.
  ''' </summary>
  Public Function GetSortedList(ByVal pbPermissionedOnly As Boolean) As List(Of Contract)
    Dim loUserExchange As UserExchange = moData.Host.MasterUser.Exchanges(moExchange.ExchangeID)

    If pbPermissionedOnly AndAlso loUserExchange IsNot Nothing AndAlso loUserExchange.MarketDataType = MarketDataType.EMINI Then
      Dim loFilteredList As New List(Of Contract)
      For Each loContract As Contract In moDic.Values
        If MarketUtil.IsEMiniContract(loContract.Description) Then
          loFilteredList.Add(loContract)
        End If
      Next
      loFilteredList.Sort(New ContractComparer)
      Return loFilteredList
    End If

    Return GetSortedList()
  End Function

#End Region

#Region "Data processing"
  ''' <summary>
  ''' GetOrAdd creates the contract on its first details message and later updates the same object
  ''' in place, so references callers already hold stay valid; under a race the factory may run
  ''' twice, but only one contract is stored.
  ''' </summary>
  Friend Sub ProcessContractDetails(ByVal poMessage As Messages.Message)
    Dim loDetails As Messages.MsgContractDetails2 = CType(poMessage, Messages.MsgContractDetails2)
    Dim loContract As Contract = moDic.GetOrAdd(loDetails.ContractID, Function(key) New Contract(moData, moExchange))
    loContract.ProcessContractDetails(loDetails)
    ' Only the single-message path raises the contract-details notification.
    moData.RaiseContractDetails(loContract)
  End Sub

  ''' <summary>
  ''' Batch form: each contract is created or updated as above, but no per-contract notification is
  ''' raised.
  ''' </summary>
  Friend Sub ProcessContractDetailsMulti(ByVal poMessage As Messages.Message)
    Dim loMessage As Messages.MsgContractDetailsMulti = CType(poMessage, Messages.MsgContractDetailsMulti)
    For Each loDetails As Messages.MsgContractDetails2 In loMessage
      moDic.GetOrAdd(loDetails.ContractID, Function(key) New Contract(moData, moExchange)).ProcessContractDetails(loDetails)
    Next
  End Sub
#End Region

#Region "Accessor Properties and Methods"
  Public ReadOnly Property Exchange() As Exchange
    Get
      Return moExchange
    End Get
  End Property
#End Region

End Class

''' <summary>
''' Read-only view over one relation entry from a details message; every property reads the wrapped
''' entry directly.
''' </summary>
Public Class ContractRelation
#Region "Private member variables"
  Private moRelation As Messages.MsgContractDetails2.Relation
#End Region

#Region "Public Properties"
  Public ReadOnly Property ExchangeID() As String
    Get
      Return moRelation.ExchangeID
    End Get
  End Property

  Public ReadOnly Property ContractID() As String
    Get
      Return moRelation.ContractID
    End Get
  End Property
  Public ReadOnly Property StartDate() As Date
    Get
      Return moRelation.StartDate
    End Get
  End Property
  Public ReadOnly Property EndDate() As Date
    Get
      Return moRelation.EndDate
    End Get
  End Property
  Public ReadOnly Property ContractType() As ContractType
    Get
      Return moRelation.ContractType
    End Get
  End Property
  Public ReadOnly Property Priority() As Integer
    Get
      Return moRelation.Priority
    End Get
  End Property
#End Region

#Region "Private properties and methods"
  Friend Sub New(ByVal poRelation As Messages.MsgContractDetails2.Relation)
    moRelation = poRelation
  End Sub
#End Region
End Class

Public Class ContractRelationList : Implements IEnumerable(Of ContractRelation)
#Region "Private member variables"
  Private moHost As Host
  Private moContract As Contract
  ''' <summary>
  ''' Keyed by ExchangeID &amp; "_" &amp; ContractID; Item, Contains and
  ''' ProcessContractRelationDetails all build the key the same way.
  ''' </summary>
  Private moDic As New Concurrent.ConcurrentDictionary(Of String, ContractRelation)
#End Region

#Region "Constructor and related properties"
  Friend ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property
  Public ReadOnly Property Contract() As Contract
    Get
      Return moContract
    End Get
  End Property

  Friend Sub New(ByVal poHost As Host, ByVal poContract As Contract)
    moHost = poHost
    moContract = poContract
  End Sub
#End Region

#Region "Accessor Properties and Methods"
  ''' <summary>
  ''' Returns Nothing when no relation exists for the pair.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal ExchangeID As String, ByVal ContractID As String) As ContractRelation
    Get
      Dim loRelation As ContractRelation = Nothing
      moDic.TryGetValue(ExchangeID & "_" & ContractID, loRelation)
      Return loRelation
    End Get
  End Property
  Public Function Contains(ByVal ExchangeID As String, ByVal ContractID As String) As Boolean
    Return moDic.ContainsKey(ExchangeID & "_" & ContractID)
  End Function
  Public ReadOnly Property Count() As Integer
    Get
      Return moDic.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ContractRelation) Implements System.Collections.Generic.IEnumerable(Of ContractRelation).GetEnumerator
    Return moDic.Values.GetEnumerator
  End Function
  Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moDic.Values.GetEnumerator
  End Function
#End Region

#Region "Data processing"
  ''' <summary>
  ''' GetOrAdd keeps the first relation stored for a key, so a later message with new dates or
  ''' priority for the same exchange and contract does not replace it.
  ''' </summary>
  Friend Sub ProcessContractRelationDetails(ByVal poMessage As Messages.MsgContractDetails2)
    For Each loRelation As Messages.MsgContractDetails2.Relation In poMessage.Relations
      Dim loRelationObject As New ContractRelation(loRelation)
      moDic.GetOrAdd(loRelationObject.ExchangeID & "_" & loRelationObject.ContractID, loRelationObject)
    Next
  End Sub
#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Returns the first FUTURE relation of priority 5 or more whose start is before and end after
  ''' the host's remote time, with both bounds strict. Dictionary order is undefined, so when
  ''' several qualify, which one is returned is not fixed.
  ''' </summary>
  Friend Function GetUnderlyingFuture() As ContractRelation
    ' Properly check the start date and the expiry date
    For Each loRelation As ContractRelation In Me
      If loRelation.ContractType = ContractType.FUTURE _
      AndAlso loRelation.StartDate < Host.RemoteTime _
      AndAlso loRelation.EndDate > Host.RemoteTime _
                         AndAlso loRelation.Priority >= 5 Then
        Return loRelation
      End If
    Next
    Return Nothing
  End Function
  ''' <summary>
  ''' Unlike GetUnderlyingFuture, options relations are not filtered by date; only the type and the
  ''' priority band of 5 or more are checked.
  ''' </summary>
  Public Function GetOptionsRelations() As List(Of ContractRelation)
    Dim loRelations As New List(Of ContractRelation)
    For Each loRelation As ContractRelation In Me
      If loRelation.ContractType = ContractType.OPTION_ _
      AndAlso loRelation.Priority >= 5 Then
        loRelations.Add(loRelation)
      End If
    Next
    Return loRelations
  End Function

  ''' <summary>
  ''' Only a futures contract returns anything: relations of the same type with an end before the
  ''' 2100 cutoff and a priority below 5, the opposite priority band from the two methods above.
  ''' </summary>
  Public Function GetChartDataRelations() As List(Of ContractRelation)
    Dim loRelations As New List(Of ContractRelation)
    If moContract.ContractType = ContractType.FUTURE Then
      For Each loRelation As ContractRelation In Me
        If (moContract.ContractType = loRelation.ContractType _
        AndAlso loRelation.EndDate < CDate("1 jan 2100") _
        AndAlso loRelation.Priority < 5) Then
          loRelations.Add(loRelation)
        End If
      Next
    End If
    Return loRelations
  End Function
#End Region

End Class

''' <summary>
''' Builds and sends a user-defined strategy request: construct with strategy type and account, add
''' legs with AddLeg, call Send once, then read Status, StatusDetail and MarketRef after
''' RequestComplete.
''' </summary>
Public Class CreateUDS
#Region "Public Events"
  Event RequestComplete(ByVal poStrategy As CreateUDS)
#End Region

#Region "Public types"
  Public Class Leg
    ' Required to create leg
    Public ReadOnly Market As Market
    Public ReadOnly BuySell As BuySell
    Public ReadOnly Volume As Integer

    ' May be filled before sending to enhance trading or risk
    Public Price As Decimal?
    Public Delta As Decimal?

    ''' <summary>
    ''' Throws for an Undefined side or a negative volume, so every leg that reaches AddLeg has a
    ''' definite side.
    ''' </summary>
    Public Sub New(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer)
      If penBuySell = BuySell.Undefined Then Throw New Exception("BuySell cannot be Undefined")
      If piVolume < 0 Then Throw New Exception("Volume must be positive")
      Market = poMarket
      BuySell = penBuySell
      Volume = piVolume
    End Sub
  End Class
#End Region

#Region "Private member variables"
  Private ReadOnly Data As MarketData
  Friend ReadOnly Details As New Messages.MsgCreateUDS
  ''' <summary>
  ''' Set only after SendUDS reports success, so a failed Send can be retried while later calls
  ''' after a success do nothing.
  ''' </summary>
  Private mbSent As Boolean = False
#End Region

#Region "Constructor and internal properties and methods"
  Friend Sub New(ByVal poData As MarketData, ByVal penStrategyType As T4.StrategyType, ByVal poAccount As Account)
    Data = poData
    Details.Details.StrategyType = penStrategyType
    Details.AccountID = poAccount.AccountID
    Details.AccountNumber = poAccount.AccountNumber
  End Sub
#End Region

#Region "Public Properties and Methods"
  ''' <summary>
  ''' On failure it writes the detail into the placeholder response and raises RequestComplete
  ''' synchronously on the caller's thread, so handlers must be attached before Send.
  ''' </summary>
  Public Sub Send()
    If (Not mbSent) Then
      If Data.SendUDS(Me) Then
        mbSent = True
      Else
        Response.StatusDetail = "Failed to send request"
        RaiseEvent RequestComplete(Me)
      End If
    End If
  End Sub
#End Region

#Region "Response data"
  ''' <summary>
  ''' Starts as an empty response so the status properties can be read before any reply;
  ''' ProcessCreateUDSResponse replaces it with the server's message.
  ''' </summary>
  Friend Response As New Messages.MsgCreateUDSResponse
  Friend Sub ProcessCreateUDSResponse(ByVal poMessage As Messages.MsgCreateUDSResponse)
    Response = poMessage
    RaiseEvent RequestComplete(Me)
  End Sub
  Private ReadOnly OrderSource As OrderSource = OrderSource.API
#End Region

#Region "Account, which exchange is all set in constructor"
  ''' <summary>
  ''' Returns an empty string when the leg is added, otherwise an error message, and adds nothing on
  ''' error. The first leg fixes the strategy's exchange, contract and expiry. A later leg must
  ''' share the first "_"-separated part of the stored exchange ID: after a first leg on "A_B", a
  ''' leg on "A_C" is accepted and one on "D" is rejected.
  ''' </summary>
  Public Function AddLeg(ByVal poLeg As Leg) As String
    Dim loMessage As Messages.MsgMarketDetails = Details.Details

    ' Error if not supported
    If Not poLeg.Market.Exchange.UDS Then
      Return "This exchange does not support UDS"
    End If

    If (loMessage.Legs.Count = 0) Then
      ' First leg, save exchange and ContractID
      loMessage.ExchangeID = poLeg.Market.Exchange.ExchangeID
      loMessage.ContractID = poLeg.Market.Contract.ContractID
      loMessage.ExpiryDate = poLeg.Market.ExpiryDate
    Else
      Dim lsPreviousLegExchanges As String() = loMessage.ExchangeID.Split("_"c)
      Dim lsNewLegExchanges As String() = poLeg.Market.Exchange.ExchangeID.Split("_"c)
      If lsNewLegExchanges.Length = 0 OrElse lsPreviousLegExchanges.Length = 0 OrElse lsNewLegExchanges(0) <> lsPreviousLegExchanges(0) Then
        Return "All legs must be for the same exchange"
      End If
    End If

    ' The leg index is the current leg count, so legs are numbered 0, 1, 2 in the order added;
    ' volume is multiplied by BuySell's numeric value, so the side is carried in the number, and
    ' CStr formats Delta with the current culture.
    loMessage.Legs.Add(loMessage.Legs.Count,
                       poLeg.Market.MarketID,
                       poLeg.Market.ExpiryDate,
                       CInt(poLeg.BuySell) * poLeg.Volume,
                       "", "", If(poLeg.Delta.HasValue, CStr(poLeg.Delta.Value), ""),
                       Price.FromDecimalN(poLeg.Price),
                       0)
    Return ""
  End Function
#End Region

#Region "Result properties"
  ''' <summary>
  ''' Reads from the outgoing request, whereas Status, StatusDetail and MarketRef read from the
  ''' response.
  ''' </summary>
  Public ReadOnly Property RequestID() As String
    Get
      Return Details.RequestID
    End Get
  End Property
  ' New status - Result after sending request
  Public ReadOnly Property Status() As UDSStatus
    Get
      Return Response.Status
    End Get
  End Property

  Public ReadOnly Property StatusDetail() As String
    Get
      Return Response.StatusDetail
    End Get
  End Property

  Public ReadOnly Property MarketRef() As String
    Get
      Return Response.MarketRef
    End Get
  End Property
#End Region

#Region "Market definition in constructor plus acct number"
  ''' <summary>
  ''' These reflect the first leg added; before any leg they return the request message's defaults.
  ''' </summary>
  Public ReadOnly Property ExchangeID() As String
    Get
      Return Details.Details.ExchangeID
    End Get
  End Property
  Public ReadOnly Property ContractID() As String
    Get
      Return Details.Details.ContractID
    End Get
  End Property
  Public ReadOnly Property ExpiryDate() As Integer
    Get
      Return Details.Details.ExpiryDate
    End Get
  End Property

#End Region
End Class
