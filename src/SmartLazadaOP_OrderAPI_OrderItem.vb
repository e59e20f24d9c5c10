Imports Newtonsoft.Json

''' <summary>
''' One order item of /order/items/get and /orders/items/get. Amounts and times stay the text
''' Lazada sends; callers parse them or send 0 for an empty one.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_OrderItem
    ''' <summary>
    ''' Json.NET matches each name to its key without regard to case, so Order_Item_ID reads
    ''' order_item_id. This property and Is_Digital are the only numeric ones, so a value that is
    ''' not a number in either fails the whole item's read.
    ''' </summary>
    Property Order_Item_ID As Long
    Property Order_ID As String
    Property Shop_ID As String
    Property Name As String
    Property SKU As String
    Property Sku_ID As String
    Property Shop_SKU As String
    Property Shipping_Type As String
    Property Item_Price As String
    Property Paid_Price As String
    Property Currency As String
    ''' <summary>
    ''' The reply calls it wallet_credits.
    ''' </summary>
    <JsonProperty("wallet_credits")> Property Waller_Credits As String
    Property Tax_Amount As String
    Property Shipping_Amount As String
    Property Shipping_Service_Cost As String
    Property Voucher_Amount As String
    Property Voucher_Code As String
    Property Voucher_Seller As String
    Property Voucher_Platform As String
    Property Voucher_Seller_LPI As String
    Property Voucher_Platform_LPI As String
    Property Voucher_Code_Seller As String
    Property Voucher_Code_Platform As String
    ''' <summary>
    ''' Each item has one Status, while the order carries a Statuses list.
    ''' </summary>
    Property Status As String
    Property Shipment_Provider As String
    Property Is_Digital As Integer
    Property Digital_Delivery_Info As String
    Property Tracking_Code As String
    Property Tracking_Code_Pre As String
    Property Reason As String
    Property Reason_Detail As String
    Property Purchase_Order_ID As String
    Property Purchase_Order_Number As String
    Property Package_ID As String
    ''' <summary>
    ''' Singular here to match promised_shipping_time; the order's field is Promised_Shipping_Times.
    ''' </summary>
    Property Promised_Shipping_Time As String
    Property Extra_Attributes As String
    Property Shipping_Provider_Type As String
    ''' <summary>
    ''' Created_At and Updated_At match their keys directly, unlike the order object's Update_At,
    ''' which needs a JsonProperty.
    ''' </summary>
    Property Created_At As String
    Property Updated_At As String
    Property Return_Status As String
    Property Product_Main_Image As String
    Property Variation As String
    Property Product_Detail_URL As String
    Property Invoice_Number As String
    Property Warehouse_Code As String
End Class
