' Response shape for a token refresh: the inherited code, message and request_id, plus a nested
' data object holding the new tokens, their expiry values and seller details.
Namespace TikTokV2.POCO
Public Class DoRefreshToken_ResponseParam
    Inherits BaseResponsePOCO


#Region "支持返回資料結構"
    Public Property data As RefreshTokenData
#End Region

#Region "子類 - data"
    Public Class RefreshTokenData

        Public Property access_token As String
        Public Property access_token_expire_in As Long
        Public Property refresh_token As String
        Public Property refresh_token_expire_in As Long
        Public Property open_id As String
        Public Property seller_name As String
        Public Property seller_base_region As String
        Public Property user_type As Integer

    End Class
#End Region

End Class
End Namespace
