' Models the nested body for creating a product: top-level product fields plus nested classes for
' images, SKUs with their stock and sales attributes, product attributes, certifications, video
' and size chart. Nested types are reused across branches, so one Image shape serves product
' images, certification images and a SKU's sales-attribute image. Prices and package_weight are
' held as strings, while the other package dimensions are integers, so callers must format each
' accordingly.
Imports System.Collections.Generic

Namespace TikTokV2.POCO


    Public Class CreateProduct_RequestBody


        Public Property description As String
        Public Property product_name As String
        Public Property category_id As String
        Public Property brand_id As String
        ''' <summary>
        ''' Image carries only an id, so images are referenced by identifier rather than embedded.
        ''' </summary>
        Public Property images As List(Of Image)
        Public Class Image
            Public Property id As String
        End Class

        ''' <summary>
        ''' Height, length and width are whole numbers interpreted in package_dimension_unit, while
        ''' weight is a string.
        ''' </summary>
        Public Property package_height As Integer
        Public Property package_length As Integer
        Public Property package_weight As String
        Public Property package_width As Integer
        ''' <summary>
        ''' Each Sku ties together a price, an identifier code, one combination of sales attributes
        ''' and a per-warehouse stock list.
        ''' </summary>
        Public Property skus As List(Of Sku)

        Public Class Sku
            Public Property original_price As String
            Public Property outer_sku_id As String
            Public Property product_identifier_code As ProductIdentifierCode
            Public Property sales_attributes As List(Of SalesAttribute)
            Public Property seller_sku As String
            Public Property stock_infos As List(Of StockInfo)
        End Class

        Public Class ProductIdentifierCode
            Public Property identifier_code As String
            Public Property identifier_code_type As Integer
        End Class

        Public Class SalesAttribute
            Public Property attribute_id As String
            Public Property attribute_name As String
            Public Property custom_value As String
            Public Property sku_img As Image
            Public Property value_id As String
        End Class

        Public Class StockInfo
            ''' <summary>
            ''' A SKU can list several StockInfo entries, one integer count per warehouse id.
            ''' </summary>
            Public Property available_stock As Integer
            Public Property warehouse_id As String
        End Class


        Public Property delivery_service_ids As String
        Public Property exemption_of_identifier_code As ExemptionOfIdentifierCode
        Public Class ExemptionOfIdentifierCode
            Public Property exemption_reason As String
        End Class

        Public Property is_cod_open As Boolean
        Public Property package_dimension_unit As String
        ''' <summary>
        ''' Each ProductAttribute lists its chosen values as id and name pairs, the same shape as
        ''' the Id and Name pairs in GetCategoryAttributes_ResponseParam.
        ''' </summary>
        Public Property product_attributes As List(Of ProductAttribute)
        Public Class ProductAttribute
            Public Property attribute_id As String
            Public Property attribute_values As List(Of AttributeValue)
        End Class

        Public Class AttributeValue
            Public Property value_id As String
            Public Property value_name As String
        End Class

        Public Property product_certifications As List(Of ProductCertification)
        ''' <summary>
        ''' A certification groups its own file list and image list under a single id.
        ''' </summary>
        Public Class ProductCertification
            Public Property files As List(Of File)
            Public Property id As String
            Public Property images As List(Of Image)
        End Class

        Public Class File
            Public Property id As String
            Public Property name As String
            Public Property type As String
        End Class

        Public Property product_video As ProductVideo
        Public Class ProductVideo
            Public Property video_id As String
        End Class

        Public Property size_chart As SizeChart
        Public Class SizeChart
            Public Property img_id As String
        End Class

        Public Property outer_product_id As String
    End Class


End Namespace
