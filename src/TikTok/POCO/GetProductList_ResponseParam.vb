' Maps a product search response into nested classes: data holds a page of products and a total
' count, each product holds its skus, and each sku holds a price and per-warehouse stock. Times
' are Integer values and prices are kept as strings, so any arithmetic on them needs parsing by
' the caller.
Namespace TikTok.POCO

    Public Class GetProductList_ResponseParam
        Inherits BaseResponsePOCO

        Public Class ProductList_Data
            Public Property products As List(Of ProductList_Products)
            ''' <summary>
            ''' total is read as sent, beside the products list; nothing here ties it to
            ''' products.Count.
            ''' </summary>
            Public Property total As Integer
        End Class

        Public Class ProductList_Products
            Public Property create_time As Integer
            Public Property id As Long
            Public Property name As String
            Public Property sale_regions As List(Of String)
            Public Property skus As List(Of ProductList_Sku)
            Public Property status As Integer
            Public Property update_time As Integer
        End Class

        Public Class ProductList_Sku
            Public Property id As String
            Public Property price As ProductList_Price
            Public Property seller_sku As String
            Public Property stock_infos As List(Of ProductList_Stock_Infos)
        End Class

        Public Class ProductList_Price
            Public Property currency As String
            Public Property original_price As String
        End Class

        Public Class ProductList_Stock_Infos
            Public Property available_stock As Integer
            Public Property warehouse_id As String
        End Class
        Public Property data As ProductList_Data
    End Class

End Namespace
