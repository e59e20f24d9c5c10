Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/order/get_order_detail. Times are Unix seconds; fields left out of
''' response_optional_fields stay at their defaults.
''' </summary>
Public Class Order_GetOrderDetail_Response
    Inherits BaseShopeeV2ResponsePOCO

    ''' <summary>
    ''' Has no initializer, so it stays Nothing when the reply has no response object. Check it
    ''' before reading order_list, an array that can also be Nothing.
    ''' </summary>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property order_list As Order_List()
    End Class

    ''' <summary>
    ''' One order. Money fields are Decimal and flags are Boolean, so a field left out reads as 0 or
    ''' False, which cannot be told apart from a real zero or false.
    ''' </summary>
    Public Class Order_List
        Public Property order_sn As String
        Public Property order_status As String
        Public Property region As String
        Public Property currency As String
        Public Property cod As Boolean
        Public Property total_amount As Decimal
        Public Property estimated_shipping_fee As Decimal
        Public Property actual_shipping_fee As Decimal
        Public Property days_to_ship As Integer
        Public Property shipping_carrier As String
        Public Property payment_method As String
        Public Property goods_to_declare As Boolean
        Public Property message_to_seller As String
        Public Property note As String
        Public Property note_update_time As Long
        Public Property create_time As Long
        Public Property update_time As Long
        Public Property pay_time As Long
        ''' <summary>
        ''' A nested object, Nothing unless the reply includes it, so check it before reading the
        ''' address parts.
        ''' </summary>
        Public Property recipient_address As Recipient_Address
        ''' <summary>
        ''' Array of order lines. It is Nothing when absent, so a loop over it needs a check first.
        ''' </summary>
        Public Property item_list As Item()
    End Class

    Public Class Recipient_Address
        Public Property name As String
        Public Property phone As String
        Public Property town As String
        Public Property district As String
        Public Property city As String
        Public Property state As String
        Public Property region As String
        Public Property zipcode As String
        Public Property full_address As String
    End Class

    ''' <summary>
    ''' One order line. item_id and model_id are ULong, so ids up to 18,446,744,073,709,551,615 fit
    ''' without a sign. A missing promotion_id reads as 0.
    ''' </summary>
    Public Class Item
        Public Property item_id As ULong
        Public Property item_name As String
        Public Property item_sku As String
        Public Property model_id As ULong
        Public Property model_name As String
        Public Property model_sku As String
        Public Property model_quantity_purchased As Integer
        Public Property model_original_price As Decimal
        Public Property model_discounted_price As Decimal
        Public Property wholesale As Boolean
        Public Property promotion_id As Long
        Public Property promotion_type As String
    End Class
End Class
End Namespace
