' Shapes the paged brand reply: data lists brands with their authorization and status text and a
' total_count. Its next_page_token matches the String field of the same name in
' GetProductBrands_RequestParam.
Namespace TikTokV2.POCO
Public Class GetProductBrands_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As ProductBrands_Data

    Public Class ProductBrands_Data
        Public Property brands As List(Of ProductBrands_List)
        Public Property total_count As Integer
        Public Property next_page_token As String
    End Class

    Public Class ProductBrands_List
        Public Property id As String
        Public Property name As String
        Public Property authorized_status As String
        Public Property is_t1_brand As Boolean
        Public Property brand_status As String
    End Class

End Class
End Namespace
