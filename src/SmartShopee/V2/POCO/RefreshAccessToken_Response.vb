Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/auth/access_token/get: the same token fields as the first token request.
''' expire_in is in seconds.
''' </summary>
Public Class RefreshAccessToken_Response
    Inherits GetAccessToken_Response
End Class
End Namespace
