''' <summary>
''' One promotion activity (bundle or add-on deal) of a v1 payout, with its items.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Activity
    Public Property activity_id As Long
    Public Property activity_type As String
    Public Property original_price As String
    Public Property discounted_price As String
    Public Property items As New List(Of SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Items)
End Class
