Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of /api/v2/product/get_item_list: one page of item ids; has_next_page tells whether
''' another page follows.
''' </summary>
Public Class Product_GetItemList_Response
    Inherits BaseShopeeV2ResponsePOCO

    Public Property response As ResponseResult

    Public Class ResponseResult
        Public Property item As Item()
        Public Property has_next_page As Boolean
    End Class

    Public Class Item
        Public Property item_id As ULong
    End Class
End Class
End Namespace
