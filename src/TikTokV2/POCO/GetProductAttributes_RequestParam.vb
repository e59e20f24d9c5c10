' Holds the app key, access token, timestamp and signature sent with a request; nothing here
' computes sign.
Namespace TikTokV2.POCO


    Public Class GetProductAttributes_RequestParam
        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String

    End Class

End Namespace
