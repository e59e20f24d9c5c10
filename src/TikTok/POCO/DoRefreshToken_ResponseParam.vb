Namespace TikTok.POCO
''' <summary>
''' Reply of /api/v2/token/refresh. data stays Nothing when the JSON has no data field.
''' </summary>
Public Class DoRefreshToken_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As RefreshTokenData

    ''' <summary>
    ''' Expiry values are Unix times as the service sends them.
    ''' </summary>
    Public Class RefreshTokenData
        Public Property access_token As String
        Public Property access_token_expire_in As Long
        Public Property refresh_token As String
        Public Property refresh_token_expire_in As Long
    End Class

End Class
End Namespace
