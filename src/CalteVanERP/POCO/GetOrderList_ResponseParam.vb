Namespace CalteVanERP.POCO
''' <summary>
''' Holds the deserialized reply to an order-list request, nesting a result that carries a flag for
''' further results and an array of order id and status pairs.
''' </summary>
Public Class GetOrderList_ResponseParam
    Inherits BaseResponsePOCO

    ''' <summary>
    ''' Deserialization of this property goes through the converter attribute, typed to
    ''' ResponseResult, rather than the default Newtonsoft handling.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property more As Boolean
        Public Property order_list As Order_List()
    End Class
    Public Class Order_List
        ''' <summary>
        ''' Integer, so an id above 2,147,483,647 fails to deserialize.
        ''' </summary>
        Public Property order_id As Integer
        Public Property order_status As String
    End Class
End Class
End Namespace
