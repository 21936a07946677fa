Imports System.Collections.Concurrent

''' <summary>
''' The accounts a user may use, keyed by AccountID. The platform's account messages are handed to
''' the account they name.
''' </summary>
Public Class AccountList
    Implements IEnumerable(Of Account)

    Private ReadOnly moHost As Host
    Private ReadOnly moDic As New ConcurrentDictionary(Of String, Account)

    ''' <summary> The user whose accounts these are; Nothing for the master user. </summary>
    Public ReadOnly User As User

    Friend Sub New(ByVal poHost As Host, ByVal poUser As User)
        moHost = poHost
        User = poUser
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

    Public Function Contains(ByVal psAccountID As String) As Boolean
        Return moDic.ContainsKey(psAccountID)
    End Function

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
    Friend Sub Message(ByVal poMessage As Messages.Message)
        Throw New NotImplementedException()
    End Sub
#End Region

End Class
