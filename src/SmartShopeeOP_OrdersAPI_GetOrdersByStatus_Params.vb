''' <summary>
''' Body of the v1 orders-by-status call (api/v1/orders/get). SmartShopeeOPManager fills the
''' shop, time window and offset of each page.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_GetOrdersByStatus_Params
    Public Property order_status As String = "ALL"
    Public Property create_time_from As Long
    Public Property create_time_to As Long
    Public Property pagination_entries_per_page As Integer = 100
    Public Property pagination_offset As Integer

    Public Property partner_id As Long
    Public Property shopid As Long
    Public Property timestamp As Long
End Class
