' The library's example: logs in with the credentials of its command line to the server that its
' App.config names, prints every login response, and on success lists the accounts, subscribes to
' the first and prints its balance, positions and order updates until Enter is pressed.
Module Program

    ''' <summary>
    ''' Set on the first login response only, so Main waits up to 30 seconds for it, and later
    ''' responses are still printed but leave menFirstResult as it was.
    ''' </summary>
    Private ReadOnly moFirstResponse As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Written before moFirstResponse is set, so Main reads it only after WaitOne has returned
    ''' True.
    ''' </summary>
    Private menFirstResult As LoginResult

    Function Main(ByVal pasArgs As String()) As Integer
        Dim loHost As Host
        ' The form flag wins over any other arguments. Otherwise three or more arguments are firm,
        ' username and password: for example, "F u p" logs in with Guid.Empty as the licence.
        ' Fewer than three print the usage and return 2.
        If pasArgs.Length >= 1 AndAlso pasArgs(0) = "--login-form" Then
            ' The interactive login form; it subscribes to the accounts itself.
            loHost = Host.Login(APIServerType.Prod, "Example 1.0", If(pasArgs.Length > 1, pasArgs(1), Guid.Empty.ToString()), True)
            ' Nothing from the form leaves no host to use, so the program ends with 1.
            If loHost Is Nothing Then Return 1
        ElseIf pasArgs.Length >= 3 Then
            loHost = New Host(APIServerType.Prod, "Example 1.0", If(pasArgs.Length > 3, pasArgs(3), Guid.Empty.ToString()), pasArgs(0), pasArgs(1), pasArgs(2))
            AddHandler loHost.LoginResponse, AddressOf OnLoginResponse
            Dim lbAnswered As Boolean = moFirstResponse.WaitOne(30000)
            If Not lbAnswered Then Console.WriteLine("No login response within 30 seconds.")
            ' A timeout or any result other than Success disposes the host here, because the Using
            ' block below is never reached, and returns 1.
            If Not lbAnswered OrElse menFirstResult <> LoginResult.Success Then
                loHost.Dispose()
                Return 1
            End If
        Else
            Console.WriteLine("Usage: Example <firm> <username> <password> [licence-guid]" & Environment.NewLine & "       Example --login-form [licence-guid]")
            Return 2
        End If

        ' The Using block disposes the host after Enter is pressed, or as soon as anything inside
        ' it throws.
        Using loHost
            Console.WriteLine("Accounts:")
            For Each loAccount As Account In loHost.Accounts
                Console.WriteLine("  {0} {1}", loAccount.AccountNumber, loAccount.Description)
            Next
            ' Only the first account is subscribed; with no accounts the program just lists
            ' nothing and waits for Enter.
            Dim loFirst As Account = loHost.Accounts.FirstOrDefault()
            If loFirst IsNot Nothing Then
                AddHandler loFirst.PositionUpdate, Sub(e) PrintPosition(e.Position)
                AddHandler loFirst.OrderUpdate, AddressOf OnOrderUpdate
                loFirst.Subscribe(AddressOf OnAccountComplete)
            End If
            Console.WriteLine("Press Enter to end.")
            Console.ReadLine()
        End Using
        Return 0
    End Function

    Private Sub OnLoginResponse(ByVal e As LoginResponseEventArgs)
        Console.WriteLine("LoginResponse: {0} {1}", e.Result, e.Text)
        If Not moFirstResponse.WaitOne(0) Then
            menFirstResult = e.Result
            moFirstResponse.Set()
        End If
    End Sub

    Private Sub OnAccountComplete(ByVal e As AccountCompleteEventArgs)
        Console.WriteLine("Account {0}: balance {1}", e.Account.AccountNumber, e.Account.Balance)
        For Each loPosition As Position In e.Account.Positions
            PrintPosition(loPosition)
        Next
    End Sub

    Private Sub PrintPosition(ByVal poPosition As Position)
        Console.WriteLine("Position {0}: net {1}, P&L {2}", poPosition.Market.MarketID, poPosition.Net, poPosition.PL)
    End Sub

    Private Sub OnOrderUpdate(ByVal e As OrderUpdateEventArgs)
        For Each loOrder As Order In e.Orders
            Console.WriteLine("Order {0}: {1} {2}, working {3}", loOrder.UniqueID, loOrder.Market.MarketID, loOrder.BuySell, loOrder.IsWorking)
        Next
    End Sub

End Module
