Namespace TikTok.POCO
''' <summary>
''' Query values for trading an auth_code for tokens; grant_type is preset.
''' </summary>
Public Class GetAccessToken_RequestParam

    Public Property app_key As String
    Public Property app_secret As String
    Public Property auth_code As String
    Public Property grant_type As String = "authorized_code"

End Class
End Namespace
