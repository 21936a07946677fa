' Stand-in for the maker's messages library: the performance monitor's subscription to the
' platform's trace data, and the trace data it answers with.
Namespace T4.Messages

    Public Class MsgDumpDataRequest
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.DumpDataRequest)
        End Sub
    End Class

    Public Class MsgDumpDataResponse
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.DumpDataResponse)
        End Sub

        Public Property Data As String
    End Class

End Namespace
