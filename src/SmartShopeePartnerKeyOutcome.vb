''' <summary>
''' Outcomes of a partner-key operation: Success, NotConfigured, or one of seven other failure
''' causes.
''' </summary>
Public Enum SmartShopeePartnerKeyOutcome
    Success
    NotConfigured
    TokenNotAccepted
    RateLimited
    GatewayNotReady
    NetworkError
    RequestRejected
    InvalidResponse
    UnexpectedStatus
End Enum
