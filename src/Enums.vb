''' <summary> The Trader server type to connect to: the production system or a test environment. </summary>
Public Enum APIServerType
    Prod
    Test
End Enum

''' <summary> The side of an order or leg; its value is the sign of a volume. </summary>
Public Enum BuySell
    Undefined = 0
    Buy = 1
    Sell = -1
End Enum

Public Enum PriceType
    Market
    Limit
    StopMarket
    StopLimit
End Enum

Public Enum TimeType
    Normal
End Enum

''' <summary> Sent, AwaitingExchangeResponse and Working are the states of a working order. </summary>
Public Enum OrderStatus
    NotSet
    ''' <summary> Submitted by this client; the platform has not answered yet. </summary>
    Sent
    AwaitingExchangeResponse
    Working
    Finished
    Rejected
End Enum

''' <summary> What a connection carries. </summary>
Public Enum DriverMode
    RepertoireTT
    OrderRoute
    MarketData
    SDTrader
End Enum

''' <summary> What a chart-data request asks for: the trades, or one bar per market and trade date built from them. </summary>
Public Enum ChartDataType
    Trades
    Bars
End Enum

Public Enum MarketDataType
    RealTime
    EMINI
End Enum

Public Enum OrderSource
    API
End Enum

Public Enum DepthBuffer
    NoSubscription
    Small
    Normal
End Enum

Public Enum DepthLevels
    Undefined
    Level1
    Normal
    All
End Enum
