' Holds the signed request fields plus shop_cipher and a product_id, typed Long, for one product's
' detail lookup.
Namespace TikTokV2.POCO
Public Class GetProductDetail_RequestParam
    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property product_id As Long
    Public Property shop_cipher As String
End Class
End Namespace
