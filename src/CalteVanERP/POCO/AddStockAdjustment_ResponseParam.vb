' Declares code itself instead of inheriting BaseResponsePOCO, and keeps error and response as
' untyped JToken values.
Imports Newtonsoft.Json.Linq


Namespace CalteVanERP.POCO
Public Class AddStockAdjustment_ResponseParam
    Public Property code As Integer
    <Newtonsoft.Json.JsonProperty(PropertyName:="error")>
    Public Property _error As JToken
    Public Property response As JToken
End Class
End Namespace
