Imports System.Collections.Concurrent

''' <summary>
''' The accounts a user may use, keyed by AccountID. The platform's account messages are handed to
''' the account they name.
''' </summary>
Public Class AccountList
    Implements IEnumerable(Of Account)

    Private ReadOnly moHost As Host
    Private ReadOnly moDic As New ConcurrentDictionary(Of String, Account)

    ''' <param name="poUser"> The user whose accounts these are; Host passes Nothing for the master user. </param>
    Friend Sub New(ByVal poHost As Host, ByVal poUser As User)
        moHost = poHost
    End Sub

#Region "Accounts"
    ''' <summary> The account, or Nothing when the user may not use it. </summary>
    Default Public ReadOnly Property Item(ByVal psAccountID As String) As Account
        Get
            Dim loAccount As Account = Nothing
            moDic.TryGetValue(psAccountID, loAccount)
            Return loAccount
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    ''' <summary> Adds the account once; a second account with the same AccountID is ignored and the first returned. </summary>
    Friend Function Add(ByVal psAccountID As String, ByVal psAccount As String, ByVal psAccountName As String, ByVal psDisplayName As String) As Account
        Return moDic.GetOrAdd(psAccountID, Function(key) New Account(moHost, psAccountID, psAccount, psAccountName, psDisplayName))
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Account) Implements IEnumerable(Of Account).GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator()
    End Function
#End Region

#Region "Connection"
    ''' <summary> After a login: the subscribed accounts subscribe again. </summary>
    Friend Sub InitialiseConnectionData()
        For Each loAccount As Account In moDic.Values
            loAccount.InitialiseConnectionData()
        Next
    End Sub

    ''' <summary> After a disconnect: the subscribed accounts become not initialised. </summary>
    Friend Sub DeInitialiseConnectionData()
        For Each loAccount As Account In moDic.Values
            loAccount.DeInitialiseConnectionData()
        Next
    End Sub

    Friend Sub Dispose()
        moDic.Clear()
    End Sub
#End Region

#Region "Messages"
    ''' <summary> Hands an account message to the account it names by AccountID, under the Host lock that the order batches also take. </summary>
    Friend Sub Message(ByVal poMessage As Messages.Message)
        moHost.EnterLock("AccountList::Message")
        Try
            ProcessMessage(poMessage)
        Finally
            moHost.ExitLock("AccountList::Message")
        End Try
    End Sub

    Private Sub ProcessMessage(ByVal poMessage As Messages.Message)
        Select Case poMessage.MessageType
            Case Messages.MessageType.AccountDetails
                Dim loMsg As Messages.MsgAccountDetails = DirectCast(poMessage, Messages.MsgAccountDetails)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessAccountDetails(loMsg)
            Case Messages.MessageType.AccountUpdate
                Dim loMsg As Messages.MsgAccountUpdate3 = DirectCast(poMessage, Messages.MsgAccountUpdate3)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessAccountUpdate(loMsg)
            Case Messages.MessageType.AccountPosition
                Dim loMsg As Messages.MsgAccountPosition2 = DirectCast(poMessage, Messages.MsgAccountPosition2)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessAccountPosition(loMsg)
            Case Messages.MessageType.AccountSync
                GetAccount(DirectCast(poMessage, Messages.MsgAccountSync).AccountID, poMessage)?.ProcessAccountComplete()
            Case Messages.MessageType.OrderUpdateMulti
                Dim loMsg As Messages.MsgOrderUpdateMultiD = DirectCast(poMessage, Messages.MsgOrderUpdateMultiD)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessOrderUpdate(loMsg)
            Case Messages.MessageType.OrderPerformance
                Dim loMsg As Messages.MsgOrderPerformance3 = DirectCast(poMessage, Messages.MsgOrderPerformance3)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessOrderPerformance(loMsg)
            Case Messages.MessageType.AccountNotify
                Dim loMsg As Messages.MsgAccountNotify = DirectCast(poMessage, Messages.MsgAccountNotify)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessAccountNotify(loMsg)
            Case Messages.MessageType.AccountDayChange
                Dim loMsg As Messages.MsgAccountDayChange = DirectCast(poMessage, Messages.MsgAccountDayChange)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessAccountDayChange(loMsg)
            Case Messages.MessageType.AccountMarginResponse
                Dim loMsg As Messages.MsgOrderMarginInquiryResponse = DirectCast(poMessage, Messages.MsgOrderMarginInquiryResponse)
                GetAccount(loMsg.AccountID, poMessage)?.ProcessOrderMarginInquiryResponse(loMsg)
            Case Else
                Trace.WriteLine(String.Format("AccountList::Message Unhandled message: {0}", poMessage.MessageType), "T4API")
        End Select
    End Sub

    ''' <summary> The account the message names, or Nothing (traced) when the list does not hold it. </summary>
    Private Function GetAccount(ByVal psAccountID As String, ByVal poMessage As Messages.Message) As Account
        Dim loAccount As Account = Nothing
        If psAccountID Is Nothing OrElse Not moDic.TryGetValue(psAccountID, loAccount) Then
            Trace.WriteLine(String.Format("AccountList::Message {0} for an account not held: {1}", poMessage.MessageType, psAccountID), "Warning")
        End If
        Return loAccount
    End Function
#End Region

End Class
