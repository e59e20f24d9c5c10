Namespace TikTok.POCO
''' <summary>
''' Reply of /api/orders/detail/query: data.order_list holds one entry per order asked for. Times
''' are Unix milliseconds; payment amounts come as text.
''' </summary>
Public Class GetOrderDetail_ResponseParam
    Inherits BaseResponsePOCO

    ''' <summary>
    ''' data has no initializer, so it is Nothing until a reply sets it, and readers should test it
    ''' before going deeper.
    ''' </summary>
    Public Property data As OrderDetail_Data

    Public Class OrderDetail_Data
        ''' <summary>
        ''' order_list is also Nothing until set, not an empty list, so looping over it without a
        ''' check can throw.
        ''' </summary>
        Public Property order_list As List(Of OrderDetail)
    End Class

    Public Class OrderDetail
        Public Property buyer_message As String
        Public Property buyer_uid As String
        Public Property cancel_order_sla As Long
        Public Property cancel_reason As String
        Public Property cancel_user As String
        ''' <summary>
        ''' Status and type values are kept as raw integers. No enum or mapping is applied in this
        ''' class, so their meaning lies with the code that reads them.
        ''' </summary>
        Public Property cod_risk_type As Integer
        Public Property create_time As Long
        Public Property delivery_option As String
        Public Property delivery_option_description As String
        Public Property delivery_option_id As String
        Public Property delivery_option_type As Integer
        Public Property ext_status As Integer
        Public Property fulfillment_type As Integer
        ''' <summary>
        ''' A missing is_cod reads as False, the Boolean default, which cannot be told apart from an
        ''' order that is not cash on delivery.
        ''' </summary>
        Public Property is_cod As Boolean
        Public Property order_status As Integer
        ''' <summary>
        ''' payment_info and recipient_address are nested objects with no initializer, and each is
        ''' Nothing when the reply leaves it out.
        ''' </summary>
        Public Property payment_info As PaymentInfo
        Public Property payment_method As String
        Public Property payment_method_name As String
        Public Property payment_method_type As Integer
        ''' <summary>
        ''' This flag is an Integer rather than a Boolean, so it is compared as a number.
        ''' </summary>
        Public Property receiver_address_updated As Integer
        Public Property recipient_address As RecipientAddress
        Public Property rts_sla As Long
        Public Property shipping_provider As String
        Public Property shipping_provider_id As String
        Public Property tracking_number As String
        Public Property tts_sla As Long
        Public Property update_time As Long
        Public Property warehouse_id As String
        ''' <summary>
        ''' item_list, like order_list, is Nothing until set.
        ''' </summary>
        Public Property item_list As List(Of OrderItem)
    End Class

    ''' <summary>
    ''' Every amount here is a String, unlike the Decimal sku prices in OrderItem. Adding payment
    ''' totals to item prices therefore needs a parse first, and an absent amount is Nothing rather
    ''' than zero.
    ''' </summary>
    Public Class PaymentInfo
        Public Property currency As String
        Public Property original_shipping_fee As String
        Public Property original_total_product_price As String
        Public Property platform_discount As String
        Public Property seller_discount As String
        Public Property shipping_fee As String
        Public Property shipping_fee_platform_discount As String
        Public Property shipping_fee_seller_discount As String
        Public Property sub_total As String
        Public Property taxes As String
        Public Property total_amount As String
    End Class

    Public Class RecipientAddress
        Public Property address_detail As String
        ''' <summary>
        ''' address_line_list is Nothing until set, separate from the single-string fields around
        ''' it.
        ''' </summary>
        Public Property address_line_list As List(Of String)
        Public Property city As String
        Public Property district As String
        Public Property full_address As String
        Public Property name As String
        Public Property phone As String
        Public Property region As String
        Public Property region_code As String
        Public Property state As String
        Public Property town As String
        Public Property zipcode As String
    End Class

    ''' <summary>
    ''' quantity is an Integer and the sku prices are Decimal, so a missing number reads as 0.
    ''' </summary>
    Public Class OrderItem
        Public Property product_id As String
        Public Property product_name As String
        Public Property quantity As Integer
        Public Property seller_sku As String
        Public Property sku_cancel_reason As String
        Public Property sku_cancel_user As String
        Public Property sku_display_status As Integer
        Public Property sku_ext_status As Integer
        Public Property sku_id As String
        Public Property sku_image As String
        Public Property sku_name As String
        ''' <summary>
        ''' Because of this, a missing price and a real price of zero look the same.
        ''' </summary>
        Public Property sku_original_price As Decimal
        Public Property sku_platform_discount As Decimal
        Public Property sku_platform_discount_total As Decimal
        Public Property sku_sale_price As Decimal
        Public Property sku_seller_discount As Decimal
        Public Property sku_type As Integer
    End Class

End Class
End Namespace
