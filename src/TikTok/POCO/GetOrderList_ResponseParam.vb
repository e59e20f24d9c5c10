' Maps an order-list response, where data holds the paging state (more, next_cursor, total) and a
' list of orders, each with its id, status and update time.
Namespace TikTok.POCO
Public Class GetOrderList_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As Order

    Public Class Order
        Public Property more As Boolean
        Public Property next_cursor As String
        Public Property total As Integer
        ''' <summary>
        ''' Has no initializer, so it stays Nothing whenever it is not set.
        ''' </summary>
        Public Property order_list As List(Of OrderList)
    End Class

    Public Class OrderList
        Public Property order_id As Long
        Public Property order_status As Integer
        Public Property update_time As Long
    End Class

End Class

End Namespace
