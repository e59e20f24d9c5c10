Namespace SmartShopee.V2.POCO
''' <summary>
''' Error body of a failed call ({error, message, request_id}), read from the reply kept by
''' ShopeeV2OPAPI_WebException.
''' </summary>
Public Class ShopeeErrorApi_POCO
    Inherits BaseShopeeV2ResponsePOCO
End Class
End Namespace
