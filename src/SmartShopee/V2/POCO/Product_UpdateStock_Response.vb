Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/product/update_stock: the models whose stock was taken and those refused.
''' </summary>
Public Class Product_UpdateStock_Response
    Inherits BaseShopeeV2ResponsePOCO

    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property success_list As Success_List()
        Public Property failure_list As Failure_List()
    End Class

    Public Class Success_List
        Public Property model_id As ULong
        Public Property location_id As String
        Public Property stock As Integer
    End Class

    Public Class Failure_List
        Public Property model_id As ULong
        Public Property failed_reason As String
    End Class
End Class
End Namespace
