' Maps a product-detail response, where data holds one product with its brand, categories, images,
' warranty and SKUs. Each SKU nests its price, sales attributes and stock entries per warehouse.
' The classes hold no logic and are only filled with values. Only description, the brand fields
' and seller_sku start with non-Nothing values, so every list and nested object that is never set
' stays Nothing.
Namespace TikTok.POCO
Public Class GetProductDetail_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As ProductDetail_Data

    Public Class ProductDetail_Data
        Public Property brand As ProductDetail_Brand
        Public Property category_list As List(Of ProductDetail_Category_List)
        Public Property create_time As Long
        ''' <summary>
        ''' Starts as String.Empty, so a product whose description is never set reads as empty text
        ''' rather than Nothing.
        ''' </summary>
        Public Property description As String = String.Empty
        Public Property images As List(Of ProductDetail_Image)
        Public Property is_cod_open As Boolean
        Public Property package_height As Integer
        Public Property package_length As Integer
        ''' <summary>
        ''' Uses Decimal, unlike the Integer height, length and width, so a fractional weight such
        ''' as 1.25 is kept exactly.
        ''' </summary>
        Public Property package_weight As Decimal
        Public Property package_width As Integer
        Public Property product_id As Long
        Public Property product_name As String
        Public Property product_status As Integer
        Public Property skus As List(Of ProductDetail_Sku)
        Public Property update_time As Long
        Public Property warranty_period As ProductDetail_Warranty_Period
        Public Property warranty_policy As String
    End Class

    Public Class ProductDetail_Brand
        ''' <summary>
        ''' All three brand fields start at zero or empty, so a brand object created without values
        ''' reads as id 0, an empty name and status 0.
        ''' </summary>
        Public Property id As Long = 0
        Public Property name As String = String.Empty
        Public Property status As Integer = 0
    End Class

    Public Class ProductDetail_Warranty_Period
        Public Property warranty_description As String
        Public Property warranty_id As Long
    End Class

    Public Class ProductDetail_Category_List
        Public Property id As Long
        Public Property is_leaf As Boolean
        Public Property local_display_name As String
        Public Property parent_id As Long
    End Class

    Public Class ProductDetail_Image
        Public Property height As Integer
        Public Property id As String
        Public Property thumb_url_list As List(Of String)
        Public Property url_list As List(Of String)
        Public Property width As Integer
    End Class

    Public Class ProductDetail_Sku
        Public Property id As Long
        Public Property price As ProductDetail_Price
        Public Property sales_attributes As List(Of ProductDetail_Sales_Attributes)
        ''' <summary>
        ''' Starts empty rather than Nothing, so string calls on an unset seller SKU do not hit a
        ''' null reference.
        ''' </summary>
        Public Property seller_sku As String = String.Empty
        Public Property stock_infos As List(Of ProductDetail_Stock_Infos)
    End Class

    Public Class ProductDetail_Price
        Public Property currency As String
        ''' <summary>
        ''' Decimal keeps the price exact, and the currency code is carried apart from it in
        ''' currency.
        ''' </summary>
        Public Property original_price As Decimal
    End Class

    Public Class ProductDetail_Sales_Attributes
        Public Property id As Long
        Public Property name As String
        Public Property value_id As Long
        Public Property value_name As String
    End Class

    Public Class ProductDetail_Stock_Infos
        ''' <summary>
        ''' Gives the available quantity for the single warehouse named by warehouse_id.
        ''' </summary>
        Public Property available_stock As Integer
        Public Property warehouse_id As Long
    End Class

End Class
End Namespace
