' Maps the warehouse-list reply: GetWarehouseListResponse holds the warehouse_list array and
' default_warehouse_id, and each Warehouse_List entry nests its own Rack array. response goes
' through NullResponseDeserializerJsonConverter rather than default binding.
Imports Newtonsoft.Json

Namespace CalteVanERP.POCO
Public Class GetWarehouseList_ResponseParam
    Inherits BaseResponsePOCO
    <JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of GetWarehouseListResponse)))>
    Public Property response As GetWarehouseListResponse
#Disable Warning IDE1006 ' Naming Styles
    Public Class GetWarehouseListResponse
#Enable Warning IDE1006 ' Naming Styles
        ''' <summary>
        ''' A plain Boolean, so a missing key reads as False.
        ''' </summary>
        Public Property more As Boolean
        Public Property warehouse_list As Warehouse_List()
        Public Property default_warehouse_id As Integer
    End Class
    Public Class Warehouse_List
        Public Property warehouse_id As Integer
        Public Property name As String
        Public Property address1 As String
        Public Property address2 As String
        Public Property city As String
        Public Property postal_code As String
        Public Property state_or_region As String
        Public Property telephone As String
        Public Property email As String
        ''' <summary>
        ''' rack_id and warehouse_id are Integer, the same types the add-item request uses for its
        ''' racks and warehouse_id.
        ''' </summary>
        Public Property racks As Rack()
        Public Property status As String
    End Class
    Public Class Rack
        Public Property rack_id As Integer
        Public Property name As String
    End Class
End Class
End Namespace
