Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/product/get_model_list: the variations (models) of one item.
''' </summary>
Public Class Product_GetModelList_Response
    Inherits BaseShopeeV2ResponsePOCO

    ''' <summary>
    ''' Stays Nothing without a response object. model inside it is an array that can also be
    ''' Nothing.
    ''' </summary>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property model As Models()

        ''' <summary>
        ''' Nested inside ResponseResult, so its full name is
        ''' Product_GetModelList_Response.ResponseResult.Models.
        ''' </summary>
        Public Class Models
            Public Property model_id As ULong
            Public Property model_sku As String
            Public Property model_name As String
            Public Property promotion_id As Long
            Public Property price_info As Price_Info()
            Public Property stock_info_v2 As Stock_Info_V2
            Public Property pre_order As Pre_Order
        End Class
    End Class

    ''' <summary>
    ''' Separate from the Price_Info of Product_GetItemBaseInfo_Response, because the enclosing
    ''' classes keep the two names apart. This one has no currency field.
    ''' </summary>
    Public Class Price_Info
        Public Property original_price As Decimal
        Public Property current_price As Decimal
        Public Property inflated_price_of_original_price As Decimal
        Public Property inflated_price_of_current_price As Decimal
    End Class

    ''' <summary>
    ''' summary_info holds totals for the model, while seller_stock splits stock by location_id.
    ''' Either part is Nothing when the reply omits it.
    ''' </summary>
    Public Class Stock_Info_V2
        Public Property summary_info As Summary_Info
        Public Property seller_stock As Seller_Stock()
    End Class

    Public Class Summary_Info
        Public Property total_reserved_stock As Integer
        Public Property total_available_stock As Integer
    End Class

    Public Class Seller_Stock
        Public Property location_id As String
        Public Property stock As Integer
    End Class

    ''' <summary>
    ''' Both fields read as False and 0 when the reply leaves them out.
    ''' </summary>
    Public Class Pre_Order
        Public Property is_pre_order As Boolean
        Public Property days_to_ship As Integer
    End Class
End Class
End Namespace
