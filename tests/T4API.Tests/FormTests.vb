Imports System.Windows.Forms
Imports Xunit

''' <summary> The login and change-password forms, driven from code through Host.Login and Host.ChangePassword. </summary>
Public Class FormTests

    ''' <summary> Plays the user: every tick hands the open form to the next step until the steps are done. </summary>
    Private Shared Function PlayUser(ByVal ParamArray paSteps As Func(Of Form, Boolean)()) As Timer
        ' The index of the next step, kept across ticks by the Tick handler.
        Dim liStep As Integer = 0
        ' A Windows Forms timer ticks on the thread whose message loop runs, so it keeps ticking
        ' while Login or ChangePassword shows its modal form. The caller disposes it through
        ' Using, which stops it.
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick, Sub()
                                     ' Nothing happens once the steps are done or while no form is
                                     ' open yet. A step that returns False is tried again on the
                                     ' next tick.
                                     If liStep >= paSteps.Length OrElse System.Windows.Forms.Application.OpenForms.Count = 0 Then Return
                                     If paSteps(liStep)(System.Windows.Forms.Application.OpenForms(0)) Then liStep += 1
                                 End Sub
        loTimer.Start()
        Return loTimer
    End Function

    Private Shared Function Field(ByVal poForm As Form, ByVal psName As String) As Control
        ' Searches all nested controls and takes the first control of that name.
        Return poForm.Controls.Find(psName, True)(0)
    End Function

    Private Shared Function Fill(ByVal ParamArray paValues As String()) As Func(Of Form, Boolean)
        Return Function(f)
                   ' paValues holds name and value pairs, so the loop steps by two. OK is then
                   ' clicked, and the step finishes in one tick.
                   For liIndex As Integer = 0 To paValues.Length - 1 Step 2
                       Field(f, paValues(liIndex)).Text = paValues(liIndex + 1)
                   Next
                   DirectCast(Field(f, "btnOK"), Button).PerformClick()
                   Return True
               End Function
    End Function

    Private Shared Function CancelWhenStatus(ByVal psText As String) As Func(Of Form, Boolean)
        Return Function(f)
                   ' Waits, tick by tick, until the status label shows the text, then cancels the
                   ' form.
                   If Not Field(f, "lblStatus").Text.Contains(psText) Then Return False
                   DirectCast(Field(f, "btnCancel"), Button).PerformClick()
                   Return True
               End Function
    End Function

    <Fact>
    Public Sub LoginFormLogsInOrShowsTheRefusal()
        Using loPlatform As New TestPlatform
            Using PlayUser(Fill("txtFirm", "FIRM", "txtUsername", "trader", "txtPassword", "secret"))
                ' The form takes the firm, user and password from Fill, and the platform's login
                ' gives the master user U1.
                Dim loHost As Host = Host.Login(APIServerType.Prod, "Tests 1.0", Guid.NewGuid().ToString())
                Assert.Equal("U1", loHost.MasterUser.UserID)
                ' The closed form no longer handles the Host's events, so the caller's handlers get them.
                Dim loResults As New Concurrent.ConcurrentQueue(Of LoginResult)
                AddHandler loHost.LoginResponse, Sub(e) loResults.Enqueue(e.Result)
                ' The client reconnects by itself and reports the new login to the caller's
                ' handler.
                loPlatform.DropConnection()
                Assert.True(TestPlatform.WaitUntil(Function() loResults.Contains(LoginResult.Success), 10000))
                loHost.Dispose()
            End Using

            ' The refusal's text appears in the form's status, where CancelWhenStatus looks for
            ' it. Cancelling then makes Login return Nothing.
            loPlatform.LoginResponse.Result = LoginResult.InvalidAppLicense
            loPlatform.LoginResponse.Text = "The application licence was refused."
            Using PlayUser(Fill("txtFirm", "FIRM", "txtUsername", "trader", "txtPassword", "secret"), CancelWhenStatus("licence was refused"))
                Assert.Null(Host.Login(APIServerType.Prod, "Tests 1.0", Guid.NewGuid().ToString()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChangePasswordFormSendsOrRefuses()
        Using loPlatform As New TestPlatform
            Using loHost As Host = loPlatform.Login()
                ' The new password and its confirmation differ, so the form shows a status
                ' containing "differ" and sends nothing. Cancelling makes ChangePassword return
                ' False.
                Using PlayUser(Fill("txtNewPassword", "a", "txtConfirm", "b"), CancelWhenStatus("differ"))
                    Assert.False(loHost.ChangePassword())
                End Using
                Assert.Empty(loPlatform.Received.OfType(Of Messages.MsgChangePassword)())

                ' The platform's side runs on its own task because ChangePassword does not return
                ' while its form is open. It answers the request with success for the same user.
                Dim loPlatformSide = Threading.Tasks.Task.Run(
                    Sub()
                        Dim loRequest = loPlatform.WaitFor(Of Messages.MsgChangePassword)()
                        loPlatform.Send(New Messages.MsgChangePasswordResponse With {.UserID = loRequest.UserID, .Success = True})
                    End Sub)
                Using PlayUser(Fill("txtPassword", "secret", "txtNewPassword", "n1", "txtConfirm", "n1"))
                    Assert.True(loHost.ChangePassword())
                End Using
                Dim loSent = loPlatform.WaitFor(Of Messages.MsgChangePassword)()
                ' The message carries the user ID, the current password and the new one, as typed.
                Assert.Equal({"U1", "secret", "n1"}, {loSent.UserID, loSent.Password, loSent.NewPassword})
            End Using
        End Using
    End Sub

End Class
