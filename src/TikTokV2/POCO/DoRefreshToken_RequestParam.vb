' Carries app credentials and a refresh token for a token refresh request; grant_type defaults to
' refresh_token unless reassigned.
Namespace TikTokV2.POCO
Public Class DoRefreshToken_RequestParam

    Public Property app_key As String

    Public Property app_secret As String

    Public Property refresh_token As String
    ''' <summary>
    ''' Default: refresh_token
    ''' </summary>
    ''' <returns></returns>
    Public Property grant_type As String = "refresh_token"

End Class
End Namespace
