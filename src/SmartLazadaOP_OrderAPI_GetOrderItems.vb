''' <summary>
''' Holds a code, request ID and an order-item list that starts empty.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetOrderItems
    Property Code As String
    Property Data As New List(Of SmartLazadaOP_OrderAPI_OrderItem)
    Property Request_ID As String
End Class
