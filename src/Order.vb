''' <summary>
''' Sorts orders newest first by SubmitTime. A Nothing entry sorts ahead of any order, and two
''' references to the same order compare equal.
''' </summary>
Friend Class OrderComparer : Implements IComparer(Of Order)

    Function Compare(x As Order, y As Order) As Integer Implements IComparer(Of Order).Compare
        If x Is y Then Return 0
        If x Is Nothing Then Return -1
        If y Is Nothing Then Return 1
        ' The arguments are swapped to reverse the order, so an order submitted later compares
        ' as smaller and comes first. Equal SubmitTimes compare as 0, and List.Sort is not
        ' stable, so such orders may swap places between sorts.
        Return y.SubmitTime.CompareTo(x.SubmitTime)
    End Function

End Class

''' <summary>
''' A read-only view over one history message. Every property reads the message on each call,
''' except ActivationData, which is kept after it is first parsed.
''' </summary>
Public Class OrderHistory

    Private moHistory As T4.Messages.MsgOrderHistoryItem2
    Private moActivationData As ActivationData

    Friend Sub New(poHistory As T4.Messages.MsgOrderHistoryItem2)
        moHistory = poHistory
    End Sub

    Public ReadOnly Property ExchangeOrderID() As String
        Get
            Return moHistory.ExchangeOrderID
        End Get
    End Property

    Public ReadOnly Property Time() As Date
        Get
            Return moHistory.Time
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return moHistory.TradeDate
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            Return moHistory.UserID
        End Get
    End Property

    Public ReadOnly Property Username() As String
        Get
            Return moHistory.Username
        End Get
    End Property

    Public ReadOnly Property UserAddress() As String
        Get
            Return moHistory.UserAddress
        End Get
    End Property

    Public ReadOnly Property TimeType() As TimeType
        Get
            ' CType does not check the value. A number with no matching TimeType member comes
            ' back as an undefined enum value, and the same holds for PriceType and Status.
            Return CType(moHistory.TimeType, TimeType)
        End Get
    End Property

    Public ReadOnly Property PriceType() As PriceType
        Get
            Return CType(moHistory.PriceType, PriceType)
        End Get
    End Property

    Public ReadOnly Property CurrentVolume() As Integer
        Get
            Return moHistory.CurrentVolume
        End Get
    End Property

    Public ReadOnly Property CurrentLimitPrice() As Nullable(Of Decimal)
        Get
            Return moHistory.CurrentLimitPrice
        End Get
    End Property

    Public ReadOnly Property CurrentStopPrice() As Nullable(Of Decimal)
        Get
            Return moHistory.CurrentStopPrice
        End Get
    End Property

    Public ReadOnly Property NewVolume() As Integer
        Get
            Return moHistory.NewVolume
        End Get
    End Property

    Public ReadOnly Property NewLimitPrice() As Nullable(Of Decimal)
        Get
            Return moHistory.NewLimitPrice
        End Get
    End Property

    Public ReadOnly Property NewStopPrice() As Nullable(Of Decimal)
        Get
            Return moHistory.NewStopPrice
        End Get
    End Property

    Public ReadOnly Property ResponsePending() As ResponsePending
        Get
            Return moHistory.ResponsePending
        End Get
    End Property

    Public ReadOnly Property Status() As OrderStatus
        Get
            Return CType(moHistory.Status, OrderStatus)
        End Get
    End Property

    Public ReadOnly Property StatusDetail() As String
        Get
            Return moHistory.StatusDetail
        End Get
    End Property

    Public ReadOnly Property Tag() As String
        Get
            Return moHistory.Tag
        End Get
    End Property

    Public ReadOnly Property TotalFillVolume() As Integer
        Get
            Return moHistory.TotalFillVolume
        End Get
    End Property

    Public ReadOnly Property WorkingVolume() As Integer
        Get
            ' Working volume is reported only while the order is Sent,
            ' AwaitingExchangeResponse or Working. For any other status this returns 0, whatever
            ' the message holds.
            Select Case CType(moHistory.Status, OrderStatus)
                Case OrderStatus.Sent, OrderStatus.AwaitingExchangeResponse, OrderStatus.Working
                    Return moHistory.WorkingVolume
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property ExchangeTime() As Date
        Get
            Return moHistory.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property Change() As OrderChange
        Get
            Return moHistory.Change
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moHistory.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ExchangeLoginID() As String
        Get
            Return moHistory.ExchangeLoginID
        End Get
    End Property

    Public ReadOnly Property ExecutingLoginID() As String
        Get
            Return moHistory.ExecutingLoginID
        End Get
    End Property

    Public ReadOnly Property SequenceOrder() As Integer
        Get
            Return moHistory.SequenceOrder
        End Get
    End Property

    Public ReadOnly Property SessionID() As String
        Get
            Return moHistory.SessionID
        End Get
    End Property

    Public ReadOnly Property AppID() As String
        Get
            Return moHistory.AppID
        End Get
    End Property

    Public ReadOnly Property AppName() As String
        Get
            Return moHistory.AppName
        End Get
    End Property

    Public ReadOnly Property ExchangeSvr() As String
        Get
            Return moHistory.ExchangeSvr
        End Get
    End Property

    Public ReadOnly Property AccountSvr() As String
        Get
            Return moHistory.AccountSvr
        End Get
    End Property

    Public ReadOnly Property UserSvr() As String
        Get
            Return moHistory.UserSvr
        End Get
    End Property

    Public ReadOnly Property ActivationType As ActivationType
        Get
            Return moHistory.ActivationType

        End Get
    End Property

    Public ReadOnly Property ActivationData As ActivationData
        Get
            ' The parsed result is cached after the first call. For None and AllBiddersTouched
            ' it stays Nothing, so this check runs again on every call and still returns
            ' Nothing.
            If moActivationData Is Nothing Then
                Select Case moHistory.ActivationType
                    Case T4.ActivationType.None, T4.ActivationType.AllBiddersTouched
                        ' There are no activation details so ignore
                    Case Else
                        moActivationData = API.ActivationData.FromInvariant(moHistory.ActivationDetails)
                End Select
            End If
            Return moActivationData
        End Get
    End Property

    Public ReadOnly Property TrailPrice As Nullable(Of Decimal)
        Get
            ' Negative values are also reported as Nothing, so only a positive trail price is
            ' ever returned.
            If Not (moHistory.TrailPrice > 0) Then Return Nothing ' Message sends 0 instead of null
            Return moHistory.TrailPrice
        End Get
    End Property

    Public ReadOnly Property CurrentMaxShow() As Integer
        Get
            Return moHistory.CurrentMaxShow
        End Get
    End Property

    Public ReadOnly Property NewMaxShow() As Integer
        Get
            Return moHistory.NewMaxShow
        End Get
    End Property

    Public ReadOnly Property MaxVolume() As Integer
        Get
            Return moHistory.MaxVolume
        End Get
    End Property

End Class

''' <summary>
''' Orders are keyed by UniqueID. Enumeration follows no particular order; use GetSortedList for
''' newest first.
''' </summary>
Public Class OrderList : Implements IEnumerable(Of Order)

    Private moDic As New Concurrent.ConcurrentDictionary(Of String, Order)()
    Private moSorted As List(Of Order) = Nothing

    Friend Sub New()
    End Sub

    Friend Sub Add(poOrder As Order)
        ' A second order with an existing UniqueID is ignored and the first one is kept. The
        ' sorted cache is cleared either way.
        SyncLock moDic
            moDic.TryAdd(poOrder.UniqueID, poOrder)
            moSorted = Nothing
        End SyncLock
    End Sub

    Friend Sub Remove(poOrder As Order)
        ' Removing an order whose UniqueID is not present does nothing.
        SyncLock moDic
            moDic.TryRemove(poOrder.UniqueID, Nothing)
            moSorted = Nothing
        End SyncLock
    End Sub

    Default Public ReadOnly Property Item(UniqueID As String) As Order
        Get
            Dim loOrder As Order = Nothing
            ' Returns Nothing for an unknown UniqueID instead of throwing.
            moDic.TryGetValue(UniqueID, loOrder)
            Return loOrder
        End Get
    End Property

    Public Function Contains(UniqueID As String) As Boolean
        Return moDic.ContainsKey(UniqueID)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Order) Implements IEnumerable(Of Order).GetEnumerator
        ' ConcurrentDictionary.Values is a copy taken at call time, so a concurrent Add or
        ' Remove does not disturb an enumeration already in progress.
        Return moDic.Values.GetEnumerator()
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator
        Return moDic.Values.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return IEnumerable_GetEnumerator()
    End Function

    Public Function GetSortedList() As List(Of Order)
        ' The list is built under the same lock as Add and Remove, so a concurrent change cannot
        ' be lost by writing an older list back into the cache.
        SyncLock moDic
            Dim loSorted As List(Of Order) = moSorted
            If loSorted Is Nothing Then
                loSorted = New List(Of Order)(moDic.Values)
                loSorted.Sort(New OrderComparer())
                ' Every caller gets this same list instance until the next Add or Remove. A change
                ' one caller makes to it is seen by the others.
                moSorted = loSorted
            End If
            Return loSorted
        End SyncLock
    End Function

End Class


Public Class OrderPullBatch

    Private ReadOnly Host As Host

    Private moList As New List(Of OrderPullItem)

    Friend Sub New(poHost As Host)
        Host = poHost
    End Sub

    ''' <summary>
    ''' Adds a new pull request to the batch to be sent as a MsgOrderPull2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to pull. Cannot be null.</param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order)
        ' Pulls as the host's master user and flags the request as manual.
        Add(poOrder, Host.MasterUser, True)
    End Sub

    ''' <summary>
    ''' Adds a new pull request to the batch to be sent as a MsgOrderPull2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to pull. Cannot be null.</param>
    ''' <param name="poUser">User to send the Order Pull request as. Cannot be null.</param>
    ''' <param name="pbManualOrderIndicator"></param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, poUser As User, pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        If poUser Is Nothing Then Throw New ArgumentNullException(NameOf(poUser))
        ' Account state is checked only when the item is added, not again in Send.
        If Not poOrder.Account.Subscribed OrElse Not poOrder.Account.Complete Then
            Throw New ArgumentException("Order pull is only allowed if the Account is subscribed and complete", NameOf(poOrder))
        End If
        moList.Add(New OrderPullItem(poOrder, poUser, pbManualOrderIndicator))
    End Sub

    ''' <summary>
    ''' Adds a new pull request to the batch to be sent as a MsgOrderPull2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to pull. Cannot be null.</param>
    ''' <param name="psUsername">Username to send the Order Pull request as. Cannot be null or empty.</param>
    ''' <param name="pbManualOrderIndicator"></param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, psUsername As String, pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        ' A blank or whitespace-only name is rejected with ArgumentNullException, not
        ' ArgumentException.
        If String.IsNullOrWhiteSpace(psUsername) Then Throw New ArgumentNullException(NameOf(psUsername))
        If Not poOrder.Account.Subscribed OrElse Not poOrder.Account.Complete Then
            Throw New ArgumentException("Order pull is only allowed if the Account is subscribed and complete", NameOf(poOrder))
        End If
        moList.Add(New OrderPullItem(poOrder, psUsername, pbManualOrderIndicator))
    End Sub

    ''' <summary> Returns the number of pull items added to the batch. </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Sends the order Pull requests in the batch grouped into "MsgOrderPull2" messages
    ''' as needed (max 16 orders per message). Starts by locking the Host, and raises the
    ''' Account order updates for the orders that were pulled.
    ''' </summary>
    Public Sub Send()
        ' The whole build, send and update sequence runs under the host lock. The tag given to
        ' EnterLock must match the one given to ExitLock.
        Host.EnterLock(NameOf(OrderPullBatch) & "::" & NameOf(Send))
        Try

            ' Build map of accounts to orders that were successfully added
            Dim loAccountMap As New Dictionary(Of Account, List(Of Order))

            ' Build map of the T4 messages that would be sent
            Dim loGroupMap As New Dictionary(Of String, Messages.MsgOrderPull2)
            ' The list is not cleared by Send, so calling Send again walks the same items a
            ' second time.
            For Each loItem As OrderPullItem In moList

                ' Find or create the T4 message for the Group Key
                Dim loMsg As Messages.MsgOrderPull2 = Nothing
                loGroupMap.TryGetValue(loItem.GroupKey, loMsg)
                If loMsg Is Nothing Then
                    loMsg = New Messages.MsgOrderPull2()
                    loMsg.AccountID = loItem.Order.Account.AccountID
                    loMsg.MarketID = loItem.Order.Market.MarketID
                    loMsg.ExchangeID = loItem.Order.Market.ExchangeID
                    ' The time is taken when a group's message is created. A group split into
                    ' several messages gets a new time on each one.
                    loMsg.Time = HighResolutionDateTime.Now
                    If loItem.ManualOrderIndicator Then
                        loMsg.AppType = ApplicationType.Manual
                    Else
                        loMsg.AppType = ApplicationType.Automated
                    End If
                    loGroupMap(loItem.GroupKey) = loMsg
                End If

                ' Create Pull Request for the Order
                Dim lbCreated As Boolean
                If loItem.User IsNot Nothing Then
                    lbCreated = loItem.Order.CreatePull(loItem.User)
                Else
                    lbCreated = loItem.Order.CreatePull(loItem.Username)
                End If
                ' Only orders whose pull was created are added to the message and reported. A
                ' refused pull is skipped without an error.
                If lbCreated Then
                    loItem.Order.AddPullOrder(loMsg)

                    ' Add to the account's list
                    Dim loList As List(Of Order) = Nothing
                    loAccountMap.TryGetValue(loItem.Order.Account, loList)
                    If loList Is Nothing Then
                        loList = New List(Of Order)()
                        loAccountMap(loItem.Order.Account) = loList
                    End If
                    loList.Add(loItem.Order)
                End If

                ' Flush a Pull message if maximum reached
                If loMsg.Count >= 16 Then
                    ' The count is checked after every item, so a message is sent as soon as
                    ' it holds 16 orders and never grows past that.
                    Host.SendMessage(loMsg, False)
                    ' Removing the full message from the map makes the next item with this key
                    ' start a new message. For example, 40 pulls that share one key go out as
                    ' three messages of 16, 16 and 8 orders.
                    loGroupMap.Remove(loItem.GroupKey)
                End If

            Next

            ' Send off remaining partial messages
            For Each loMsg As Messages.MsgOrderPull2 In loGroupMap.Values
                If loMsg.Count > 0 Then Host.SendMessage(loMsg, False)
            Next

            ' Raise account updates
            For Each loPair As KeyValuePair(Of Account, List(Of Order)) In loAccountMap
                ' Updates are raised once per account, after every message has been sent, with
                ' that account's orders in the order they were added.
                loPair.Key.RaiseOrderUpdate(loPair.Value, False)
            Next

        Finally
            ' This is in Finally so the lock is released even when CreatePull or SendMessage
            ' throws. Messages sent before the exception stay sent, and no account updates are
            ' raised for them.
            Host.ExitLock(NameOf(OrderPullBatch) & "::" & NameOf(Send))
        End Try

    End Sub

    Private Class OrderPullItem
        Public ReadOnly Order As Order
        Public ReadOnly User As User
        Public ReadOnly Username As String
        Public ReadOnly ManualOrderIndicator As Boolean

        Public Sub New(poOrder As Order, poUser As User, pbManualOrderIndicator As Boolean)
            Order = poOrder
            User = poUser
            ' Add has already checked that the User is not Nothing. The Username is copied
            ' here, so the item keeps the name the user had when it was added.
            Username = poUser.Username
            ManualOrderIndicator = pbManualOrderIndicator
        End Sub

        Public Sub New(poOrder As Order, psUsername As String, pbManualOrderIndicator As Boolean)
            Order = poOrder
            User = Nothing
            Username = psUsername
            ManualOrderIndicator = pbManualOrderIndicator
        End Sub

        Public Function GroupKey() As String
            Dim lsUsername As String
            If User IsNot Nothing Then
                ' An item added with a User groups by UserID, and an item added by name groups
                ' by its upper-cased username. So the same person added both ways ends up in
                ' two separate messages.
                lsUsername = User.UserID
            Else
                ' Names are compared without regard to case, so "abc" and "ABC" share a group.
                lsUsername = If(Username?.ToUpperInvariant(), String.Empty)
            End If
            ' The key decides which items can share one message: same sender, manual flag,
            ' account, market and executing login. The message header is filled from the first
            ' item of a group, so every header field must follow from the key. ExchangeID
            ' qualifies because it comes from the market.
            Return $"{lsUsername}_{ManualOrderIndicator}_{Order.Account.AccountID}_{Order.Market.MarketID}_{Order.ExecutingLoginID}"
        End Function

    End Class

End Class

Public Class OrderRevisionBatch

    Private ReadOnly Host As Host

    Private moList As New List(Of OrderRevisionItem)

    Friend Sub New(poHost As Host)
        Host = poHost
    End Sub

    ''' <summary>
    ''' Overload for simplified revision request (only volume and price).
    ''' Adds a new Revision request to the batch to be sent as a MsgOrderRevision2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to revise. Cannot be null.</param>
    ''' <param name="piVolume">Revised Volume.</param>
    ''' <param name="poLimitPrice">Revised Limit Price.</param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal))
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        ' Fields that are not being revised are taken from the order's current values and sent
        ' unchanged. The request goes as the master user and is flagged manual.
        Add(poOrder, piVolume, poLimitPrice, poOrder.CurrentStopPrice, poOrder.TrailPrice, poOrder.ActivationData, poOrder.CurrentMaxShow, Host.MasterUser, True)
    End Sub

    ''' <summary>
    ''' Overload for revision of price and Stop price
    ''' Adds a new Revision request to the batch to be sent as a MsgOrderRevision2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to revise. Cannot be null.</param>
    ''' <param name="piVolume">Revised Volume.</param>
    ''' <param name="poLimitPrice">Revised Limit Price.</param>
    ''' <param name="poStopPrice">Revised Stop Price.</param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal), poStopPrice As Nullable(Of Decimal))
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        ' Same as above, except the stop price is also supplied. Trail price, activation data
        ' and max show keep the order's current values.
        Add(poOrder, piVolume, poLimitPrice, poStopPrice, poOrder.TrailPrice, poOrder.ActivationData, poOrder.CurrentMaxShow, Host.MasterUser, True)
    End Sub

    ''' <summary>
    ''' Full overload for revision request
    ''' Adds a new Revision request to the batch to be sent as a MsgOrderRevision2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to revise. Cannot be null.</param>
    ''' <param name="piVolume">Revised Volume.</param>
    ''' <param name="poLimitPrice">Revised Limit Price.</param>
    ''' <param name="poStopPrice">Revised Stop Price.</param>
    ''' <param name="poTrailPrice">Revised Trail Price (offset).</param>
    ''' <param name="poActivationData">Revised Activation data.</param>
    ''' <param name="piMaxShow">Revised Max Show Quantity.</param>
    ''' <param name="poUser">User to send the Order request as. Cannot be null.</param>
    ''' <param name="pbManualOrderIndicator"></param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal), poStopPrice As Nullable(Of Decimal), poTrailPrice As Nullable(Of Decimal), poActivationData As ActivationData, piMaxShow As Integer, poUser As User, pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        If poUser Is Nothing Then Throw New ArgumentNullException(NameOf(poUser))
        If Not poOrder.Account.Subscribed OrElse Not poOrder.Account.Complete Then
            Throw New ArgumentException("Order revision is only allowed if the Account is subscribed and complete", NameOf(poOrder))
        End If
        moList.Add(New OrderRevisionItem(poOrder, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser, pbManualOrderIndicator))
    End Sub

    ''' <summary>
    ''' Full overload for revision request
    ''' Adds a new Revision request to the batch to be sent as a MsgOrderRevision2.
    ''' Throws exceptions if the parameters are invalid.
    ''' </summary>
    ''' <param name="poOrder">T4 Order to revise. Cannot be null.</param>
    ''' <param name="piVolume">Revised Volume.</param>
    ''' <param name="poLimitPrice">Revised Limit Price.</param>
    ''' <param name="poStopPrice">Revised Stop Price.</param>
    ''' <param name="poTrailPrice">Revised Trail Price (offset).</param>
    ''' <param name="poActivationData">Revised Activation data.</param>
    ''' <param name="piMaxShow">Revised Max Show Quantity.</param>
    ''' <param name="psUsername">Username to send the Order Revision2 request as. Cannot be null or empty.</param>
    ''' <param name="pbManualOrderIndicator"></param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException"></exception>
    Public Sub Add(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal), poStopPrice As Nullable(Of Decimal), poTrailPrice As Nullable(Of Decimal), poActivationData As ActivationData, piMaxShow As Integer, psUsername As String, pbManualOrderIndicator As Boolean)
        If poOrder Is Nothing Then Throw New ArgumentNullException(NameOf(poOrder))
        ' A blank or whitespace-only name is rejected with ArgumentNullException, not
        ' ArgumentException.
        If String.IsNullOrWhiteSpace(psUsername) Then Throw New ArgumentNullException(NameOf(psUsername))
        If Not poOrder.Account.Subscribed OrElse Not poOrder.Account.Complete Then
            Throw New ArgumentException("Order revision is only allowed if the Account is subscribed and complete", NameOf(poOrder))
        End If
        moList.Add(New OrderRevisionItem(poOrder, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, psUsername, pbManualOrderIndicator))
    End Sub

    ''' <summary> Returns the number of Revision items added to the batch. </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Sends the order Revision requests in the batch grouped into "MsgOrderRevision2" messages
    ''' as needed (max 16 orders per message). Starts by locking the Host, and raises the
    ''' Account order updates for the orders that were revised.
    ''' </summary>
    Public Sub Send()
        Host.EnterLock(NameOf(OrderRevisionBatch) & "::" & NameOf(Send))
        Try

            ' Build map of accounts to orders that were successfully revised
            Dim loAccountMap As New Dictionary(Of Account, List(Of Order))

            ' Build map of the T4 messages that would be sent
            Dim loGroupMap As New Dictionary(Of String, Messages.MsgOrderRevision2)
            For Each loItem As OrderRevisionItem In moList

                ' Find or create the T4 message for the Group Key
                Dim loMsg As Messages.MsgOrderRevision2 = Nothing
                ' Grouping works as in the pull batch: the first item of a key fills the
                ' message header, and later items with the same key join that message.
                loGroupMap.TryGetValue(loItem.GroupKey, loMsg)
                If loMsg Is Nothing Then
                    loMsg = New Messages.MsgOrderRevision2()
                    loMsg.AccountID = loItem.Order.Account.AccountID
                    loMsg.MarketID = loItem.Order.Market.MarketID
                    loMsg.ExchangeID = loItem.Order.Market.ExchangeID
                    loMsg.Time = HighResolutionDateTime.Now
                    If loItem.ManualOrderIndicator Then
                        loMsg.AppType = ApplicationType.Manual
                    Else
                        loMsg.AppType = ApplicationType.Automated
                    End If
                    loMsg.HasDecimalPrices = True   ' Enable Decimal Price support option in Revision request message
                    loGroupMap(loItem.GroupKey) = loMsg
                End If

                ' Create Revision Request for the Order
                Dim lbCreated As Boolean
                If loItem.User IsNot Nothing Then
                    lbCreated = loItem.Order.CreateRevise(loItem.Volume, loItem.LimitPrice, loItem.StopPrice, loItem.TrailPrice, loItem.ActivationData, loItem.MaxShow, loItem.User)
                Else
                    lbCreated = loItem.Order.CreateRevise(loItem.Volume, loItem.LimitPrice, loItem.StopPrice, loItem.TrailPrice, loItem.ActivationData, loItem.MaxShow, loItem.Username)
                End If
                ' Only orders whose revision was created are added to the message and
                ' reported. A refused revision is skipped without an error.
                If lbCreated Then
                    loItem.Order.AddRevisionOrder(loMsg)

                    ' Add to the account's list
                    Dim loList As List(Of Order) = Nothing
                    loAccountMap.TryGetValue(loItem.Order.Account, loList)
                    If loList Is Nothing Then
                        loList = New List(Of Order)()
                        loAccountMap(loItem.Order.Account) = loList
                    End If
                    loList.Add(loItem.Order)
                End If

                ' Flush a Revision message if maximum reached
                If loMsg.Count >= 16 Then
                    ' As with pulls, a message is sent as soon as it reaches 16 orders.
                    ' Removing it from the map makes the next item with this key start a new
                    ' message.
                    Host.SendMessage(loMsg, False)
                    loGroupMap.Remove(loItem.GroupKey)
                End If

            Next

            ' Send off remaining partial messages
            For Each loMsg As Messages.MsgOrderRevision2 In loGroupMap.Values
                If loMsg.Count > 0 Then Host.SendMessage(loMsg, False)
            Next

            ' Raise account updates
            For Each loPair As KeyValuePair(Of Account, List(Of Order)) In loAccountMap
                ' Updates are raised once per account, only after every revision message has
                ' been sent.
                loPair.Key.RaiseOrderUpdate(loPair.Value, False)
            Next

        Finally
            ' This is in Finally so the lock is released even when CreateRevise or SendMessage
            ' throws. In that case no account updates are raised.
            Host.ExitLock(NameOf(OrderRevisionBatch) & "::" & NameOf(Send))
        End Try

    End Sub

    Private Class OrderRevisionItem
        Public ReadOnly Order As Order
        Public ReadOnly User As User
        Public ReadOnly Username As String
        Public ReadOnly ManualOrderIndicator As Boolean
        Public ReadOnly Volume As Integer
        Public ReadOnly LimitPrice As Nullable(Of Decimal)
        Public ReadOnly StopPrice As Nullable(Of Decimal)
        Public ReadOnly TrailPrice As Nullable(Of Decimal)
        Public ReadOnly MaxShow As Integer
        Public ReadOnly ActivationData As ActivationData

        Public Sub New(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal), poStopPrice As Nullable(Of Decimal), poTrailPrice As Nullable(Of Decimal), poActivationData As ActivationData, piMaxShow As Integer, poUser As User, pbManualOrderIndicator As Boolean)
            Order = poOrder
            Volume = piVolume
            LimitPrice = poLimitPrice
            StopPrice = poStopPrice
            TrailPrice = poTrailPrice
            ActivationData = poActivationData
            MaxShow = piMaxShow
            User = poUser
            Username = poUser.Username
            ManualOrderIndicator = pbManualOrderIndicator
        End Sub

        Public Sub New(poOrder As Order, piVolume As Integer, poLimitPrice As Nullable(Of Decimal), poStopPrice As Nullable(Of Decimal), poTrailPrice As Nullable(Of Decimal), poActivationData As ActivationData, piMaxShow As Integer, psUsername As String, pbManualOrderIndicator As Boolean)
            Order = poOrder
            Volume = piVolume
            LimitPrice = poLimitPrice
            StopPrice = poStopPrice
            TrailPrice = poTrailPrice
            ActivationData = poActivationData
            MaxShow = piMaxShow
            User = Nothing
            Username = psUsername
            ManualOrderIndicator = pbManualOrderIndicator
        End Sub

        Public Function GroupKey() As String
            ' The name is upper-cased only for grouping. When a User is present, its UserID
            ' replaces the name, so case folding matters only for items added by name.
            Dim lsUsername = If(Username, String.Empty).ToUpperInvariant()
            Dim lsGroupUsername = If(User Is Nothing, lsUsername, User.UserID.ToString())
            Return $"{lsGroupUsername}_{ManualOrderIndicator}_{Order.Account.AccountID}_{Order.Market.MarketID}_{Order.ExecutingLoginID}"
        End Function

    End Class

End Class

''' <summary>
''' One order of an account in a market: either submitted by this client (CreateSubmit) or made
''' known by the platform's full update. The platform's updates change it; requests to revise or
''' pull it are recorded here until the platform answers.
''' </summary>
Public Class Order

#Region "Fields"
    Private ReadOnly moAccount As Account
    Private ReadOnly moMarket As Market
    Private msUniqueID As String
    Private mdSubmitTime As Date
    Private mdTime As Date
    Private mdTradeDate As Date
    Private menBuySell As BuySell
    Private menPriceType As PriceType
    Private menTimeType As TimeType
    Private menStatus As OrderStatus
    Private msStatusDetail As String
    Private miCurrentVolume As Integer
    Private miWorkingVolume As Integer
    Private miTotalFillVolume As Integer
    Private miMaxVolume As Integer
    Private mdecCurrentLimitPrice As Decimal?
    Private mdecCurrentStopPrice As Decimal?
    Private mdecTrailPrice As Decimal?
    Private miCurrentMaxShow As Integer
    Private menActivationType As ActivationType
    Private moActivationData As ActivationData
    Private msTag As String
    Private msExecutingLoginID As String
    Private msUserID As String
    Private msUsername As String
    Private ReadOnly moTrades As New TradeList
    Private ReadOnly moTradeLegs As New TradeLegList
    Private ReadOnly moHistory As New List(Of OrderHistory)
    Private mdecClientLatency As Decimal
    Private mdecServerLatency As Decimal

    ' A submission, revision or pull this client sent and the platform has not answered yet.
    Private mbRequestPending As Boolean
    ' Set by CreateSubmit, cleared by the platform's first answer, which adds the performance entry.
    Private mbAwaitingFirstAnswer As Boolean
    Private moRevision As Messages.MsgOrderRevision2.Order
    Private msPullUsername As String
#End Region

#Region "Constructors"
    ''' <summary> An order that the platform reports and this account did not know. </summary>
    Friend Sub New(poAccount As Account, poMarket As Market, poMessage As Messages.MsgOrderUpdateD)
        moAccount = poAccount
        moMarket = poMarket
        msUniqueID = poMessage.UniqueID
        mdSubmitTime = poMessage.SubmitTime
        ' Fills already in the first update are history: no trade events are raised for them.
        ApplyUpdate(poMessage, New List(Of Trade), New List(Of TradeLeg))
    End Sub

    ''' <summary> A new order of this client; CreateSubmit fills it. </summary>
    Friend Sub New(poAccount As Account, poMarket As Market)
        moAccount = poAccount
        moMarket = poMarket
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property UniqueID As String
        Get
            Return msUniqueID
        End Get
    End Property

    Public ReadOnly Property Account As Account
        Get
            Return moAccount
        End Get
    End Property

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property SubmitTime As Date
        Get
            Return mdSubmitTime
        End Get
    End Property

    ''' <summary> The time of the last change: the submission, or the platform's latest update. </summary>
    Public ReadOnly Property Time As Date
        Get
            Return mdTime
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return mdTradeDate
        End Get
    End Property

    ''' <summary> True from submission until the order is finished or rejected. </summary>
    Public ReadOnly Property IsWorking As Boolean
        Get
            Select Case menStatus
                Case OrderStatus.Sent, OrderStatus.AwaitingExchangeResponse, OrderStatus.Working
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property Status As OrderStatus
        Get
            Return menStatus
        End Get
    End Property

    ''' <summary> The platform's text for the status, such as the reason of a rejection. </summary>
    Public ReadOnly Property StatusDetail As String
        Get
            Return msStatusDetail
        End Get
    End Property

    Public ReadOnly Property BuySell As BuySell
        Get
            Return menBuySell
        End Get
    End Property

    Public ReadOnly Property PriceType As PriceType
        Get
            Return menPriceType
        End Get
    End Property

    Public ReadOnly Property TimeType As TimeType
        Get
            Return menTimeType
        End Get
    End Property

    Public ReadOnly Property CurrentVolume As Integer
        Get
            Return miCurrentVolume
        End Get
    End Property

    Public ReadOnly Property WorkingVolume As Integer
        Get
            Return miWorkingVolume
        End Get
    End Property

    Public ReadOnly Property TotalFillVolume As Integer
        Get
            Return miTotalFillVolume
        End Get
    End Property

    Public ReadOnly Property CurrentLimitPrice As Decimal?
        Get
            Return mdecCurrentLimitPrice
        End Get
    End Property

    Public ReadOnly Property CurrentStopPrice As Decimal?
        Get
            Return mdecCurrentStopPrice
        End Get
    End Property

    Public ReadOnly Property TrailPrice As Decimal?
        Get
            Return mdecTrailPrice
        End Get
    End Property

    Public ReadOnly Property CurrentMaxShow As Integer
        Get
            Return miCurrentMaxShow
        End Get
    End Property

    Public ReadOnly Property ActivationType As ActivationType
        Get
            Return menActivationType
        End Get
    End Property

    Public ReadOnly Property ActivationData As ActivationData
        Get
            Return moActivationData
        End Get
    End Property

    Public ReadOnly Property Tag As String
        Get
            Return msTag
        End Get
    End Property

    Public ReadOnly Property ExecutingLoginID As String
        Get
            Return msExecutingLoginID
        End Get
    End Property

    ''' <summary> The order's fills, oldest first; a fill's Index is its place in this list. </summary>
    Public ReadOnly Property Trades As TradeList
        Get
            Return moTrades
        End Get
    End Property

    ''' <summary> The leg fills of a strategy order, oldest first, indexed like Trades. </summary>
    Public ReadOnly Property TradeLegs As TradeLegList
        Get
            Return moTradeLegs
        End Get
    End Property

    ''' <summary> A copy of the order's history entries, oldest first. </summary>
    Public ReadOnly Property History As List(Of OrderHistory)
        Get
            Return New List(Of OrderHistory)(moHistory)
        End Get
    End Property

    ''' <summary> Milliseconds from this client's submission to the platform's first answer (0 until then). </summary>
    Public ReadOnly Property ClientLatency As Decimal
        Get
            Return mdecClientLatency
        End Get
    End Property

    ''' <summary> Milliseconds the platform and the exchange took, as the platform reports it. </summary>
    Public ReadOnly Property ServerLatency As Decimal
        Get
            Return mdecServerLatency
        End Get
    End Property
#End Region

#Region "Requests"
    Friend Sub CreateSubmit(poMarket As Market, poAccount As Account, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, poUser As User, piMaxVolume As Integer, pbPrimaryUser As Boolean)
        CreateSubmit(poMarket, poAccount, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow, poUser.Username, piMaxVolume, pbPrimaryUser)
        msUserID = poUser.UserID
    End Sub

    ''' <summary>
    ''' Takes the submission's values. Market and Account are those of the constructor; the primary
    ''' user flag travels in the message header.
    ''' </summary>
    Friend Sub CreateSubmit(poMarket As Market, poAccount As Account, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, psUsername As String, piMaxVolume As Integer, pbPrimaryUser As Boolean)
        msUniqueID = Guid.NewGuid().ToString().ToUpper()
        mdSubmitTime = HighResolutionDateTime.Now
        mdTime = mdSubmitTime
        menBuySell = penBuySell
        menPriceType = penPriceType
        menTimeType = penTimeType
        miCurrentVolume = piVolume
        miWorkingVolume = piVolume
        mdecCurrentLimitPrice = poLimitPrice
        mdecCurrentStopPrice = poStopPrice
        msTag = psTag
        mdecTrailPrice = poTrailPrice
        menActivationType = penActivationType
        moActivationData = poActivationData
        miCurrentMaxShow = piMaxShow
        msUsername = psUsername
        miMaxVolume = piMaxVolume
        menStatus = OrderStatus.Sent
        mbRequestPending = True
        mbAwaitingFirstAnswer = True
    End Sub

    ''' <summary> Adds this order to the message; ActivationType.Unknown keeps the order's own activation type. </summary>
    Friend Sub AddSubmissionOrder(poMessage As Messages.MsgOrderSubmission2, penActivationType As ActivationType)
        poMessage.Orders.Add(New Messages.MsgOrderSubmission2.Order With {
            .UniqueID = msUniqueID, .UserID = msUserID, .Username = msUsername,
            .BuySell = menBuySell, .PriceType = menPriceType, .TimeType = menTimeType, .Volume = miCurrentVolume,
            .LimitPrice = mdecCurrentLimitPrice, .StopPrice = mdecCurrentStopPrice, .TrailPrice = mdecTrailPrice,
            .MaxShow = miCurrentMaxShow, .MaxVolume = miMaxVolume,
            .ActivationType = If(penActivationType = ActivationType.Unknown, menActivationType, penActivationType),
            .ActivationDetails = API.ActivationData.ToInvariant(moActivationData), .Tag = msTag})
    End Sub

    Friend Function CreatePull(poUser As User) As Boolean
        Return CreatePull(poUser.Username)
    End Function

    ''' <summary> False, and nothing recorded, when the order is not working or a request is still pending. </summary>
    Friend Function CreatePull(psUsername As String) As Boolean
        If Not IsWorking OrElse mbRequestPending Then Return False
        msPullUsername = psUsername
        mbRequestPending = True
        Return True
    End Function

    Friend Sub AddPullOrder(poMessage As Messages.MsgOrderPull2)
        poMessage.Orders.Add(New Messages.MsgOrderPull2.Order With {.UniqueID = msUniqueID, .Username = msPullUsername})
    End Sub

    Friend Function CreateRevise(piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, poActivationData As ActivationData, piMaxShow As Integer, poUser As User) As Boolean
        Return CreateRevise(piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser.Username)
    End Function

    ''' <summary>
    ''' False, and nothing recorded, when the order is not working or a request is still pending. The
    ''' order keeps its current values until the platform answers.
    ''' </summary>
    Friend Function CreateRevise(piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, poActivationData As ActivationData, piMaxShow As Integer, psUsername As String) As Boolean
        If Not IsWorking OrElse mbRequestPending Then Return False
        moRevision = New Messages.MsgOrderRevision2.Order With {
            .UniqueID = msUniqueID, .Username = psUsername, .Volume = piVolume,
            .LimitPrice = poLimitPrice, .StopPrice = poStopPrice, .TrailPrice = poTrailPrice,
            .MaxShow = piMaxShow, .ActivationDetails = API.ActivationData.ToInvariant(poActivationData)}
        mbRequestPending = True
        Return True
    End Function

    Friend Sub AddRevisionOrder(poMessage As Messages.MsgOrderRevision2)
        poMessage.Orders.Add(moRevision)
    End Sub
#End Region

#Region "Platform updates"
    ''' <summary> The full state of the order; new fills and leg fills raise OrderTrade and OrderTradeLeg. </summary>
    Friend Sub ProcessOrderUpdate(poUpdate As Messages.MsgOrderUpdateBaseD, poPerformance As Messages.MsgOrderPerformance3)
        Answered(poPerformance)
        mbRequestPending = False
        Dim loTrades As New List(Of Trade)
        Dim loTradeLegs As New List(Of TradeLeg)
        ApplyUpdate(DirectCast(poUpdate, Messages.MsgOrderUpdateD), loTrades, loTradeLegs)
        moAccount.RaiseOrderTrade(Me, loTrades, False)
        moAccount.RaiseOrderTradeLeg(Me, loTradeLegs, False)
    End Sub

    Friend Sub ProcessOrderFailed(poUpdate As Messages.MsgOrderUpdateBaseD, poPerformance As Messages.MsgOrderPerformance3)
        Answered(poPerformance)
        mbRequestPending = False
        Dim loFailed As Messages.MsgOrderUpdateFailedD = DirectCast(poUpdate, Messages.MsgOrderUpdateFailedD)
        mdTime = loFailed.Time
        menStatus = CType(loFailed.Status, OrderStatus)
        msStatusDetail = loFailed.StatusDetail
        Trace.WriteLine(String.Format("Order::ProcessOrderFailed [{0}] {1}", msUniqueID, msStatusDetail), "T4API")
    End Sub

    Friend Sub ProcessOrderStatus(poUpdate As Messages.MsgOrderUpdateBaseD, poPerformance As Messages.MsgOrderPerformance3)
        Answered(poPerformance)
        mbRequestPending = False
        Dim loStatus As Messages.MsgOrderUpdateStatusD = DirectCast(poUpdate, Messages.MsgOrderUpdateStatusD)
        mdTime = loStatus.Time
        menStatus = CType(loStatus.Status, OrderStatus)
        msStatusDetail = loStatus.StatusDetail
        miCurrentVolume = loStatus.CurrentVolume
        miWorkingVolume = loStatus.WorkingVolume
        mdecCurrentLimitPrice = loStatus.CurrentLimitPrice
        mdecCurrentStopPrice = loStatus.CurrentStopPrice
        mdecTrailPrice = loStatus.TrailPrice
        miCurrentMaxShow = loStatus.CurrentMaxShow
    End Sub

    ''' <summary> A fill does not answer a pending revision or pull. </summary>
    Friend Sub ProcessOrderTrade(poUpdate As Messages.MsgOrderUpdateBaseD, poPerformance As Messages.MsgOrderPerformance3)
        Answered(poPerformance)
        Dim loFill As Messages.MsgOrderUpdateTradeD = DirectCast(poUpdate, Messages.MsgOrderUpdateTradeD)
        mdTime = loFill.Time
        menStatus = CType(loFill.Status, OrderStatus)
        miWorkingVolume = loFill.WorkingVolume
        miTotalFillVolume = loFill.TotalFillVolume
        Dim loTrade As New Trade(Me, moTrades.Count, moMarket, loFill.Trade)
        moTrades.Add(loTrade)
        moAccount.RaiseOrderTrade(Me, loTrade, False)
    End Sub

    Friend Sub ProcessOrderTradeLeg(poUpdate As Messages.MsgOrderUpdateBaseD, poPerformance As Messages.MsgOrderPerformance3)
        Answered(poPerformance)
        Dim loFill As Messages.MsgOrderUpdateTradeLegD = DirectCast(poUpdate, Messages.MsgOrderUpdateTradeLegD)
        mdTime = loFill.Time
        Dim loTradeLeg As TradeLeg = NewTradeLeg(loFill.TradeLeg)
        moTradeLegs.Add(loTradeLeg)
        moAccount.RaiseOrderTradeLeg(Me, loTradeLeg, False)
    End Sub

    ''' <summary> True only when the platform's values differ from the order's. </summary>
    Friend Function ProcessOrderPerformance(poMessage As Messages.MsgOrderPerformance3, poOrder As Messages.MsgOrderPerformance3.Order) As Boolean
        If poOrder.ServerLatency = mdecServerLatency Then Return False
        mdecServerLatency = poOrder.ServerLatency
        Return True
    End Function

    ''' <summary> The platform's first answer to an order this client submitted adds its latency to the performance message. </summary>
    Private Sub Answered(poPerformance As Messages.MsgOrderPerformance3)
        If Not mbAwaitingFirstAnswer Then Return
        mbAwaitingFirstAnswer = False
        mdecClientLatency = CDec((HighResolutionDateTime.Now - mdSubmitTime).TotalMilliseconds)
        poPerformance.Orders.Add(New Messages.MsgOrderPerformance3.Order With {.UniqueID = msUniqueID, .ClientLatency = mdecClientLatency})
    End Sub

    ''' <summary>
    ''' Copies the full state. The message lists every fill, leg fill and history entry so far, so
    ''' those past the ones the order holds are new; they are added to poTrades and poTradeLegs.
    ''' </summary>
    Private Sub ApplyUpdate(poUpdate As Messages.MsgOrderUpdateD, poTrades As List(Of Trade), poTradeLegs As List(Of TradeLeg))
        mdTime = poUpdate.Time
        mdTradeDate = poUpdate.TradeDate
        menBuySell = CType(poUpdate.BuySell, BuySell)
        menPriceType = CType(poUpdate.PriceType, PriceType)
        menTimeType = CType(poUpdate.TimeType, TimeType)
        menStatus = CType(poUpdate.Status, OrderStatus)
        msStatusDetail = poUpdate.StatusDetail
        miCurrentVolume = poUpdate.CurrentVolume
        miWorkingVolume = poUpdate.WorkingVolume
        miTotalFillVolume = poUpdate.TotalFillVolume
        mdecCurrentLimitPrice = poUpdate.CurrentLimitPrice
        mdecCurrentStopPrice = poUpdate.CurrentStopPrice
        mdecTrailPrice = poUpdate.TrailPrice
        miCurrentMaxShow = poUpdate.CurrentMaxShow
        menActivationType = poUpdate.ActivationType
        moActivationData = API.ActivationData.FromInvariant(poUpdate.ActivationDetails)
        msTag = poUpdate.Tag
        msExecutingLoginID = poUpdate.ExecutingLoginID

        For liIndex As Integer = moHistory.Count To poUpdate.History.Count - 1
            moHistory.Add(New OrderHistory(poUpdate.History(liIndex)))
        Next
        For liIndex As Integer = moTrades.Count To poUpdate.Trades.Count - 1
            Dim loTrade As New Trade(Me, liIndex, moMarket, poUpdate.Trades(liIndex))
            moTrades.Add(loTrade)
            poTrades.Add(loTrade)
        Next
        For liIndex As Integer = moTradeLegs.Count To poUpdate.TradeLegs.Count - 1
            Dim loTradeLeg As TradeLeg = NewTradeLeg(poUpdate.TradeLegs(liIndex))
            moTradeLegs.Add(loTradeLeg)
            poTradeLegs.Add(loTradeLeg)
        Next
    End Sub

    ''' <summary> The leg is looked up by the fill's LegIndex in the market's legs (Nothing when absent). </summary>
    Private Function NewTradeLeg(poTradeLeg As Messages.MsgOrderUpdateD.TradeLeg) As TradeLeg
        Dim loLeg As Market.LegItem = moMarket.Legs.Find(Function(poItem) poItem.LegIndex = poTradeLeg.LegIndex)
        Return New TradeLeg(Me, moTradeLegs.Count, loLeg, poTradeLeg)
    End Function
#End Region

End Class
