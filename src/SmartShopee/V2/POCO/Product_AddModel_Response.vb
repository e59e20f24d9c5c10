' Holds the shape of a response to adding product models. The top class inherits shared response
' fields from BaseShopeeV2ResponsePOCO and wraps a payload whose model array nests per-model stock
' and price arrays.
Namespace SmartShopee.V2.POCO
Public Class Product_AddModel_Response
    Inherits BaseShopeeV2ResponsePOCO
    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property model As Model()
    End Class
    Public Class Model
        Public Property tier_index As Integer()
        Public Property model_id As Long
        Public Property stock_info As Stock_Info()
        Public Property price_info As Price_Info()
        Public Property model_sku As String
    End Class

    Public Class Stock_Info
        Public Property stock_type As Integer
        Public Property normal_stock As Integer
    End Class

    Public Class Price_Info
        ''' <summary>
        ''' Single keeps only about seven significant digits, so larger prices with cents may not
        ''' round-trip exactly.
        ''' </summary>
        Public Property original_price As Single
    End Class

End Class
End Namespace
