Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/order/get_order_list: one page of order numbers; more tells whether another
''' page follows.
''' </summary>
Public Class Order_GetOrderList_Response
    Inherits BaseShopeeV2ResponsePOCO

    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property more As Boolean
        Public Property next_cursor As String
        Public Property order_list As Order_List()
    End Class

    Public Class Order_List
        Public Property order_sn As String
    End Class
End Class
End Namespace
