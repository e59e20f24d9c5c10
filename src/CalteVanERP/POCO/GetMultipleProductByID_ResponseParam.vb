Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Reply of a lookup of several products by ID: one page of products. JSONResult holds the raw
    ''' reply, whose response.product_list keeps each product's own JSON.
    ''' </summary>
    Public Class GetMultipleProductByID_ResponseParam
        Inherits BaseResponsePOCO

        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult

        Public Class ResponseResult
            Public Property product_list As GetMultipleResponseByID()
        End Class

        ''' <summary>
        ''' One product of the reply. Property names are the reply's key names; money and dates
        ''' stay text, as in the single-product reply.
        ''' </summary>
        Public Class GetMultipleResponseByID
            Public Property product_id As Integer
            Public Property item_id As Integer
            Public Property name As String
            Public Property sku As String
            Public Property description As String
            Public Property brand As String
            Public Property cost As String
            Public Property price As String
            Public Property special_price As String
            Public Property special_date_start As String
            Public Property special_date_end As String
            Public Property dimension As GetProductByID_ResponseParam.Dimension
            Public Property weight As GetProductByID_ResponseParam.Weight
            Public Property quantity As Integer
            Public Property type As String
            Public Property variants As _Variant() = New _Variant() {}
            Public Property sort_order As Integer
            Public Property status As String = "available"
        End Class

        ''' <summary>
        ''' A variant of the product, with the single-product reply's variant fields.
        ''' </summary>
        Public Class _Variant
            Inherits GetProductByID_ResponseParam._Variant
        End Class
    End Class
End Namespace
