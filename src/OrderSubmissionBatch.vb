' Collects order requests and submits them together as one batch through the Host. Each Add
' overload checks its inputs and stores an OrderSubmissionItem in a list. Send then walks that
' list in insertion order while holding the Host lock. For each item it creates an Order and
' groups the orders into submission messages by GroupKey before sending them. When OrderLink is
' not None, Add only accepts items whose GroupKey matches the first stored item, so the whole
' batch goes out in one message and the first added order is treated as the primary one. After
' sending, each account is told about all of its new orders at once, unless the batch is a margin
' inquiry.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.ComponentModel
Imports M = T4.Messages
Imports System.Diagnostics
Imports System.Threading
Imports T4.Common
Imports System.Runtime.CompilerServices
Public Class OrderSubmissionBatch
    '| Fields
    ' The parent Host
    Private ReadOnly Host As Host
    ' OrderLink Discriminator
    Public ReadOnly OrderLink As OrderLink
    ''' <summary>
    ''' Set only in the constructor. When True, Send marks every message as a margin inquiry and
    ''' keeps the orders out of the accounts' Orders collections and order update notifications.
    ''' </summary>
    Public ReadOnly MarginInquiry As Boolean = False
    Public ReadOnly MarginInquiryRequestID As String
    ' an array containing all the orders to be submitted as one batch
    Private moList As New List(Of OrderSubmissionItem)()

    ' Private Class that stores Order submission items
    Private Class OrderSubmissionItem
        ''' <summary>
        ''' Every field is read-only and set once by a constructor, so an item holds the arguments
        ''' of one Add call unchanged until Send reads it.
        ''' </summary>
        Public ReadOnly Account As Account
        Public ReadOnly Market As Market
        Public ReadOnly User As User
        ''' <summary>
        ''' Always filled. The User constructor copies User.Username, while the username constructor
        ''' leaves User as Nothing, and Send uses that difference to pick the CreateSubmit overload.
        ''' </summary>
        Public ReadOnly Username As String
        Public ReadOnly ManualOrderIndicator As Boolean
        Public ReadOnly BuySell As BuySell
        Public ReadOnly PriceType As PriceType
        Public ReadOnly TimeType As TimeType
        Public ReadOnly Volume As Integer
        Public ReadOnly LimitPrice As Decimal?
        Public ReadOnly StopPrice As Decimal?
        Public ReadOnly TrailPrice As Decimal?
        Public ReadOnly MaxShow As Integer
        Public ReadOnly ActivationType As ActivationType
        Public ReadOnly ActivationData As ActivationData
        Public ReadOnly MaxVolume As Integer
        Public ReadOnly Tag As String
        Public ReadOnly PrimaryUser As Boolean

        ''' <summary>
        ''' Builds an item for a known User object. poUser must not be Nothing because its Username
        ''' is read here, and the calling Add overload checks this beforehand.
        ''' </summary>
        Public Sub New(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                       poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, poUser As User, pbManualOrderIndicator As Boolean, piMaxVolume As Integer, psTag As String, pbPrimaryUser As Boolean)
            Account = poAccount
            Market = poMarket
            BuySell = penBuySell
            PriceType = penPriceType
            TimeType = penTimeType
            Volume = piVolume
            LimitPrice = poLimitPrice
            StopPrice = poStopPrice
            TrailPrice = poTrailPrice
            ActivationType = penActivationType
            ActivationData = poActivationData
            MaxShow = piMaxShow
            User = poUser
            Username = poUser.Username
            ManualOrderIndicator = pbManualOrderIndicator
            MaxVolume = piMaxVolume
            Tag = psTag
            PrimaryUser = pbPrimaryUser
        End Sub

        ''' <summary>
        ''' Builds an item identified only by a username. User stays Nothing, and both GroupKey and
        ''' Send use that to tell the two kinds of item apart.
        ''' </summary>
        Public Sub New(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                       poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, psUsername As String, pbManualOrderIndicator As Boolean, piMaxVolume As Integer, psTag As String, pbPrimaryUser As Boolean)
            Account = poAccount
            Market = poMarket
            BuySell = penBuySell
            PriceType = penPriceType
            TimeType = penTimeType
            Volume = piVolume
            LimitPrice = poLimitPrice
            StopPrice = poStopPrice
            TrailPrice = poTrailPrice
            ActivationType = penActivationType
            ActivationData = poActivationData
            MaxShow = piMaxShow
            User = Nothing
            Username = psUsername
            ManualOrderIndicator = pbManualOrderIndicator
            MaxVolume = piMaxVolume
            Tag = psTag
            PrimaryUser = pbPrimaryUser
        End Sub

        ''' <summary>
        ''' Returns the key that decides which orders share one submission message: the user part,
        ''' the manual flag, the account ID and the market ID, joined by underscores. A User with
        ''' UserID 42, ManualOrderIndicator True, account ID A1 and market ID M1 gives
        ''' 42_True_A1_M1. A username of bob gives BOB_True_A1_M1 instead, so usernames match
        ''' regardless of case.
        ''' </summary>
        Public Function GroupKey() As String
            Dim Key As String
            If Me.User IsNot Nothing Then
                Key = Me.User.UserID.ToString()
            ElseIf Not String.IsNullOrEmpty(Me.Username) Then
                Key = Me.Username.ToUpperInvariant()
            Else
                ' With neither a User nor a username the user part is empty, giving a key such as
                ' _False_A1_M1.
                Key = String.Empty
            End If

            Return $"{Key}_{Me.ManualOrderIndicator}_{Me.Account.AccountID}_{Me.Market.MarketID}"
        End Function
    End Class

    ''' <summary>
    ''' Creates an empty batch. The link type and the margin-inquiry flag are fixed for the batch's
    ''' lifetime.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, penOrderLink As OrderLink, Optional pbMarginInquiry As Boolean = False)
        Me.Host = poHost
        Me.OrderLink = penOrderLink
        Me.MarginInquiry = pbMarginInquiry
        ' One GUID is drawn per batch and shared by every message Send builds, so all parts of a
        ' margin inquiry carry the same request ID.
        Me.MarginInquiryRequestID = If(pbMarginInquiry, Guid.NewGuid().ToString().ToUpper(), "")
    End Sub

    '| Methods
    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?)
        ' Forwards to the full User overload with Host.MasterUser, manual indicator True and
        ' primary user True. Passing Nothing gives TimeType, ActivationType and the integer fields
        ' their default values, so MaxShow and MaxVolume become 0.
        Add(poAccount, poMarket, penBuySell, penPriceType, Nothing, piVolume, poLimitPrice, Nothing, "", Nothing, Nothing, Nothing, Nothing, Nothing, Host.MasterUser, True, True)
    End Sub

    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String)
        ' Same as the shortest overload, with a stop price and a tag added.
        Add(poAccount, poMarket, penBuySell, penPriceType, Nothing, piVolume, poLimitPrice, poStopPrice, psTag, Nothing, Nothing, Nothing, Nothing, Nothing, Host.MasterUser, True, True)
    End Sub

    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData)
        ' Adds time type, trail price and activation settings. MaxShow and MaxVolume still default
        ' to 0, and the order is placed for Host.MasterUser.
        Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, Nothing, Nothing, Host.MasterUser, True, True)
    End Sub

    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, piMaxVolume As Integer)
        ' Only the user, manual flag and primary flag are filled in here, giving a manual primary
        ' order for Host.MasterUser.
        Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume, Host.MasterUser, True, True)
    End Sub

    ''' <summary>
    ''' Full User overload without a primary-user argument. Unlike the shorter overloads it builds
    ''' the item itself, and it always sets PrimaryUser to True. All checks run before anything is
    ''' stored, so a rejected call leaves the list unchanged.
    ''' </summary>
    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, piMaxVolume As Integer, poUser As User, pbManualOrderIndicator As Boolean)
        If poAccount Is Nothing Then Throw New ArgumentNullException("poAccount")
        If Not poAccount.Subscribed OrElse Not poAccount.Complete Then Throw New ArgumentException("Order submission is only allowed if the Account is subscribed and complete", "poAccount")
        If poMarket Is Nothing Then Throw New ArgumentNullException("poMarket")
        If poUser Is Nothing Then Throw New ArgumentNullException("poUser")
        ' The item is built before the link check because the check compares its GroupKey with the
        ' first stored item's, not the previous one's. A mismatch throws, and items added earlier
        ' stay in the list.
        Dim Item As New OrderSubmissionItem(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, poTrailPrice, penActivationType, poActivationData, piMaxShow, poUser, pbManualOrderIndicator, piMaxVolume, psTag, True)
        ' All orders must have the same Account
        If Me.OrderLink <> OrderLink.None AndAlso moList.Count > 0 AndAlso Not moList(0).GroupKey() = Item.GroupKey Then
            Throw New ArgumentException("With OrderLink != None all orders must have the same Account, Market, User and ManualOrderIndicator")
        End If
        moList.Add(Item)
    End Sub

    ''' <summary>
    ''' Fullest User overload, and the one the four shortest overloads end in. The Account must be
    ''' subscribed and complete, and Market and User must not be Nothing.
    ''' </summary>
    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, piMaxVolume As Integer, poUser As User, pbManualOrderIndicator As Boolean, pbPrimaryUser As Boolean)
        If poAccount Is Nothing Then Throw New ArgumentNullException("poAccount")
        If Not poAccount.Subscribed OrElse Not poAccount.Complete Then Throw New ArgumentException("Order submission is only allowed if the Account is subscribed and complete", "poAccount")
        If poMarket Is Nothing Then Throw New ArgumentNullException("poMarket")
        If poUser Is Nothing Then Throw New ArgumentNullException("poUser")
        ' In a linked batch every item must share the first item's GroupKey, which is what keeps
        ' the whole batch in a single message in Send.
        Dim Item As New OrderSubmissionItem(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, poTrailPrice, penActivationType, poActivationData, piMaxShow, poUser, pbManualOrderIndicator, piMaxVolume, psTag, pbPrimaryUser)
        ' All orders must have the same Account
        If Me.OrderLink <> OrderLink.None AndAlso moList.Count > 0 AndAlso Not moList(0).GroupKey() = Item.GroupKey Then
            Throw New ArgumentException("With OrderLink != None all orders must have the same Account, Market, User and ManualOrderIndicator")
        End If
        moList.Add(Item)
    End Sub

    ''' <summary>
    ''' Username counterpart of the shortest overload. It forwards to the full username overload
    ''' with the manual and primary flags set to True.
    ''' </summary>
    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?, psUsername As String)
        Add(poAccount, poMarket, penBuySell, penPriceType, Nothing, piVolume, poLimitPrice, Nothing, "", Nothing, Nothing, Nothing, Nothing, Nothing, psUsername, True, True)
    End Sub

    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, psUsername As String)
        ' Username form with a stop price and a tag added.
        Add(poAccount, poMarket, penBuySell, penPriceType, Nothing, piVolume, poLimitPrice, poStopPrice, psTag, Nothing, Nothing, Nothing, Nothing, Nothing, psUsername, True, True)
    End Sub

    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, piMaxVolume As Integer, psUsername As String, pbManualOrderIndicator As Boolean)
        ' Passes PrimaryUser True, just as the User overload without a primary flag does.
        Add(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, psTag, poTrailPrice, penActivationType, poActivationData, piMaxShow, piMaxVolume, psUsername, pbManualOrderIndicator, True)
    End Sub

    ''' <summary>
    ''' Fullest username overload. A username that is empty or only white space is rejected with
    ''' ArgumentNullException even when it is not Nothing.
    ''' </summary>
    Public Sub Add(poAccount As Account, poMarket As Market, penBuySell As BuySell, penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?, penActivationType As ActivationType, poActivationData As ActivationData, piMaxShow As Integer, piMaxVolume As Integer, psUsername As String, pbManualOrderIndicator As Boolean, pbPrimaryUser As Boolean)
        If poAccount Is Nothing Then Throw New ArgumentNullException("poAccount")
        If Not poAccount.Subscribed OrElse Not poAccount.Complete Then Throw New ArgumentException("Order submission is only allowed if the Account is subscribed and complete", "poAccount")
        If poMarket Is Nothing Then Throw New ArgumentNullException("poMarket")
        If String.IsNullOrWhiteSpace(psUsername) Then Throw New ArgumentNullException("psUsername")
        Dim Item As New OrderSubmissionItem(poAccount, poMarket, penBuySell, penPriceType, penTimeType, piVolume, poLimitPrice, poStopPrice, poTrailPrice, penActivationType, poActivationData, piMaxShow, psUsername, pbManualOrderIndicator, piMaxVolume, psTag, pbPrimaryUser)
        ' All orders must have the same Account
        If Me.OrderLink <> OrderLink.None AndAlso moList.Count > 0 AndAlso Not moList(0).GroupKey() = Item.GroupKey Then
            Throw New ArgumentException("With OrderLink != None all orders must have the same Account, Market, Username and ManualOrderIndicator")
        End If
        moList.Add(Item)
    End Sub

    ''' <summary>
    ''' Number of items added so far. Send does not empty the list, so sending leaves the count
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Sends with no callback and no tag.
    ''' </summary>
    Public Function Send() As List(Of Order)
        Return Send(Nothing, Nothing)
    End Function

    Public Function Send(ByVal poCallback As OnOrderSend) As List(Of Order)
        Return Send(poCallback, Nothing)
    End Function

    ''' <summary>
    ''' Builds, sends and registers every order of the batch, and returns them in the order they
    ''' were added. An empty batch sends no message but still invokes the callback with an empty
    ''' list.
    ''' </summary>
    Public Function Send(ByVal poCallback As OnOrderSend, poTag As Object) As List(Of Order)
        Dim alOrders As New List(Of Order)
        ' The entire Send process is locked
        Host.EnterLock("OrderSubmissionBatch::Send")
        Try
            ' Order arrays are stored for each account so that each account receives notification after all the orders of the batch has been created.
            Dim dicOrderArrays As New Dictionary(Of Account, List(Of Order))()
            ' Counts items over the whole batch, not per message. In a linked batch only the first
            ' item added is therefore handled as the primary order.
            Dim i As Integer = 0
            ' Open messages keyed by GroupKey. Each one collects orders until it is sent.
            Dim dicMessages As New Dictionary(Of String, M.MsgOrderSubmission2)
            ' Loop through all the order items
            For Each Item In moList
                Dim oMessage As M.MsgOrderSubmission2 = Nothing
                ' A missing key leaves oMessage as Nothing, which starts a new message for that
                ' group.
                dicMessages.TryGetValue(Item.GroupKey, oMessage)
                If oMessage Is Nothing Then
                    oMessage = New M.MsgOrderSubmission2
                    oMessage.AccountID = Item.Account.AccountID
                    oMessage.MarketID = Item.Market.MarketID
                    oMessage.ExchangeID = Item.Market.ExchangeID
                    oMessage.Time = HighResolutionDateTime.Now
                    ' The message header comes from the first item of the group. PrimaryUser is
                    ' not part of GroupKey, so a later item with a different PrimaryUser flag
                    ' still joins this message and the header keeps the first item's value.
                    oMessage.AppType = If(Item.ManualOrderIndicator, ApplicationType.T4, ApplicationType.Automated)
                    oMessage.OrderLink = Me.OrderLink
                    oMessage.OrdersLinked = Guid.NewGuid().ToString()
                    oMessage.HasDecimalPrices = True
                    oMessage.PrimaryUser = If(Item.PrimaryUser, PrimaryUserType.Yes, PrimaryUserType.No)
                    oMessage.MarginInquiry = Me.MarginInquiry
                    oMessage.MarginInquiryRequestID = Me.MarginInquiryRequestID
                    dicMessages(Item.GroupKey) = oMessage
                End If
                Dim oOrder As New Order(Item.Account, Item.Market)
                ' Item.User decides the CreateSubmit overload: the User form when the item was
                ' added with a User, and the username form otherwise.
                If Item.User IsNot Nothing Then
                    oOrder.CreateSubmit(Item.Market, Item.Account, Item.BuySell, Item.PriceType, Item.TimeType, Item.Volume, Item.LimitPrice, Item.StopPrice, Item.Tag, Item.TrailPrice, Item.ActivationType, Item.ActivationData, Item.MaxShow, Item.User, Item.MaxVolume, Item.PrimaryUser)
                Else
                    oOrder.CreateSubmit(Item.Market, Item.Account, Item.BuySell, Item.PriceType, Item.TimeType, Item.Volume, Item.LimitPrice, Item.StopPrice, Item.Tag, Item.TrailPrice, Item.ActivationType, Item.ActivationData, Item.MaxShow, Item.Username, Item.MaxVolume, Item.PrimaryUser)
                End If
                ' For the linked types, every order after the first is passed Contingent. The
                ' first order is passed Immediate when its own ActivationType is Contingent or
                ' Recovery, and Unknown otherwise. With three OneCancelsOthers orders, the first
                ' goes as Immediate or Unknown and the next two as Contingent.
                Select Case Me.OrderLink
                    Case OrderLink.OneCancelsOther, OrderLink.OneTriggersOther,
                         OrderLink.OneTriggerOtherCancelsOther, OrderLink.OneTriggersOthers,
                         OrderLink.OneCancelsOthers
                        If i > 0 Then
                            oOrder.AddSubmissionOrder(oMessage, ActivationType.Contingent)
                        Else
                            If oOrder.ActivationType = ActivationType.Contingent OrElse oOrder.ActivationType = ActivationType.Recovery Then
                                oOrder.AddSubmissionOrder(oMessage, ActivationType.Immediate)
                            Else
                                oOrder.AddSubmissionOrder(oMessage, ActivationType.Unknown)
                            End If
                        End If
                    ' OrderLink.None and any other link value pass Unknown for every order.
                    Case Else
                        oOrder.AddSubmissionOrder(oMessage, ActivationType.Unknown)
                End Select
                Dim oOrderArray As List(Of Order) = Nothing
                ' Kept apart from the message grouping because one account can span several
                ' messages, for example orders in two markets.
                dicOrderArrays.TryGetValue(Item.Account, oOrderArray)
                If oOrderArray Is Nothing Then
                    oOrderArray = New List(Of Order)()
                    dicOrderArrays(Item.Account) = oOrderArray
                End If
                oOrderArray.Add(oOrder)
                alOrders.Add(oOrder)
                ' Add the order to the Account's Orders collection without sending notification
                If Not MarginInquiry Then Item.Account.Orders.Add(oOrder)
                ' A message of an unlinked batch is capped at 16 orders. Once full it is sent and
                ' dropped from the dictionary, so the next item with the same key starts a new
                ' message with a new OrdersLinked value. A group of 20 orders goes out as one
                ' message of 16 and one of 4. A linked batch stays in one message.
                If Me.OrderLink = OrderLink.None AndAlso oMessage.Count >= 16 Then
                    Host.SendMessage(oMessage, False)
                    ' Removing the key makes the next item of this group start a fresh message, so
                    ' the message that was just sent never gains more orders.
                    dicMessages.Remove(Item.GroupKey)
                End If
                i += 1
            Next

            ' Call OnNewOrder() on the callback
            If poCallback IsNot Nothing Then
                Try
                    ' The callback runs after all orders are created but before the remaining open
                    ' messages are sent. Messages that already reached the 16-order cap have gone
                    ' out by then. Exceptions from the callback are written to Trace and
                    ' swallowed, so submission continues.
                    poCallback(New OrderSendEventArgs(alOrders, poTag))
                Catch ex As Exception
                    Trace.WriteLine("OrderSubmissionBatch::Send Error in user callback: " & ex.ToString(), "Error")
                End Try
            End If
            ' Sends every message still open. A linked batch's single message is sent only here,
            ' since the cap applies only when OrderLink is None.
            For Each oMessage In dicMessages.Values
                Host.SendMessage(oMessage, False)
            Next
            ' Notify order creation on the Accounts. A margin inquiry's orders are not the
            ' account's, so they are handed to the callback only.
            If Not MarginInquiry Then
                For Each kvp In dicOrderArrays
                    ' Each account gets one RaiseOrderUpdate call carrying the list of its orders
                    ' from this batch.
                    kvp.Key.RaiseOrderUpdate(kvp.Value, False)
                Next
            End If
        Finally
            ' Release lock
            Host.ExitLock("OrderSubmissionBatch::Send")
        End Try
        ' The list is returned after the lock has been released.
        Return alOrders
    End Function
End Class
