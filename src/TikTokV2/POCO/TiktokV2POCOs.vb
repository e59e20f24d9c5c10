' Request and response shapes for product listing, stock lookup, price updates and quantity sync,
' built as plain property classes whose nesting mirrors the JSON they carry. Each
' request-parameter class carries the same app_key, access_token, timestamp and sign fields, and
' each response class adds its payload on top of BaseResponsePOCO. Nested classes give each JSON
' level its own type, so a payload is read from the outer object inward, for example data, then
' products, then skus, then stock_infos.
Imports Newtonsoft.Json

Namespace TikTokV2.POCO


    Public Class GetProductList_RequestParam
        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String

        ''' <summary>
        ''' Paging defaults to the first page of 100 items with an empty token; the response's
        ''' data.next_page_token has the same name and type, so it can be copied back here to fetch
        ''' the following page.
        ''' </summary>
        Public Property page_number As Integer = 1

        Public Property page_size As Integer = 100

        Public Property next_page_token As String = String.Empty


    End Class

    Public Class GetProductList_ResponseParam
        Inherits BaseResponsePOCO

        Public Property data As ProductList_Data

        Public Class ProductList_Data
            Public Property products As List(Of ProductList_Products)
            Public Property total_count As Integer
            Public Property next_page_token As String
        End Class

        Public Class ProductList_Products
            Public Property id As Long
            Public Property title As String
            Public Property status As String

            Public Property skus As List(Of skus)
            Public Property sale_regions As List(Of String)
            ''' <summary>
            ''' Newtonsoft deserialization fails if a JSON number here falls outside the Int32
            ''' range.
            ''' </summary>
            Public Property create_time As Integer
            Public Property update_time As Integer
            Public Property product_sync_fail_reasons As String()
            Public Property is_not_for_sale As Boolean

        End Class

        ''' <summary>
        ''' This type shares its lowercase name with the skus property above; List(Of skus) refers
        ''' to this nested type.
        ''' </summary>
        Public Class skus
            Public Property id As String
            Public Property seller_sku As String
            Public Property price As ProductList_Price
            Public Property stock_infos As List(Of ProductList_Stock_Infos)

        End Class

        ''' <summary>
        ''' All three price values stay as text, so no decimal parsing or rounding happens on
        ''' deserialization.
        ''' </summary>
        Public Class ProductList_Price
            Public Property currency As String
            Public Property sale_price As String
            Public Property tax_exclusive_price As String
        End Class

        Public Class ProductList_Stock_Infos
            Public Property warehouse_id As String
            Public Property quantity As Integer

        End Class

    End Class

    Public Class GetProductStock_RequestParam

        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String
    End Class

    Public Class GetProductStock_ResponseParam
        Inherits BaseResponsePOCO


        ''' <summary>
        ''' Stock data sits under response_data, then data, then product_stocks, with each level a
        ''' single object rather than a list.
        ''' </summary>
        Public Property response_data As Rootobject

        Public Class Rootobject
            Public Property data As Data
        End Class

        Public Class Data
            Public Property product_stocks As Product_Stocks
        End Class

        Public Class Product_Stocks
            Public Property product_id As String
            ''' <summary>
            ''' Inside this class, Sku resolves to the nested Sku below, not the namespace-level Sku
            ''' further down.
            ''' </summary>
            Public Property skus As Sku
        End Class

        Public Class Sku
            Public Property seller_sku As String
            Public Property sku_id As String
            Public Property total_available_stock As Integer
            Public Property total_available_stock_distribution As Total_Available_Stock_Distribution
            Public Property total_committed_stock As Integer
            Public Property warehouse_stock_infos As Warehouse_Stock_Infos

        End Class

        Public Class Total_Available_Stock_Distribution
            Public Property campaign_stock As Campaign_Stock
            Public Property creator_stock As Creator_Stock
            Public Property in_shop_stock As Integer
        End Class

        Public Class Campaign_Stock
            Public Property available_stock As Integer
            Public Property campaign_name As String
        End Class
        Public Class Creator_Stock
            Public Property available_stock As Integer
            Public Property creator_name As String
        End Class

        ''' <summary>
        ''' Declared as a single object, so a sku's warehouse_stock_infos holds one warehouse's
        ''' available and committed counts.
        ''' </summary>
        Public Class Warehouse_Stock_Infos
            Public Property available_stock As Integer
            Public Property committed_stock As Integer
            Public Property warehouse_id As String
        End Class
    End Class


    Public Class Product_UpdatePrice_RequestBody
        Public Property product_id As String
        Public Property skus As Skus_Info()

        ''' <summary>
        ''' Only skus is set here; product_id stays Nothing until assigned separately.
        ''' </summary>
        Public Sub New(skus As Skus_Info())
            Me.skus = skus
        End Sub

        ''' <summary>
        ''' The parameterless constructor lets object initializers and deserializers build the body
        ''' without any skus.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Class Skus_Info
            Public Property id As String
            Public Property price As price
        End Class
        ''' <summary>
        ''' The type name matches the price property of Skus_Info, which refers to this nested
        ''' class.
        ''' </summary>
        Public Class price
            Public Property amount As String
            Public Property currency As String
        End Class
    End Class


    Public Class Product_UpdatePrice_Response
        Inherits BaseResponsePOCO

        Public Property data As DataInfo

        Public Class DataInfo
            Public Property failed_sku_ids As List(Of String)
        End Class

    End Class

    Public Class Sku
        Public Property id As String
        Public Property original_price As String
    End Class

    ''' <summary>
    ''' Failed sku ids are read from response_data.data, one level deeper than in
    ''' Product_UpdatePrice_Response, where they sit under data.
    ''' </summary>
    Public Class UpdateProductPrice_ResponseParam
        Inherits BaseResponsePOCO

        Public Property response_data As Rootobject

        Public Class Rootobject
            Public Property data As Data
        End Class

        Public Class Data
            Public Property failed_sku_ids As List(Of String)
        End Class

    End Class

    Public Class Product_SyncQuantity_RequestBody
        Public Property product_id As String
        Public Property skus As skusList()

        ''' <summary>
        ''' Both fields are filled here, unlike the price body, whose constructor sets only skus.
        ''' </summary>
        Public Sub New(product_id As String, skus As skusList())
            Me.product_id = product_id
            Me.skus = skus
        End Sub

        Public Sub New()
        End Sub

        Public Class skusList
            Public Property id As String
            Public Property inventory As inventory()
        End Class

        ''' <summary>
        ''' One entry per warehouse, pairing a warehouse_id with the quantity to set for that sku.
        ''' </summary>
        Public Class inventory
            Public Property warehouse_id As String
            Public Property quantity As Integer
        End Class
    End Class

    Public Class Product_SyncQuantity_Response
        Inherits BaseResponsePOCO
        Public Property data As DataInfo

        Public Class DataInfo
            Public Property failed_skus As failed_skus()
        End Class
    End Class

    ''' <summary>
    ''' Declared at namespace level and used as the element type of
    ''' Product_SyncQuantity_Response.DataInfo.failed_skus.
    ''' </summary>
    Public Class failed_skus
        Public Property id As String
        ''' <summary>
        ''' The square brackets only escape the identifier, so the property name and its serialized
        ''' key are failed_warehouse_ids.
        ''' </summary>
        Public Property [failed_warehouse_ids] As String()
    End Class

End Namespace
