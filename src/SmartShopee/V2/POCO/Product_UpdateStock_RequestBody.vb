Namespace SmartShopee.V2.POCO
''' <summary>
''' Body of /api/v2/product/update_stock: the new seller stock of some models of one item. A
''' location_id left Nothing is not sent.
''' </summary>
Public Class Product_UpdateStock_RequestBody
    Public Property item_id As ULong
    Public Property stock_list As StockList()

    Public Class StockList
        Public Property model_id As ULong
        Public Property seller_stock As SellerStock()
    End Class

    Public Class SellerStock
        Public Property location_id As String
        Public Property stock As Integer
    End Class
End Class
End Namespace
