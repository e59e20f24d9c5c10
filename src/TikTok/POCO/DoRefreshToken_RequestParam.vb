' Holds the request fields for refreshing a TikTok access token; grant_type defaults to
' refresh_token.
Namespace TikTok.POCO
Public Class DoRefreshToken_RequestParam

    Public Property app_key As String
    Public Property app_secret As String
    Public Property refresh_token As String
    Public Property grant_type As String = "refresh_token"

End Class
End Namespace
