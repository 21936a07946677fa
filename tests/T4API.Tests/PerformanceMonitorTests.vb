Imports Xunit

''' <summary> The performance monitor of a master user in the "Monitor" role. </summary>
Public Class PerformanceMonitorTests

    <Fact>
    Public Sub MonitorRoleSubscribesAndRaisesTraceMessages()
        ' The default LoginResponse only grants the role after "Monitor" is added, and the test
        ' expects the library to send a MsgDumpDataRequest once the Host exposes a monitor.
        Using loPlatform As New TestPlatform
            loPlatform.LoginResponse.Roles.Add("Monitor")
            Using loHost As Host = loPlatform.Login()
                Dim loMonitor As PerformanceMonitor = loHost.PerformanceMonitor
                Assert.NotNull(loMonitor)
                ' WaitFor throws a TimeoutException after 5000 ms if no request arrives, which
                ' fails the test.
                loPlatform.WaitFor(Of Messages.MsgDumpDataRequest)()

                Dim loTrace As Messages.Message = Nothing
                ' The handler is attached before Send, so the answer cannot arrive unobserved.
                AddHandler loMonitor.TraceMessage, Sub(m) loTrace = m
                loPlatform.Send(New Messages.MsgDumpDataResponse With {.Data = "orders: 3"})
                Assert.True(TestPlatform.WaitUntil(Function() loTrace IsNot Nothing))
                Assert.Equal("orders: 3", DirectCast(loTrace, Messages.MsgDumpDataResponse).Data)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UserWithoutMonitorRoleGetsNothing()
        Using loPlatform As New TestPlatform
            Using loHost As Host = loPlatform.Login()
                ' No role is added to LoginResponse here, so no monitor is expected.
                Assert.Null(loHost.PerformanceMonitor)
            End Using
        End Using
    End Sub

End Class
