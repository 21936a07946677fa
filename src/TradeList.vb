' Collects trades in a concurrent queue so they can be added on one thread while others count,
' index or enumerate them in arrival order.
#Region " Namespace Imports "

Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections.Concurrent

#End Region

''' <summary>
'''     A collection of API.Trades representing trade activity.
''' </summary>
Public Class TradeList
    Implements IEnumerable(Of Trade)

#Region " Private Member Declarations "

    Private moQueue As ConcurrentQueue(Of Trade)

#End Region

#Region " Constructor "

    Friend Sub New()
        MyBase.New()
        moQueue = New ConcurrentQueue(Of API.Trade)
    End Sub

    Friend Sub Add(ByVal poTrade As Trade)
        moQueue.Enqueue(poTrade)
    End Sub

#End Region

#Region " IList Implementation "

    Default Public ReadOnly Property Item(ByVal index As Integer) As Trade
        Get
            ' Copies the whole queue on each access, and an out-of-range index throws.
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

#End Region

#Region " IEnumerable Implementation "

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Trade) Implements IEnumerable(Of Trade).GetEnumerator
        ' Returns a snapshot enumerator, unaffected by later additions.
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

    ''' <summary>
    ''' Joins each trade's text with commas and gives an empty string when there are no trades. It
    ''' is declared Overloads rather than Overrides, so a call through an Object reference uses the
    ''' default ToString instead.
    ''' </summary>
    Public Overloads Function ToString() As String

        Dim lsText As String = ""

        For Each Trade In moQueue
            If lsText <> "" Then
                lsText = lsText & ", "
            End If
            lsText = lsText & Trade.ToString
        Next

        Return lsText

    End Function

#End Region

End Class
