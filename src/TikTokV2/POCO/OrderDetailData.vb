' Plain data classes that describe a batch of orders. OrderDetailData holds a list of OrderDetail,
' and each OrderDetail nests one PaymentInfo, one RecipientAddress and a list of LineItem, which
' in turn nest lists of their own. No member contains logic; every value is an auto-implemented
' property. The lowercase underscore names are kept exactly as written, so anything that binds
' data by name must use these spellings. Collections and nested objects start as Nothing, so
' callers must check them before iterating or dereferencing.
Namespace TikTokV2.POCO

    Public Class OrderDetailData
        ''' <summary>
        ''' Starts as Nothing until assigned, so a caller sees a missing list and an empty batch as
        ''' different states.
        ''' </summary>
        Property orders As List(Of OrderDetail)

        ''' <summary>
        ''' The classes are nested inside OrderDetailData, so outside code names them as
        ''' OrderDetailData.OrderDetail, OrderDetailData.LineItem and so on.
        ''' </summary>
        Public Class OrderDetail
            Property id As String
            Property cancellation_initiator As String
            ''' <summary>
            ''' This member, tracking_number and payment_method_name start as String.Empty, unlike
            ''' the other strings here. Reading them on a fresh instance yields "" rather than
            ''' Nothing, unless a later assignment stores Nothing.
            ''' </summary>
            Property shipping_provider As String = String.Empty
            Property shipping_provider_id As String = 0
            Property user_id As String
            Property status As String
            ''' <summary>
            ''' The time and SLA members in this class are 32-bit signed Integer, so they can hold
            ''' no value above 2,147,483,647.
            ''' </summary>
            Property rts_time As Integer
            Property payment As PaymentInfo
            Property recipient_address As RecipientAddress
            Property buyer_message As String
            Property create_time As Integer
            Property tracking_number As String = String.Empty
            Property cancel_reason As String
            Property rts_sla_time As Integer
            Property paid_time As Integer
            Property fulfillment_type As String
            Property seller_note As String
            Property tts_sla_time As Integer
            Property cancel_order_sla_time As Integer
            Property update_time As Integer
            Property delivery_type As String
            Property package_status As String
            Property is_sample_order As Boolean
            Property warehouse_id As String
            Property split_or_combine_tag As String
            Property has_updated_recipient_address As Boolean
            Property cpf As String
            Property delivery_option_id As String
            Property delivery_sla_time As Integer
            Property payment_method_name As String = String.Empty
            Property shipping_due_time As Integer
            ''' <summary>
            ''' Starts as Nothing until assigned. Each LineItem carries its own package_id,
            ''' package_status and tracking_number, so these values may differ between items of the
            ''' same order.
            ''' </summary>
            Property line_items As List(Of LineItem)
            Property shipping_type As String
            Property buyer_email As String
            Property delivery_time As Integer
            Property need_upload_invoice As String
            Property is_cod As Boolean
            Property request_cancel_time As Integer
            Property delivery_option_required_delivery_time As Integer
            Property delivery_option_name As String
            Property is_buyer_request_cancel As Boolean
            Property delivery_due_time As Integer
            Property collection_time As Integer
            Property is_on_hold_order As Boolean
            Property cancel_time As Integer
            Property is_replacement_order As Boolean
            Property replaced_order_id As String
            Property collection_due_time As Integer
            Property pick_up_cut_off_time As Integer
            Property fast_dispatch_sla_time As Integer
        End Class

        ''' <summary>
        ''' Every amount is kept as text, so it must be parsed, for example with Decimal.Parse and a
        ''' fixed culture, before totals or discounts can be computed.
        ''' </summary>
        Public Class PaymentInfo
            Property currency As String
            Property sub_total As String
            Property shipping_fee As String
            Property seller_discount As String
            Property platform_discount As String
            Property total_amount As String
            Property original_total_product_price As String
            Property original_shipping_fee As String
            Property shipping_fee_seller_discount As String
            Property shipping_fee_platform_discount As String
            Property tax As String
            Property small_order_fee As String
            Property shipping_fee_tax As String
            Property product_tax As String
            Property retail_delivery_fee As String
            Property buyer_service_fee As String
        End Class

        ''' <summary>
        ''' DistrictInfo has the same address_level_name, address_name and address_level fields as
        ''' this class. This means district_info can hold several such entries alongside the single
        ''' values stored here.
        ''' </summary>
        Public Class RecipientAddress
            Property full_address As String
            Property phone_number As String
            Property name As String
            Property first_name As String
            Property last_name As String
            Property region_code As String
            Property postal_code As String
            Property address_line2 As String
            Property address_line3 As String
            Property address_line4 As String
            Property district_info As List(Of DistrictInfo)
            Property address_level_name As String
            Property address_name As String
            Property address_level As String
            Property delivery_preferences As DeliveryPreferences
            Property address_detail As String
            Property address_line1 As String
        End Class

        Public Class DistrictInfo
            Property address_level_name As String
            Property address_name As String
            Property address_level As String
        End Class

        Public Class DeliveryPreferences
            Property drop_off_location As String
        End Class

        Public Class PackageDetail
            Property id As String
        End Class

        ''' <summary>
        ''' Tax appears twice: item_tax holds a list of ItemTax entries, while tax_type, tax_amount
        ''' and tax_rate also sit directly on the line item. Code that needs tax may have to read
        ''' both places.
        ''' </summary>
        Public Class LineItem
            Property id As String
            Property sku_id As String
            Property combined_listing_skus As List(Of CombinedListingSKU)
            Property product_id As String
            Property product_name As String
            Property sku_name As String
            Property sku_image As String
            ''' <summary>
            ''' Prices and discounts are strings, as in PaymentInfo, and must be parsed before
            ''' arithmetic.
            ''' </summary>
            Property original_price As String
            Property sale_price As String
            Property platform_discount As String
            Property display_status As String
            Property cancel_user As String
            Property sku_type As String
            Property seller_sku As String
            Property shipping_provider_id As String
            Property seller_discount As String
            Property currency As String
            Property package_id As String
            Property package_status As String
            Property rts_time As Integer
            Property item_tax As List(Of ItemTax)
            Property tax_type As String
            Property tax_amount As String
            Property tax_rate As String
            Property shipping_provider_name As String
            Property is_gift As Boolean
            Property cancel_reason As String
            Property small_order_fee As String
            Property retail_delivery_fee As String
            Property tracking_number As String
            Property buyer_service_fee As String
            ''' <summary>
            ''' quantity is an Integer while sale_price is text. For example, a line total for
            ''' quantity 3 needs sale_price parsed to a number first and then multiplied by 3.
            ''' </summary>
            Property quantity As Integer
        End Class

        ''' <summary>
        ''' Stores one SKU of a combined listing. Only sku_count is numeric; the ids and seller_sku
        ''' are strings.
        ''' </summary>
        Public Class CombinedListingSKU
            Property sku_id As String
            Property sku_count As Integer
            Property product_id As String
            Property seller_sku As String
        End Class

        ''' <summary>
        ''' Holds the same three fields as the flat tax members on LineItem. All three are text, so
        ''' tax_rate and tax_amount must be parsed before use.
        ''' </summary>
        Public Class ItemTax
            Property tax_type As String
            Property tax_amount As String
            Property tax_rate As String
        End Class
    End Class

End Namespace
