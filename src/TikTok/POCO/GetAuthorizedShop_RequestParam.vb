' Holds app key, access token, timestamp and signature for an authorized-shop query.
Namespace TikTok.POCO

    Public Class GetAuthorizedShop_RequestParam
        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String
    End Class
End Namespace
