' Plain data holders, one for an access token and one for a partner ID, key and key expiry time.
Namespace SmartShopee.V2.POCO
Public Class AccessTokenPayload
    Public Property accessToken As String
End Class
Public Class PartnerKeyPayload

    Public Property shopeePartnerID As String
    Public Property shopeePartnerKey As String
    Public Property shopeePartnerKeyExpireTime As DateTime

End Class
End Namespace
