' Carries the signing fields and one product id for a product-detail request.
Namespace TikTok.POCO
Public Class GetProductDetail_RequestParam

    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property product_id As Long

End Class
End Namespace
