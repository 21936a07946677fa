Imports System.Collections.Concurrent

''' <summary> The platform's currency rates to US dollars, by currency code. </summary>
Public Class CurrencyList
    Private ReadOnly moDic As New ConcurrentDictionary(Of String, Currency)

    Friend Sub ProcessAccountCurrency(ByVal poMessage As Messages.MsgAccountCurrency)
        moDic(poMessage.Currency) = New Currency(poMessage.RateToUSD)
    End Sub

    ''' <summary> The currency, or Nothing when the platform has sent no rate for it. </summary>
    Public Function GetCurrency(ByVal psCurrency As String) As Currency
        Dim loCurrency As Currency = Nothing
        moDic.TryGetValue(psCurrency, loCurrency)
        Return loCurrency
    End Function
End Class

Public Class Currency
    ''' <summary> US dollars per one unit of the currency. </summary>
    Public ReadOnly RateToUSD As Decimal

    Friend Sub New(ByVal pdecRateToUSD As Decimal)
        RateToUSD = pdecRateToUSD
    End Sub

    Public Function ToUSD(ByVal pdecValue As Decimal) As Decimal
        Return pdecValue * RateToUSD
    End Function

    Public Function FromUSD(ByVal pdecValue As Decimal) As Decimal
        Return pdecValue / RateToUSD
    End Function
End Class
