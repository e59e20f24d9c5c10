Imports Newtonsoft.Json

''' <summary>
''' One order of /orders/get. Amounts and times stay the text Lazada sends; callers parse them.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetOrders_Orders
    ''' <summary>
    ''' Json.NET matches these names to the reply's keys without regard to case, so Order_ID reads
    ''' order_id. A property whose name differs from its key, like Update_At below, is filled only
    ''' through a JsonProperty.
    ''' </summary>
    Property Order_ID As String
    Property Order_Number As String
    Property Customer_First_Name As String
    Property Customer_Last_Name As String
    Property Payment_Method As String
    Property Remarks As String
    Property Delivery_Info As String
    Property Price As String
    Property Gift_Option As String
    Property Gift_Message As String
    Property Voucher_Code As String
    Property Voucher As String
    Property Shipping_Fee As String
    Property Created_At As String
    ''' <summary>
    ''' The reply calls it updated_at.
    ''' </summary>
    <JsonProperty("updated_at")> Property Update_At As String
    Property National_Registration_Number As String
    Property Items_Count As Integer
    Property Promised_Shipping_Times As String
    Property Extra_Attributes As String
    ''' <summary>
    ''' Starts as an empty list, so an order whose reply has no statuses key still gives a list to
    ''' loop over rather than Nothing.
    ''' </summary>
    Property Statuses As New List(Of String)
    ''' <summary>
    ''' Stays Nothing until the reply carries the address object. Billing and shipping share the
    ''' OrderAddress shape.
    ''' </summary>
    Property Address_Billing As OrderAddress
    Property Address_Shipping As OrderAddress

    Public Class OrderAddress
        Property First_Name As String
        Property Last_Name As String
        Property Phone As String
        Property Phone2 As String
        Property Address1 As String
        Property Address2 As String
        Property Address3 As String
        Property Address4 As String
        Property Address5 As String
        Property Customer_Email As String
        Property City As String
        Property Post_Code As String
        Property Country As String
    End Class
End Class
