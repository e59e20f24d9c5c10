' Models the create-product reply: on top of BaseResponsePOCO it carries data with the new
' product_id and per-SKU ids, plus a list of code and message errors. SkuInfo echoes outer_sku_id
' and seller_sku from the request, so callers can match returned ids back to the SKUs they
' submitted.
Imports System.Collections.Generic

Namespace TikTokV2.POCO


    Public Class CreateProduct_ResponseParam
        Inherits BaseResponsePOCO
        Public Property data As ResponseData
        Public Property errors As List(Of ApiError) ' Danh sách các lỗi

        Public Class ResponseData
            Public Property product_id As String
            Public Property skus As List(Of SkuInfo)
        End Class

        Public Class SkuInfo
            Public Property id As String
            Public Property outer_sku_id As String
            Public Property sales_attributes As List(Of SalesAttributeInfo)
            Public Property seller_sku As String
        End Class

        Public Class SalesAttributeInfo
            Public Property attribute_id As String
            Public Property value_id As String
        End Class

        Public Class ApiError
            Public Property code As Integer
            Public Property message As String
        End Class

    End Class

End Namespace
