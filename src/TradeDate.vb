''' <summary>
''' Works out the trading day that a moment belongs to. A moment at or after the day-change time (its
''' time of day) belongs to the next day, a moment before it to its own date; a day-change time of
''' midnight leaves every moment on its own date. On the dates that the exceptions text names, the
''' alternate day-change time applies instead. The exceptions text lists those dates as yyyy-MM-dd,
''' separated by commas, for example "2027-12-24,2027-12-31"; blank or Nothing names none.
''' </summary>
Public Class TradeDate
    Private ReadOnly mtsDayChange As TimeSpan
    Private ReadOnly mtsDayChangeAlt As TimeSpan
    Private ReadOnly moExceptions As New HashSet(Of Date)

    Public Sub New(ByVal pdDayChangeTime As Date, ByVal psDayChangeTimeExceptions As String, ByVal pdDayChangeTimeAlt As Date)
        mtsDayChange = pdDayChangeTime.TimeOfDay
        mtsDayChangeAlt = pdDayChangeTimeAlt.TimeOfDay
        For Each lsDate As String In If(psDayChangeTimeExceptions, "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            If lsDate.Trim <> "" Then moExceptions.Add(Date.ParseExact(lsDate.Trim, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        Next
    End Sub

    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        Dim ltsDayChange As TimeSpan = If(moExceptions.Contains(pdTime.Date), mtsDayChangeAlt, mtsDayChange)
        If ltsDayChange > TimeSpan.Zero AndAlso pdTime.TimeOfDay >= ltsDayChange Then Return pdTime.Date.AddDays(1)
        Return pdTime.Date
    End Function
End Class
