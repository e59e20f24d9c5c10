' Holds only the credential, timestamp and signature fields of a category request.
Namespace TikTokV2.POCO
Public Class GetProductCategories_RequestParam
    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
End Class
End Namespace
