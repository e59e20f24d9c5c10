''' <summary>
''' Reply of /orders/get: Data.Count is the number of orders on this page, Data.Orders the orders.
''' An error reply has no data: Data stays empty (Count 0), so GetOrders_CreatedByDate reads it as
''' an error.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetOrders
    Property Data As New GetOrdersData

    Public Class GetOrdersData
        Property Count As Integer
        Property Orders As New List(Of SmartLazadaOP_OrderAPI_GetOrders_Orders)
    End Class
End Class
