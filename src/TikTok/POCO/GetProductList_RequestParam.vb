' Carries the signing fields and page-number paging for a product-list request, starting at page 1
' with 100 items per page.
Namespace TikTok.POCO
Public Class GetProductList_RequestParam

    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property page_number As Integer = 1
    Public Property page_size As Integer = 100

End Class
End Namespace
