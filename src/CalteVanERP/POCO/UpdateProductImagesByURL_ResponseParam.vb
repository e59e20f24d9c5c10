Namespace CalteVanERP.POCO

    Public Class UpdateProductImagesByURL_ResponseParam
        Inherits BaseResponsePOCO

        ''' <summary>
        ''' Response result
        ''' </summary>
        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of RequestResponse)))>
        Public Property response As RequestResponse

        ''' <summary>
        ''' This has the same shape as the reply to the product detail update. A missing product_id
        ''' reads 0.
        ''' </summary>
        Public Class RequestResponse
            ''' <summary>
            ''' Response status, "ok" means good response
            ''' </summary>
            Public Property status As String

            ''' <summary>
            ''' Product Id
            ''' </summary>
            Public Property product_id As Integer

            ''' <summary>
            ''' Name of  product
            ''' </summary>
            Public Property name As String

        End Class

    End Class

End Namespace
