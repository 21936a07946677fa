' Stand-in for the maker's shared definitions library: the enums that the message classes and the
' library both use. Only the members that the library's code names are declared.
Namespace T4

    Public Enum ActivationType
        Unknown
        None
        Immediate
        Contingent
        Recovery
        AllBiddersTouched
    End Enum

    Public Enum StrategyType
        None
    End Enum

    Public Enum ContractType
        FUTURE
        OPTION_
        BettingExchange
        BettingSpread
        Binary
    End Enum

    Public Enum CategoryType
        None
    End Enum

    Public Enum LoginResult
        Success
        InvalidAppLicense
        NewVersionRequired
        ServerDisconnected
        Disconnected
        TwoFactorAuthentication
    End Enum

    Public Enum ApplicationType
        Manual
        Automated
        T4
    End Enum

    Public Enum PrimaryUserType
        No
        Yes
    End Enum

    Public Enum OrderLink
        None = 0
        OneCancelsOther = 1
        OneTriggersOther = 2
        OneTriggerOtherCancelsOther = 3
        OneTriggersOthers = 4
        OneCancelsOthers = 5
    End Enum

    Public Enum ResponsePending
        None
    End Enum

    Public Enum OrderChange
        None
    End Enum

    Public Enum UDSStatus
        None
    End Enum

    Public Enum Application
        General
    End Enum

End Namespace

Namespace T4.Definitions

    Public Enum AccountStatus
        NotInitialized
        NotAccessible
        ' An account the platform serves as usual.
        Active
    End Enum

    Public Enum AccountEnabled
        None
    End Enum

    Public Enum AccountMode
        None
    End Enum

    Public Enum AccountBuffer
        None
        Updates
    End Enum

End Namespace
