' Holds the reply that lists order remarks. The response object is read through
' NullResponseDeserializerJsonConverter and carries an array that pairs each order_remark_id with
' its name.
Namespace CalteVanERP.POCO
Public Class GetOrderRemarkList_ResponseParam
    Inherits BaseResponsePOCO

    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property order_remark_list As Order_Remark_List()
    End Class
    Public Class Order_Remark_List
        Public Property order_remark_id As Integer
        Public Property name As String
    End Class
End Class
End Namespace
