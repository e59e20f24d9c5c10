Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Reply of a lookup of several items by ID: one page of items. JSONResult holds the raw reply,
    ''' whose response.item_list keeps each item's own JSON.
    ''' </summary>
    Public Class GetMultipleItemByID_ResponseParam
        Inherits BaseResponsePOCO

        <Newtonsoft.Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult

        Public Class ResponseResult
            Public Property item_list As GetMultipleItemByIDResponse()
        End Class
    End Class

    ''' <summary>
    ''' One item of the multiple-item reply: the single-item fields plus the stock of each
    ''' warehouse. Property names are the reply's key names.
    ''' </summary>
    Public Class GetMultipleItemByIDResponse
        Inherits GetItemByID_ResponseParam.GetItemByIDResponse

        Public Property warehouses As Warehouse()

        Public Class Warehouse
            Public Property warehouse_id As Long
            Public Property warehouse_name As String
            Public Property available_stock As Integer
            Public Property sellable_stock As Integer
            Public Property non_sellable_stock As Integer
            Public Property allocated_stock As Integer
            Public Property non_sellable_allocated_stock As Integer
            Public Property campaign_stock As Integer
            Public Property reserved_stock As Integer
        End Class
    End Class
End Namespace
