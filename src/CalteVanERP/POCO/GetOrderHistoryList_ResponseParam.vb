' Holds the reply for an order's history. The response object is read through
' NullResponseDeserializerJsonConverter and carries a more flag and an array of entries, each with
' a remark, a comment and a creation time kept as text.
Namespace CalteVanERP.POCO
Public Class GetOrderHistoryList_ResponseParam
    Inherits BaseResponsePOCO

    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property more As Boolean
        Public Property order_history_list As Order_History_List()
    End Class
    Public Class Order_History_List
        Public Property order_remark As String
        Public Property comment As String
        Public Property created_at As String
    End Class
End Class
End Namespace
