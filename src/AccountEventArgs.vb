''' <summary> Called once an account has finished its first download after Account.Subscribe. </summary>
Public Delegate Sub OnAccountComplete(ByVal e As AccountCompleteEventArgs)

''' <summary>
''' Each event-argument class here keeps only ReadOnly fields filled once by its constructor, so a
''' handler can read them but not replace them. No argument is checked, so Nothing passes straight
''' through.
''' </summary>
Public Class AccountDetailsEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account

    Public Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub
End Class

Public Class AccountUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account

    Public Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub
End Class

Public Class AccountNotifyEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly Text As String
    Public ReadOnly Important As Boolean

    ''' <summary>
    ''' Important is stored as given; the class itself does nothing with it.
    ''' </summary>
    Public Sub New(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
        Account = poAccount
        Text = psText
        Important = pbImportant
    End Sub
End Class

Public Class PositionUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    Public ReadOnly Position As Position

    Public Sub New(ByVal poAccount As Account, ByVal poPosition As Position)
        Account = poAccount
        Position = poPosition
    End Sub
End Class

Public Class OrderRemovedEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    ''' <summary>
    ''' The field holds the constructor's list object itself, so any later change to that list is
    ''' also seen by the handlers.
    ''' </summary>
    Public ReadOnly Orders As List(Of Order)

    Public Sub New(ByVal poAccount As Account, ByVal poOrders As List(Of Order))
        Account = poAccount
        Orders = poOrders
    End Sub
End Class

Public Class OrderMarginInquiryResponseEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' The platform message is exposed whole rather than copied into fields of its own.
    ''' </summary>
    Public ReadOnly Response As Messages.MsgOrderMarginInquiryResponse

    Public Sub New(ByVal poResponse As Messages.MsgOrderMarginInquiryResponse)
        Response = poResponse
    End Sub
End Class

Public Class AccountCompleteEventArgs
    Inherits EventArgs
    Public ReadOnly Account As Account
    ''' <summary> The tag given to Account.Subscribe. </summary>
    Public ReadOnly Tag As Object

    ''' <summary>
    ''' The tag is stored unchanged, which lets one callback tell several subscriptions apart.
    ''' </summary>
    Public Sub New(ByVal poAccount As Account, ByVal poTag As Object)
        Account = poAccount
        Tag = poTag
    End Sub
End Class
