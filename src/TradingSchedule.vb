Imports System.Globalization

''' <summary>
''' A contract's weekly trading sessions, read from the schedule text of its contract details. The
''' text lists the sessions separated by ";", each as "ddd HH:mm-ddd HH:mm" (start and end, with the
''' English three-letter day names), for example "Sun 17:00-Mon 16:00;Mon 17:00-Tue 16:00". A session
''' may run over the end of the week ("Sat 22:00-Sun 02:00"). Blank text gives no sessions. The
''' times are on the same clock as the moments asked about.
''' </summary>
Public Class TradingSchedule
    ''' <summary> One session: its start and its end, as time since Sunday 00:00. </summary>
    Public Class Session
        Public ReadOnly Opens As TimeSpan
        Public ReadOnly Closes As TimeSpan

        Friend Sub New(ByVal ptsOpens As TimeSpan, ByVal ptsCloses As TimeSpan)
            Opens = ptsOpens
            Closes = ptsCloses
        End Sub

        ''' <summary> At or after the start and before the end. </summary>
        Friend Function Contains(ByVal pdTime As Date) As Boolean
            Dim ltsTime As TimeSpan = TimeSpan.FromDays(pdTime.DayOfWeek) + pdTime.TimeOfDay
            If Opens <= Closes Then Return ltsTime >= Opens AndAlso ltsTime < Closes
            Return ltsTime >= Opens OrElse ltsTime < Closes
        End Function
    End Class

    Private ReadOnly moSessions As New List(Of Session)

    Public Sub New(ByVal psSchedule As String)
        For Each lsSession As String In If(psSchedule, "").Split(";"c)
            If lsSession.Trim = "" Then Continue For
            Dim laEnds As String() = lsSession.Split("-"c)
            If laEnds.Length <> 2 Then Throw New FormatException("Trading schedule session not as ""ddd HH:mm-ddd HH:mm"": " & lsSession)
            moSessions.Add(New Session(WeekTime(laEnds(0)), WeekTime(laEnds(1))))
        Next
    End Sub

    Public ReadOnly Property Sessions As IReadOnlyList(Of Session)
        Get
            Return moSessions
        End Get
    End Property

    Public Function IsInSession(ByVal pdTime As Date) As Boolean
        Return moSessions.Exists(Function(loSession) loSession.Contains(pdTime))
    End Function

    ''' <summary> "ddd HH:mm" as time since Sunday 00:00. </summary>
    Private Shared Function WeekTime(ByVal psText As String) As TimeSpan
        Dim laParts As String() = psText.Trim.Split(" "c)
        Dim liDay As Integer = Array.FindIndex(CultureInfo.InvariantCulture.DateTimeFormat.AbbreviatedDayNames,
                                               Function(lsName) String.Equals(lsName, laParts(0), StringComparison.OrdinalIgnoreCase))
        If liDay < 0 OrElse laParts.Length <> 2 Then Throw New FormatException("Trading schedule time not as ""ddd HH:mm"": " & psText)
        Return TimeSpan.FromDays(liDay) + TimeSpan.ParseExact(laParts(1), "hh\:mm", CultureInfo.InvariantCulture)
    End Function
End Class
