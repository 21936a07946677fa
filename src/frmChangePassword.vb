Imports System.Windows.Forms

''' <summary>
''' Changes a user's password: current, new and confirmation. OK sends the request and closes when the
''' platform accepts it; a refusal is shown and the form stays open. Cancel returns False.
''' </summary>
Friend Class frmChangePassword
    Inherits Form

    Private ReadOnly txtPassword As New TextBox With {.Name = "txtPassword", .UseSystemPasswordChar = True}
    Private ReadOnly txtNewPassword As New TextBox With {.Name = "txtNewPassword", .UseSystemPasswordChar = True}
    Private ReadOnly txtConfirm As New TextBox With {.Name = "txtConfirm", .UseSystemPasswordChar = True}
    ''' <summary>
    ''' A maximum height of 0 leaves the height free, so a long message wraps at 320 pixels and the
    ''' label grows downwards.
    ''' </summary>
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True, .MaximumSize = New Drawing.Size(320, 0)}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK"}
    ''' <summary>
    ''' The Cancel result closes the modal form at once, and mbChanged stays False.
    ''' </summary>
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .DialogResult = DialogResult.Cancel}

    Private moHost As Host
    Private moUser As User
    ''' <summary>
    ''' Set only by an accepted response, and returned by Display.
    ''' </summary>
    Private mbChanged As Boolean

    Public Sub New()
        ' Each text falls back to the English text itself when no resource holds it.
        Text = ResourceManager.GetResourceString(Me.GetType, "Change Password")
        btnOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
        btnCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        FormBorderStyle = FormBorderStyle.FixedDialog
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = btnOK
        CancelButton = btnCancel

        ' Controls fill the two columns left to right and then downwards, so each label lands
        ' beside its text box.
        Dim loLayout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        For Each loField In {Tuple.Create("Current password", txtPassword), Tuple.Create("New password", txtNewPassword), Tuple.Create("Confirm new password", txtConfirm)}
            loLayout.Controls.Add(New Label With {.Text = ResourceManager.GetResourceString(Me.GetType, loField.Item1), .AutoSize = True})
            loField.Item2.Width = 200
            loLayout.Controls.Add(loField.Item2)
        Next
        loLayout.Controls.Add(lblStatus)
        ' The status label takes a whole row, so the buttons fall on the row below it.
        loLayout.SetColumnSpan(lblStatus, 2)
        loLayout.Controls.Add(btnOK)
        loLayout.Controls.Add(btnCancel)
        Controls.Add(loLayout)
        ' btnOK has no DialogResult, so a click runs this handler and the form stays open while
        ' the request is pending.
        AddHandler btnOK.Click, AddressOf btnOK_Click
    End Sub

    ''' <summary> Shows the form; True when the platform changed the password. </summary>
    Public Function Display(ByVal poHost As Host, ByVal poUser As User) As Boolean
        moHost = poHost
        moUser = poUser
        ' Attached before ShowDialog so that any response arriving during the dialog is seen; the
        ' Finally removes it even if ShowDialog throws.
        AddHandler moHost.Users.ChangePasswordResponse, AddressOf OnChangePasswordResponse
        Try
            ShowDialog()
        Finally
            RemoveHandler moHost.Users.ChangePasswordResponse, AddressOf OnChangePasswordResponse
        End Try
        Return mbChanged
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        If txtNewPassword.Text <> txtConfirm.Text Then
            lblStatus.Text = ResourceManager.GetResourceString(Me.GetType, "The new password and its confirmation differ")
            Return
        End If
        ' Blocks a second request while one is pending; it is enabled again after a failed send or
        ' a refusal.
        btnOK.Enabled = False
        ' The UserID is "" until the login succeeds.
        Dim loMessage As New Messages.MsgChangePassword With {.UserID = moUser.UserID, .Password = txtPassword.Text, .NewPassword = txtNewPassword.Text}
        If Not moHost.SendMessage(loMessage) Then
            lblStatus.Text = ResourceManager.GetResourceString(Me.GetType, "Not connected")
            btnOK.Enabled = True
        End If
    End Sub

    Private Sub OnChangePasswordResponse(ByVal poMessage As Messages.MsgChangePasswordResponse)
        ' The event carries every change-password response, so a response for another user is
        ' ignored.
        If poMessage.UserID <> moUser.UserID Then Return
        ' The response may arrive off the form's thread; BeginInvoke queues the update onto the UI
        ' thread without waiting for it.
        BeginInvoke(New Action(
            Sub()
                If poMessage.Success Then
                    mbChanged = True
                    ' Setting DialogResult on a modal form ends ShowDialog, and Display then
                    ' returns True.
                    DialogResult = DialogResult.OK
                    Close()
                Else
                    lblStatus.Text = poMessage.Text
                    btnOK.Enabled = True
                End If
            End Sub))
    End Sub
End Class
