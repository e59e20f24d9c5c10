' Holds the JSON body for creating an item; property names serialize unchanged as wire keys, and
' each nested Warehouse entry carries its own stock and rack IDs.
Namespace CalteVanERP.POCO
Public Class AddItem_RequestParam
    Public Property item_name As String
    Public Property item_sku As String
    Public Property price As Integer
    Public Property cost_price As Integer
    Public Property width As Integer
    Public Property length As Integer
    Public Property height As Integer
    Public Property weight As Single
    ''' <summary>
    ''' Writes weight_unit as the enum member's name rather than its numeric value.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property weight_unit As ValbeRo.CalteVanERP.[Enum].WeightUnitEnum
    Public Property warehouses As Warehouse()
    Public Property image_url As String
    Public Class Warehouse
        Public Property warehouse_id As Integer
        Public Property stock As Integer
        Public Property racks As Integer()
    End Class
End Class
End Namespace
