' Stand-in for the maker's common utilities library (T4.Common): clock, timers, the event queue
' thread, zlib compression, XML attributes and tracing.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Xml

Namespace T4.Common

    Public Class HighResolutionDateTime
        Private Shared ReadOnly mdStart As Date = Date.Now
        Private Shared ReadOnly moWatch As Stopwatch = Stopwatch.StartNew()

        ''' <summary> The local time, advanced by a stopwatch so it has sub-millisecond resolution. </summary>
        Public Shared ReadOnly Property Now As Date
            Get
                Return mdStart.AddTicks(moWatch.Elapsed.Ticks)
            End Get
        End Property
    End Class

    Public Class PerformanceTimer
        Private ReadOnly moWatch As New Stopwatch

        Public Sub New(ByVal pbStart As Boolean)
            If pbStart Then moWatch.Start()
        End Sub

        Public ReadOnly Property ElapsedMilliseconds As Decimal
            Get
                Return CDec(moWatch.Elapsed.TotalMilliseconds)
            End Get
        End Property

        ''' <summary> Stops the timer and returns the milliseconds it ran. </summary>
        Public Function StopMilliseconds() As Decimal
            moWatch.Stop()
            Return ElapsedMilliseconds
        End Function
    End Class

    ''' <summary> A queue whose items are handed on in batches, in the order they were queued. </summary>
    Public MustInherit Class EventQueue
        Public MustOverride Sub Enqueue(ByVal poItem As Object)
        Public MustOverride Sub JoinAndDispose()
    End Class

    ''' <summary> An event queue drained by its own named background thread. </summary>
    Public Class EventQueueLockFreeThread
        Inherits EventQueue

        Private ReadOnly moQueue As New ConcurrentQueue(Of Object)
        Private ReadOnly moSignal As New AutoResetEvent(False)
        Private ReadOnly moHandler As Action(Of ICollection)
        Private ReadOnly moThread As Thread
        Private mbStopping As Boolean = False

        Public Sub New(ByVal psName As String, ByVal poHandler As Action(Of ICollection))
            moHandler = poHandler
            moThread = New Thread(AddressOf Run) With {.Name = psName, .IsBackground = True}
            moThread.Start()
        End Sub

        Public Overrides Sub Enqueue(ByVal poItem As Object)
            If mbStopping Then Return
            moQueue.Enqueue(poItem)
            moSignal.Set()
        End Sub

        ''' <summary> Lets the thread hand on what is queued, then ends it. </summary>
        Public Overrides Sub JoinAndDispose()
            mbStopping = True
            moSignal.Set()
            If Thread.CurrentThread IsNot moThread Then moThread.Join()
            moSignal.Dispose()
        End Sub

        Private Sub Run()
            Do
                moSignal.WaitOne()
                Dim loBatch As New List(Of Object)
                Dim loItem As Object = Nothing
                Do While moQueue.TryDequeue(loItem)
                    loBatch.Add(loItem)
                Loop
                If loBatch.Count > 0 Then
                    Try
                        moHandler(loBatch)
                    Catch ex As Exception
                        ErrorTrace("EventQueueLockFreeThread::Run [{0}] Error: {1}", moThread.Name, ex)
                    End Try
                End If
            Loop Until mbStopping AndAlso moQueue.IsEmpty
        End Sub
    End Class

    Public Class ZipUtil
        ''' <summary> Compresses to the zlib format (RFC 1950): header, deflate data, Adler-32 of the input. </summary>
        Public Shared Function CompressBytes(ByVal paData As Byte(), ByVal piLevel As Integer) As Byte()
            Dim loLevel As CompressionLevel = If(piLevel <= 1, CompressionLevel.Fastest, CompressionLevel.Optimal)
            Using loOut As New MemoryStream
                loOut.WriteByte(&H78)
                loOut.WriteByte(If(loLevel = CompressionLevel.Fastest, CByte(&H1), CByte(&H9C)))
                Using loDeflate As New DeflateStream(loOut, loLevel, True)
                    loDeflate.Write(paData, 0, paData.Length)
                End Using
                Dim liSumA As UInteger = 1, liSumB As UInteger = 0
                For Each lbByte As Byte In paData
                    liSumA = (liSumA + lbByte) Mod 65521UI
                    liSumB = (liSumB + liSumA) Mod 65521UI
                Next
                Dim liAdler As UInteger = (liSumB << 16) Or liSumA
                For liShift As Integer = 24 To 0 Step -8
                    loOut.WriteByte(CByte((liAdler >> liShift) And &HFFUI))
                Next
                Return loOut.ToArray()
            End Using
        End Function
    End Class

    Public Class XMLUtil
        Public Shared Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String
            Dim loAttribute As XmlAttribute = If(poNode.Attributes Is Nothing, Nothing, poNode.Attributes(psName))
            If loAttribute Is Nothing Then Return psDefault
            Return loAttribute.Value
        End Function
    End Class

    Public Module Tracing
        Public goSwitchTrace As New TraceSwitch("T4API", "Trader API tracing")

        Public Sub Trace(ByVal psFormat As String, ByVal ParamArray paArgs As Object())
            System.Diagnostics.Trace.WriteLine(String.Format(psFormat, paArgs), "T4API")
        End Sub

        Public Sub ErrorTrace(ByVal psFormat As String, ByVal ParamArray paArgs As Object())
            System.Diagnostics.Trace.WriteLine(String.Format(psFormat, paArgs), "Error")
        End Sub

        Public Sub WarnTrace(ByVal psFormat As String, ByVal ParamArray paArgs As Object())
            System.Diagnostics.Trace.WriteLine(String.Format(psFormat, paArgs), "Warning")
        End Sub
    End Module

End Namespace
