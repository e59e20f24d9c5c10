Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One Magento sales order as the orders search returns it. Property names are the reply's key
''' names. Amounts are Decimal; flags Magento sends as 0/1 are Integer.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order
    ''' <summary>
    ''' entity_id is the order's numeric key, and increment_id is its order number, kept as text.
    ''' </summary>
    Public Property entity_id As Long
    Public Property increment_id As String
    Public Property quote_id As Long
    Public Property store_id As Integer
    Public Property store_name As String
    Public Property state As String
    Public Property status As String
    Public Property protect_code As String
    Public Property remote_ip As String
    ''' <summary>
    ''' Kept as the text the reply sends. SmartMagentoManager's orders search filters on created_at,
    ''' so this value decides which date range an order falls in.
    ''' </summary>
    Public Property created_at As String
    Public Property updated_at As String
    Public Property applied_rule_ids As String
    Public Property coupon_code As String
    Public Property is_virtual As Integer
    Public Property base_currency_code As String
    Public Property global_currency_code As String
    Public Property order_currency_code As String
    Public Property store_currency_code As String
    ''' <summary>
    ''' Amounts prefixed base_ are in base_currency_code and the others in order_currency_code;
    ''' base_to_order_rate links them. For example, a base_grand_total of 100 at a rate of 1.5 gives
    ''' a grand_total of 150.
    ''' </summary>
    Public Property base_to_global_rate As Decimal
    Public Property base_to_order_rate As Decimal
    Public Property store_to_base_rate As Decimal
    Public Property store_to_order_rate As Decimal
    Public Property base_discount_amount As Decimal
    Public Property base_discount_tax_compensation_amount As Decimal
    Public Property base_grand_total As Decimal
    Public Property base_shipping_amount As Decimal
    Public Property base_shipping_discount_amount As Decimal
    ''' <summary>
    ''' Spelled amnt because that is the reply's key. With the full word the value would not be
    ''' matched and would stay 0.
    ''' </summary>
    Public Property base_shipping_discount_tax_compensation_amnt As Decimal
    Public Property base_shipping_incl_tax As Decimal
    Public Property base_shipping_tax_amount As Decimal
    Public Property discount_amount As Decimal
    Public Property discount_description As String
    Public Property discount_tax_compensation_amount As Decimal
    Public Property grand_total As Decimal
    Public Property shipping_description As String
    Public Property shipping_discount_amount As Decimal
    Public Property shipping_discount_tax_compensation_amount As Decimal
    Public Property shipping_incl_tax As Decimal
    Public Property shipping_tax_amount As Decimal
    Public Property subtotal As Decimal
    Public Property subtotal_incl_tax As Decimal
    Public Property tax_amount As Decimal
    Public Property total_due As Decimal
    Public Property total_item_count As Integer
    ''' <summary>
    ''' Decimal rather than Integer, because quantities can be fractional when an item's
    ''' is_qty_decimal is 1.
    ''' </summary>
    Public Property total_qty_ordered As Decimal
    Public Property weight As Decimal
    Public Property billing_address_id As Long
    Public Property customer_id As Long
    Public Property customer_group_id As Integer
    Public Property customer_email As String
    Public Property customer_firstname As String
    Public Property customer_lastname As String
    Public Property customer_is_guest As Integer
    Public Property customer_note_notify As Integer
    ''' <summary>
    ''' The four nested objects start filled, so an order whose reply lacks one still has an empty
    ''' object. GetOrders also ignores JSON nulls, so a null in the reply keeps the empty object
    ''' too.
    ''' </summary>
    Public Property billing_address As New SmartMagento_OrderAPI_GetOrders_Order_BillingAddress
    Public Property payment As New SmartMagento_OrderAPI_GetOrders_Order_Payment
    Public Property items As New List(Of SmartMagento_OrderAPI_GetOrders_Order_Items)
    Public Property extension_attributes As New SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes
End Class

Public Class SmartMagento_OrderAPI_GetOrders_Order_BillingAddress
    Public Property entity_id As Long
    Public Property parent_id As Long
    Public Property customer_address_id As Long
    Public Property address_type As String
    Public Property firstname As String
    Public Property lastname As String
    Public Property email As String
    Public Property telephone As String
    ''' <summary>
    ''' One entry per street line of the address.
    ''' </summary>
    Public Property street As New List(Of String)
    Public Property city As String
    Public Property postcode As String
    Public Property region As String
    Public Property region_code As String
    Public Property country_id As String
End Class

Public Class SmartMagento_OrderAPI_GetOrders_Order_Payment
    Public Property entity_id As Long
    Public Property parent_id As Long
    Public Property method As String
    Public Property last_trans_id As String
    Public Property amount_ordered As Decimal
    Public Property base_amount_ordered As Decimal
    Public Property base_shipping_amount As Decimal
    Public Property shipping_amount As Decimal
    Public Property cc_exp_year As String
    Public Property cc_last4 As String
    Public Property cc_ss_start_month As String
    Public Property cc_ss_start_year As String
    ''' <summary>Each entry is a JSON text of the payment gateway's details.</summary>
    Public Property additional_information As New List(Of String)
End Class

''' <summary>
''' The gateway details held in one payment.additional_information entry.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order_Payment_AdditionalInformation
    ''' <summary>
    ''' Starts empty, so a gateway entry without AuthCode still gives an empty string rather than
    ''' Nothing.
    ''' </summary>
    Public Property AuthCode As String = String.Empty
End Class

''' <summary>
''' One line of the order. Its price and row amounts come in base_ and order-currency pairs, as on
''' the order.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order_Items
    Public Property item_id As Long
    Public Property order_id As Long
    Public Property quote_item_id As Long
    Public Property store_id As Integer
    Public Property product_id As Long
    Public Property product_type As String
    Public Property sku As String
    Public Property name As String
    Public Property applied_rule_ids As String
    Public Property is_virtual As Integer
    Public Property is_qty_decimal As Integer
    Public Property no_discount As Integer
    Public Property free_shipping As Integer
    ''' <summary>
    ''' qty_ordered is the quantity bought. qty_invoiced, qty_shipped, qty_refunded and qty_canceled
    ''' count what has since happened to that quantity.
    ''' </summary>
    Public Property qty_ordered As Decimal
    Public Property qty_invoiced As Decimal
    Public Property qty_shipped As Decimal
    Public Property qty_refunded As Decimal
    Public Property qty_canceled As Decimal
    Public Property price As Decimal
    Public Property base_price As Decimal
    Public Property original_price As Decimal
    Public Property base_original_price As Decimal
    Public Property price_incl_tax As Decimal
    Public Property base_price_incl_tax As Decimal
    Public Property row_total As Decimal
    Public Property base_row_total As Decimal
    Public Property row_total_incl_tax As Decimal
    Public Property base_row_total_incl_tax As Decimal
    Public Property row_invoiced As Decimal
    Public Property base_row_invoiced As Decimal
    Public Property amount_refunded As Decimal
    Public Property base_amount_refunded As Decimal
    Public Property discount_amount As Decimal
    Public Property base_discount_amount As Decimal
    Public Property discount_percent As Decimal
    Public Property base_discount_tax_compensation_amount As Decimal
    Public Property discount_tax_compensation_canceled As Decimal
    Public Property tax_amount As Decimal
    Public Property base_tax_amount As Decimal
    Public Property tax_percent As Decimal
    Public Property tax_canceled As Decimal
    Public Property weight As Decimal
    Public Property row_weight As Decimal
End Class

''' <summary>
''' The store's own order attributes: the member's points and wallet, the O2O pick-up, the
''' vouchers (each a JSON text) and the CRM points record.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes
    ''' <summary>
    ''' caring_member_id and pick_up_store_id start empty, so a reply without them, or with null
    ''' under GetOrders' settings, still gives a string. collection_code and o2o_type stay Nothing
    ''' in that case.
    ''' </summary>
    Public Property caring_member_id As String = String.Empty
    Public Property caring_points_applied As Decimal
    Public Property caring_wallets_applied As Decimal
    Public Property collection_code As String
    Public Property o2o_type As String
    Public Property pick_up_store_id As String = String.Empty
    ''' <summary>
    ''' Not created up front, so it is Nothing when the reply has no voucher_list. Each entry stays
    ''' a JSON text for the caller to read.
    ''' </summary>
    Public Property voucher_list As List(Of String)
    ''' <summary>Sent as a JSON text; read into its object here.</summary>
    <JsonConverter(GetType(SmartMagento_JsonTextObjectConverter))>
    Public Property crm_point_json As SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_CRM
End Class

''' <summary>
''' The fields of one voucher. Json.NET matches approvalNo or AcStockID to their keys without regard
''' to case.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_VoucherList
    Public Property id As String
    Public Property code As String
    Public Property amount As Decimal
    Public Property approvalNo As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property BonusBuyNumber As String
End Class

''' <summary>
''' Filled by SmartMagento_JsonTextObjectConverter from crm_point_json. x_multiplier and order_date
''' stay text, while amount and ppoints are Decimal, so a non-numeric amount fails the whole read.
''' </summary>
Public Class SmartMagento_OrderAPI_GetOrders_Order_ExtensionAttributes_CRM
    Public Property incard_user_id As String
    Public Property card_number As String
    Public Property mobile_number As String
    Public Property x_multiplier As String
    Public Property invoice_no As String
    Public Property order_date As String
    Public Property amount As Decimal
    Public Property ppoints As Decimal
    Public Property product As New List(Of String)
End Class

''' <summary>
''' Reads an object that arrives either as a JSON object or as a JSON text holding one; an empty
''' text or null gives Nothing.
''' </summary>
Public Class SmartMagento_JsonTextObjectConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Returns True for any class, but the converter is attached only through the attribute on
    ''' crm_point_json, so that is where it runs.
    ''' </summary>
    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType.IsClass
    End Function

    ''' <summary>
    ''' Loads the whole value first, then unwraps text. A JSON object goes straight to ToObject, and
    ''' a text such as {"amount":5} is parsed and then read, giving amount 5. Null or blank text
    ''' gives Nothing.
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim myToken As JToken = JToken.Load(reader)
        If myToken.Type = JTokenType.Null Then Return Nothing
        If myToken.Type = JTokenType.String Then
            Dim strText As String = myToken.ToString()
            If String.IsNullOrWhiteSpace(strText) Then Return Nothing
            ' Text that is not valid JSON throws here, and the exception leaves the whole
            ' deserialize, so GetOrders catches it and returns False.
            myToken = JToken.Parse(strText)
        End If
        ' Passing the serializer keeps the caller's settings, such as ignoring nulls and unknown
        ' keys, for the inner object.
        Return myToken.ToObject(objectType, serializer)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        serializer.Serialize(writer, value)
    End Sub

    ''' <summary>
    ''' False, so Json.NET never calls WriteJson and writes the property with its default handling.
    ''' Serializing an order therefore gives crm_point_json as an object, not as the text the reply
    ''' sent.
    ''' </summary>
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property
End Class
