Imports Newtonsoft.Json

''' <summary>
''' One order of the v1 orders-by-status call. Update_Time is Unix seconds, Nothing when not sent.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_Orders
    <JsonProperty("ordersn")> Public Property OrderSN As String
    Public Property Order_Status As String
    Public Property Update_Time As Long?
End Class
