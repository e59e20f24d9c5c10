' Response shape for a warehouse list: the inherited status fields wrap data, which holds a list
' of warehouses, each carrying an address. The nested classes form that three-level tree, and
' their snake_case property names let Newtonsoft.Json map JSON keys by name.
Imports Newtonsoft.Json

Namespace TikTokV2.POCO
Public Class GetWareHouseList_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As WareHouseList_Data

    Public Class WareHouseList_Data

        Public Property warehouses As List(Of WareHouse_list)

    End Class

    Public Class WareHouse_list

        Public Property id As String

        Public Property name As String

        Public Property effect_status As String

        Public Property type As String

        ''' <summary>
        ''' Stays False when the JSON omits this key, since Boolean defaults to False.
        ''' </summary>
        Public Property is_default As Boolean

        Public Property warehouse_address As Warehouse_Address


    End Class

    Public Class Warehouse_Address

        Public Property region As String
        Public Property state As String

        Public Property city As String

        Public Property district As String

        Public Property town As String

        Public Property contact_person As String

        Public Property postal_code As String

        Public Property full_address As String

        Public Property region_code As String

        Public Property phone_number As String

    End Class


End Class
End Namespace
