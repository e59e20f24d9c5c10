' Holds the reply with payment methods, which are given only as an array of strings inside
' response.
Namespace CalteVanERP.POCO
Public Class GetPaymentMethodList_ResponseParam
    Inherits BaseResponsePOCO

    <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property payment_methods As String()
    End Class
End Class
End Namespace
