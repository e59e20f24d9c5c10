''' <summary>
''' Holds a code, request ID and orders; each order nests its own item list, and both lists start
''' empty rather than Nothing.
''' </summary>
Public Class SmartLazadaOP_OrderAPI_GetMultipleOrderItems
    Property Code As String
    Property Data As New List(Of GetMultipleOrderItemsData)
    Property Request_ID As String


    Public Class GetMultipleOrderItemsData

        Property Order_Number As Long
        Property Order_ID As Long
        Property Order_Items As New List(Of SmartLazadaOP_OrderAPI_OrderItem)
    End Class


End Class
