Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Body of a new purchase order: vendor, receiving warehouse, dates (sent as yyyy-MM-dd),
    ''' references and the item lines. Property names are the JSON keys.
    ''' </summary>
    Public Class AddPurchaseOrder_RequestParam
        Public Property vendor_id As Long
        Public Property warehouse_id As Long
        <JsonConverter(GetType(DateOnlyJsonConverter))>
        Public Property purchase_order_date As Date
        <JsonConverter(GetType(DateOnlyJsonConverter))>
        Public Property expected_date As Date
        Public Property vendor_reference_no As String
        Public Property remark As String
        Public Property products As Product()

        ''' <summary>
        ''' One item line of the purchase order.
        ''' </summary>
        Public Class Product
            Public Property item_id As Long
            Public Property isku As String
            Public Property product_name As String
            Public Property supplier_sku As String
            Public Property quantity As Integer
            Public Property cost As Decimal
            Public Property reference As String
        End Class
    End Class

    ''' <summary>
    ''' Writes a date as yyyy-MM-dd, the date format of the request filters.
    ''' </summary>
    Public Class DateOnlyJsonConverter
        Inherits IsoDateTimeConverter
        Public Sub New()
            DateTimeFormat = "yyyy-MM-dd"
        End Sub
    End Class

    ''' <summary>
    ''' Reply of a new purchase order: code 201 and the new order's ID on success, the error
    ''' otherwise.
    ''' </summary>
    Public Class AddPurchaseOrder_ResponseParam
        Public Property code As Integer
        ''' <summary>
        ''' Error is a Visual Basic keyword, so this attribute binds the JSON key "error" to _error.
        ''' </summary>
        <JsonProperty(PropertyName:="error")>
        Public Property _error As JToken
        Public Property Message As String
        Public Property response As ResponseResult

        Public Class ResponseResult
            Public Property purchase_order_id As Long
        End Class
    End Class
End Namespace
