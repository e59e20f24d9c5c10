''' <summary>
''' Reply of /order/get: Data is one order, shaped as in /orders/get.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetOrder
    Property Data As SmartLazadaOP_OrderAPI_GetOrders_Orders
End Class
