' Stand-in for the maker's messages library: account subscription, details, balances, positions,
' notices, day changes and currency rates.
Imports T4.Definitions

Namespace T4.Messages

    Public Class MsgAccountSubscribe
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountSubscribe)
        End Sub

        Public Property Subscribe As AccountBuffer
        Public Property Accounts As New List(Of Account)

        Public Sub Add(ByVal psAccountID As String, ByVal plLastUpdate As Long)
            Accounts.Add(New Account With {.AccountID = psAccountID, .LastUpdate = plLastUpdate})
        End Sub

        Public Class Account
            Public Property AccountID As String
            Public Property LastUpdate As Long
        End Class
    End Class

    Public Class MsgAccountDetails
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountDetails)
        End Sub

        Public Property AccountID As String
        Public Property Account As String
        Public Property AccountName As String
        Public Property DisplayName As String
        Public Property Firm As String
        Public Property Enabled As AccountEnabled
        Public Property Deleted As Boolean
        Public Property Mode As AccountMode
        Public Property MaxClipSize As Integer
        Public Property MaxPosition As Integer
        Public Property MaxAccountPosition As Integer
        Public Property StrategyMaxClipSize As Integer
        Public Property StrategyMaxPosition As Integer
        Public Property PreTradeDisabled As Boolean
        Public Property PositionRollover As Boolean
        Public Property PLRollover As Boolean
        Public Property MinBalance As Decimal
        Public Property MarginPC As Integer
        Public Property OvernightMarginPC As Integer
        Public Property LossLimit As Decimal
        Public Property DayLossLimit As Decimal
        Public Property LossLimitPC As Integer
        Public Property DayLossLimitPC As Integer
        Public Property OrderRouting As Boolean
        Public Property ActiveTimeStart As String
        Public Property ActiveTimeStop As String
        Public Property WarningThresholdPL As Integer
        Public Property WarningThresholdLossLimit As Integer
        Public Property WarningThresholdMargin As Integer
        Public Property WideMarket As Integer
        Public Property PriceBanding As Integer
    End Class

    Public Class MsgAccountUpdate3
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountUpdate)
        End Sub

        Public Property AccountID As String
        Public Property Status As AccountStatus
        Public Property Balance As Decimal
        Public Property RPL As Decimal
        Public Property OvernightUPL As Decimal
        Public Property Margin As Decimal
        Public Property DayMargin As Decimal
        Public Property FullMargin As Decimal
        Public Property PreTradeMargin As Decimal
        Public Property FeesAndCommissions As Decimal
    End Class

    Public Class MsgAccountPosition2
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountPosition)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property Buys As Integer
        Public Property Sells As Integer
        Public Property WorkingBuys As Integer
        Public Property WorkingSells As Integer
        Public Property RPL As Decimal
        Public Property OvernightUPL As Decimal
        Public Property Margin As Decimal
        Public Property FeesAndCommissions As Decimal
        Public Property AverageOpen As Decimal
        Public Property TotalBuyFill As Decimal
        Public Property TotalSellFill As Decimal

        Public Function AverageOpenPrice(ByVal poConversion As Price.IMarketConversion) As Decimal
            Return AverageOpen
        End Function

        Public Function TotalBuyFillPrice(ByVal poConversion As Price.IMarketConversion) As Decimal
            Return TotalBuyFill
        End Function

        Public Function TotalSellFillPrice(ByVal poConversion As Price.IMarketConversion) As Decimal
            Return TotalSellFill
        End Function
    End Class

    ''' <summary> Ends the first download of an account after its subscription. </summary>
    Public Class MsgAccountSync
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountSync)
        End Sub

        Public Property AccountID As String
    End Class

    Public Class MsgAccountNotify
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountNotify)
        End Sub

        Public Property AccountID As String
        Public Property Text As String
        Public Property Important As Boolean
    End Class

    Public Class MsgAccountDayChange
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountDayChange)
        End Sub

        Public Property AccountID As String
        Public Property MarketID As String
        Public Property TradeDate As Date
    End Class

    Public Class MsgAccountCurrency
        Inherits Message

        Public Sub New()
            MyBase.New(MessageType.AccountCurrency)
        End Sub

        Public Property Currency As String
        ''' <summary> US dollars per one unit of the currency. </summary>
        Public Property RateToUSD As Decimal
    End Class

End Namespace
