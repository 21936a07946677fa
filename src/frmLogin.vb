Imports System.Windows.Forms

''' <summary>
''' The interactive login: firm, username, password and server. OK logs in with a new Host and closes
''' on success; any other result is shown and the form stays open. Cancel returns Nothing.
''' </summary>
Friend Class frmLogin
    Inherits Form

    Private ReadOnly txtFirm As New TextBox With {.Name = "txtFirm"}
    Private ReadOnly txtUsername As New TextBox With {.Name = "txtUsername"}
    Private ReadOnly txtPassword As New TextBox With {.Name = "txtPassword", .UseSystemPasswordChar = True}
    Private ReadOnly cboServer As New ComboBox With {.Name = "cboServer", .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' A maximum width of 320 with height 0 makes the auto-sized label wrap long status text and
    ''' grow downward.
    ''' </summary>
    Private ReadOnly lblStatus As New Label With {.Name = "lblStatus", .AutoSize = True, .MaximumSize = New Drawing.Size(320, 0)}
    Private ReadOnly btnOK As New Button With {.Name = "btnOK"}
    ''' <summary>
    ''' Through this DialogResult, a click on Cancel closes the dialog without a handler. Escape
    ''' does the same through CancelButton. Either way moResult stays Nothing.
    ''' </summary>
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .DialogResult = DialogResult.Cancel}

    Private msAppName As String
    Private msAppLicense As String
    Private mbSubscribeToAccounts As Boolean
    ''' <summary>
    ''' The Host of the attempt in progress, or Nothing. It is cleared after a failed answer, so
    ''' when the form closes it is non-Nothing only after a success or while an answer is still
    ''' awaited.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Set only on a successful login. Display returns it and uses it to decide whether moHost must
    ''' be disposed.
    ''' </summary>
    Private moResult As Host

    Public Sub New()
        Text = ResourceManager.GetResourceString(Me.GetType, "Login")
        btnOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
        btnCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        FormBorderStyle = FormBorderStyle.FixedDialog
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = btnOK
        CancelButton = btnCancel

        Dim loLayout As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        ' Each pair holds a resource key for the caption and the control it labels. With two
        ' columns, the panel fills row by row, so each caption sits left of its control.
        For Each loField In {Tuple.Create("Firm", CType(txtFirm, Control)), Tuple.Create("Username", CType(txtUsername, Control)),
                             Tuple.Create("Password", CType(txtPassword, Control)), Tuple.Create("Server", CType(cboServer, Control))}
            loLayout.Controls.Add(New Label With {.Text = ResourceManager.GetResourceString(Me.GetType, loField.Item1), .AutoSize = True})
            loField.Item2.Width = 200
            loLayout.Controls.Add(loField.Item2)
        Next
        loLayout.Controls.Add(lblStatus)
        ' Spanning both columns gives the status its own full-width row, below the four fields.
        loLayout.SetColumnSpan(lblStatus, 2)
        loLayout.Controls.Add(btnOK)
        loLayout.Controls.Add(btnCancel)
        Controls.Add(loLayout)
        AddHandler btnOK.Click, AddressOf btnOK_Click
    End Sub

    ''' <summary> Shows the form; returns the logged-in Host, or Nothing when the login was cancelled. </summary>
    Public Function Display(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean, ByVal pbIncludeTestEnvironments As Boolean) As Host
        msAppName = psAppName
        msAppLicense = psAppLicense
        mbSubscribeToAccounts = pbSubscribeToAccounts
        cboServer.Items.Add(APIServerType.Prod)
        If pbIncludeTestEnvironments Then cboServer.Items.Add(APIServerType.Test)
        ' Falls back to Prod when the requested server is not offered, for example Test when
        ' pbIncludeTestEnvironments is False.
        cboServer.SelectedItem = If(cboServer.Items.Contains(penServer), penServer, APIServerType.Prod)
        ShowDialog()
        ' A Host still waiting for its answer when the dialog was closed is disposed, because the
        ' caller never receives it.
        If moResult Is Nothing AndAlso moHost IsNot Nothing Then moHost.Dispose()
        Return moResult
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Kept disabled until an answer or an exception arrives, so only one Host attempt is live
        ' at a time.
        btnOK.Enabled = False
        lblStatus.Text = ResourceManager.GetResourceString(Me.GetType, "Logging in...")
        Try
            ' The outcome is not awaited here. It arrives through LoginResponse, and until then
            ' the form stays responsive.
            moHost = New Host(CType(cboServer.SelectedItem, APIServerType), msAppName, msAppLicense, txtFirm.Text, txtUsername.Text, txtPassword.Text)
            AddHandler moHost.LoginResponse, AddressOf OnHostLoginResponse
        Catch ex As Exception
            Trace.WriteLine("frmLogin::btnOK_Click Error: " & ex.ToString, "Error")
            lblStatus.Text = ex.Message
            btnOK.Enabled = True
        End Try
    End Sub

    ''' <summary> Raised on the Host's receive thread: handled on the form's. </summary>
    Private Sub OnHostLoginResponse(ByVal e As LoginResponseEventArgs)
        BeginInvoke(New Action(Of LoginResponseEventArgs)(AddressOf OnLoginResponse), e)
    End Sub

    Private Sub OnLoginResponse(ByVal e As LoginResponseEventArgs)
        ' Drops answers that arrive when no attempt is live.
        If moHost Is Nothing Then Return
        If e.Result = LoginResult.Success Then
            If mbSubscribeToAccounts Then
                For Each loAccount As Account In moHost.Accounts
                    loAccount.Subscribe()
                Next
            End If
            ' Detached before handing the Host over, so its later LoginResponse events no longer
            ' reach this closed form.
            RemoveHandler moHost.LoginResponse, AddressOf OnHostLoginResponse
            moResult = moHost
            ' Setting DialogResult and closing ends ShowDialog, and Display then returns moResult.
            DialogResult = DialogResult.OK
            Close()
        Else
            ' The caption is looked up by the result's name, with the server text appended when
            ' there is any. For example, InvalidAppLicense with the text "expired" shows the
            ' caption for InvalidAppLicense, then ": expired".
            Dim lsText As String = ResourceManager.GetResourceString(Me.GetType, e.Result.ToString) & If(String.IsNullOrEmpty(e.Text), "", ": " & e.Text)
            ' The upgrade URL is read here, before the Host is disposed below.
            If e.Result = LoginResult.NewVersionRequired Then lsText &= Environment.NewLine & moHost.NewVersionUpgradeURL
            lblStatus.Text = lsText
            ' Disposed and cleared so that the next OK builds a fresh Host and Display does not
            ' dispose this one again.
            moHost.Dispose()
            moHost = Nothing
            btnOK.Enabled = True
        End If
    End Sub
End Class
