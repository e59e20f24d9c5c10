''' <summary>
''' One page of the v1 orders-by-status call; More tells whether another page follows.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_GetOrdersByStatus
    Public Property Orders As New List(Of SmartShopeeOP_OrdersAPI_Orders)
    Public Property More As Boolean
End Class
