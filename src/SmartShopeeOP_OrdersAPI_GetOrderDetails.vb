''' <summary>
''' Reply of the v1 order detail call (api/v1/orders/detail).
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_GetOrderDetails
    Public Property Orders As New List(Of SmartShopeeOP_OrdersAPI_GetOrderDetails_Orders)
End Class
