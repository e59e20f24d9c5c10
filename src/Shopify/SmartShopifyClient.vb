' Categories for Shopify call errors, and a handler type that receives a store and its token
' result for persisting.
Namespace Shopify
Public Enum ShopifyErrorKind
    Transport
    Unauthorized
    Throttled
    QueryTooExpensive
    StoreUnavailable
    BadRequest
    ServerError
    UserErrors
    AccessDenied
End Enum

Public Delegate Sub ShopifyTokenPersistHandler(store As SmartShopifyStore, token As ShopifyTokenResult)
End Namespace
