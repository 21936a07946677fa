''' <summary>
''' The platform's trace data for a master user in the "Monitor" role. It subscribes when it is
''' created and again after each login, and hands every trace message on through TraceMessage.
''' </summary>
Public Class PerformanceMonitor
    Private ReadOnly moHost As Host

    ''' <summary> Raised on the Host's receive thread for each trace message the platform sends. </summary>
    Public Event TraceMessage(ByVal poMessage As Messages.Message)

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
        InitialiseConnectionData()
    End Sub

    ''' <summary> Subscribes to the trace data on the current connection. </summary>
    Friend Sub InitialiseConnectionData()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("PerformanceMonitor::InitialiseConnectionData Subscribing to trace data", "T4API")
        moHost.SendMessage(New Messages.MsgDumpDataRequest)
    End Sub

    ''' <summary> The subscription ends with the connection; InitialiseConnectionData renews it after the next login. </summary>
    Friend Sub DeInitialiseConnectionData()
    End Sub

    Friend Sub ProcessTrace(ByVal poMessage As Messages.Message)
        Try
            RaiseEvent TraceMessage(poMessage)
        Catch ex As Exception
            Trace.WriteLine("PerformanceMonitor::ProcessTrace Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
End Class
