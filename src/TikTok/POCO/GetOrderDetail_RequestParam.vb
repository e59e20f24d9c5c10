Namespace TikTok.POCO
''' <summary>
''' Values of /api/orders/detail/query; timestamp and sign are filled by GetOrderDetailRequest.
''' </summary>
Public Class GetOrderDetail_RequestParam

    Public Property app_key As String
    Public Property access_token As String
    Public Property timestamp As Long
    Public Property sign As String
    Public Property order_id_list As List(Of String)

End Class
End Namespace
