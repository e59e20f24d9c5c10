''' <summary>
''' Reply of /orders/get: Data.Count is the number of orders on this page, Data.Orders the orders.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetOrders
    Property Data As GetOrdersData

    Public Class GetOrdersData
        Property Count As Integer
        Property Orders As New List(Of SmartLazadaOP_OrderAPI_GetOrders_Orders)
    End Class
End Class
