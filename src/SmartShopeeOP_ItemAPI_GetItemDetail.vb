''' <summary>
''' Reply of the v1 item detail call (api/v1/item/get).
''' </summary>
Public Class SmartShopeeOP_ItemAPI_GetItemDetail
    Public Property Item As SmartShopeeOP_ItemAPI_Item
End Class
