''' <summary>
''' Reply of the v1 escrow detail call (api/v1/orders/my_income).
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails
    Public Property order As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders
End Class
