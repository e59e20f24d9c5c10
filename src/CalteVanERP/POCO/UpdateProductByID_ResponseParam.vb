Namespace CalteVanERP.POCO

    ''' <summary>
    ''' A field missing from the reply keeps its .NET default, so product_id reads 0 and status and
    ''' name read Nothing.
    ''' </summary>
    Public Class UpdateProductByID_ResponseParam
        Inherits BaseResponsePOCO

        ''' <summary>
        ''' Response result
        ''' </summary>
        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of RequestResponse)))>
        Public Property response As RequestResponse

        ''' <summary>
        ''' This has the same shape as the reply to the product image update.
        ''' </summary>
        Public Class RequestResponse
            ''' <summary>
            ''' Response status, "ok" means good response
            ''' </summary>
            Public Property status As String

            ''' <summary>
            ''' Newly created Product Id
            ''' </summary>
            Public Property product_id As Integer

            ''' <summary>
            ''' Name of newly created product
            ''' </summary>
            Public Property name As String

        End Class

    End Class

End Namespace
