' Describes the JSON reply for a single order so Newtonsoft can fill it. The outer class carries
' the response object, which holds the order's amounts, status, channel, recipient address and
' arrays of products, promotions and vouchers. Nested classes such as Product, with its warehouse
' and serial numbers, follow the reply's own nesting. The response, the channel and each product's
' warehouse are read through NullResponseDeserializerJsonConverter instead of the default reader.
Namespace CalteVanERP.POCO
Public Class GetOrderByID_ResponseParam
    Inherits BaseResponsePOCO

    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property order_id As Long
        ''' <summary>
        ''' Properties initialised to String.Empty keep that value when their key is missing from
        ''' the reply, so callers can read them without a Nothing check. Properties with no
        ''' initialiser, such as currency, stay Nothing in that case.
        ''' </summary>
        Public Property marketplace_order_id As String = String.Empty
        Public Property currency As String
        Public Property default_currency As String
        ''' <summary>
        ''' The exchange rate of currency against default_currency, as text.
        ''' </summary>
        Public Property currency_value As String
        ''' <summary>
        ''' Nothing when the reply has no such key (an order of another channel).
        ''' </summary>
        Public Property fulfilled_by_shopee As Boolean?
        ''' <summary>
        ''' Money amounts here and in Product arrive as text, and this class does not parse them.
        ''' Promotion totals, voucher discounts and tax are declared Decimal, so they are converted
        ''' while the reply is read.
        ''' </summary>
        Public Property total_amount As String
        Public Property order_status As String
        '	Installed
        ' CancelRequest
        '	Cancel
        ' Completed
        ' CannotContact
        '   ChatBuyer
        ' OnDelivery
        '	Verification
        '  Packaging
        ' Processing
        ' PaymentValidation
        ' Printed
        ' Received
        ' ReadyForPickupCSC
        ' ReadyToShip
        ' Replacement
        ' Return
        ' Shipping
        ' CancelProcess
        ' WaitingPayment
        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of Channel)))>
        Public Property channel As Channel
        Public Property shipping_carrier As String = String.Empty
        Public Property shipping_tracking As String = String.Empty
        Public Property payment_method As String = String.Empty
        Public Property shipping_fee As String
        Public Property comment As String = String.Empty
        ''' <summary>
        ''' order_time stays as the reply's text, and no date parsing happens here.
        ''' </summary>
        Public Property order_time As String
        Public Property buyer_name As String = String.Empty
        ''' <summary>
        ''' recipient_address is a plain nested object with no converter, so it is Nothing when its
        ''' key is absent.
        ''' </summary>
        Public Property recipient_address As Recipient_Address
        ''' <summary>
        ''' These arrays have no initialiser, so each one is Nothing when its key is absent and must
        ''' be checked before looping over it.
        ''' </summary>
        Public Property products As Product()
        Public Property promotion_info As Promotion_Info()
        Public Property voucher_orders As Voucher_Orders()
        Public Property invoice_no As String = String.Empty
        Public Property tax As Decimal
    End Class
    ''' <summary>
    ''' Each channel property falls back to 0 or an empty string when the reply leaves its key out.
    ''' </summary>
    Public Class Channel
        Public Property channel_id As Integer = 0 'The id of the product channel
        Public Property channel_type As String = String.Empty 'The type of the product channel
        Public Property channel_name As String = String.Empty 'The name of the product channel
        Public Property channel_country As String = String.Empty 'The country name of the product channel
    End Class
    Public Class Recipient_Address
        Public Property name As String = String.Empty
        Public Property telephone As String = String.Empty
        Public Property address1 As String = String.Empty
        Public Property address2 As String = String.Empty
        Public Property city As String = String.Empty
        Public Property postal_code As String = String.Empty
        Public Property state As String = String.Empty
        Public Property country As String = String.Empty
        Public Property country_code As String = String.Empty
    End Class
    Public Class Product
        Public Property product_name As String
        Public Property product_sku As String
        Public Property quantity_purchased As Integer
        Public Property price As String
        Public Property total As String
        Public Property item_id As Long = 0
        Public Property isku As String = String.Empty
        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of Warehouse)))>
        Public Property warehouse As Warehouse
        Public Property product_serial_number As Product_Serial_Number()
        ''' <summary>
        ''' is_kit is kept as text and is not turned into a Boolean here.
        ''' </summary>
        Public Property is_kit As String
    End Class
    Public Class Warehouse
        Public Property warehouse_id As Integer
        Public Property warehouse_name As String
    End Class
    ''' <summary>
    ''' Each serial entry carries its own item_id and item_parent_id as numbers next to the serial
    ''' text.
    ''' </summary>
    Public Class Product_Serial_Number
        Public Property item_id As Long
        Public Property item_parent_id As Long
        Public Property serial_number As String
    End Class
    Public Class Kit_Items
        Public Property item_name As String
        Public Property isku As String
        Public Property item_quantity As Integer
    End Class

    Public Class Promotion_Info
        Public Property code As String
        Public Property title As String
        Public Property total As Decimal
    End Class
    ''' <summary>
    ''' Each voucher entry gives its code together with its discount as a Decimal.
    ''' </summary>
    Public Class Voucher_Orders
        Public Property discount_amount As Decimal
        Public Property voucher_code As String
    End Class
End Class
End Namespace
