Namespace CalteVanERP.POCO
    Public Class GetShippingMethodList_ResponseParam
        Inherits BaseResponsePOCO

        ''' <summary>
        ''' Response result
        ''' </summary>
        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult


        ''' <summary>
        ''' The list is Nothing when the reply has no shipping_method_list field.
        ''' </summary>
        Public Class ResponseResult
            Public Property shipping_method_list As Shipping_Method_List()
        End Class

        ''' <summary>
        ''' One entry per shipping method that fits the request. shipping_price is an Integer, so
        ''' prices are held as whole numbers.
        ''' </summary>
        Public Class Shipping_Method_List
            ''' <summary>
            ''' Shipping method ID of the method that fits the request criteria.
            ''' </summary>
            Public Property shipping_method_id As Integer

            ''' <summary>
            ''' Name of the shipping method that fits the request criteria.
            ''' </summary>
            Public Property shipping_method As String

            ''' <summary>
            ''' Total shipping price.
            ''' </summary>
            Public Property shipping_price As Integer

        End Class

    End Class


End Namespace
