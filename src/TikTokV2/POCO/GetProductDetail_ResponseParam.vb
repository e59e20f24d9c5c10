' Describes the product-detail response as plain data classes with no behaviour.
' GetProductDetail_ResponseParam adds one data property on top of BaseResponsePOCO, and every
' nested class below is reached from ProductDetail_Data through its properties. Whatever fills the
' object graph supplies all values; nothing here validates or converts them. No list or nested
' object has an initializer, so each stays Nothing until assigned and must be checked before use.
Imports ValbeRo.TikTokV2.POCO

Namespace TikTokV2.POCO
Public Class GetProductDetail_ResponseParam
    Inherits BaseResponsePOCO

    ''' <summary>
    ''' Nothing until assigned, so check it before reading any product field.
    ''' </summary>
    Public Property data As ProductDetail_Data


    Public Class ProductDetail_Data
        Public Property id As String
        Public Property status As String
        Public Property title As String
        Public Property category_chains As List(Of CategoryChain)
        Public Property brand As BrandInfo
        Public Property main_images As List(Of ImageInfo)
        Public Property video As VideoInfo
        Public Property description As String
        Public Property package_dimensions As PackageDimensions
        Public Property package_weight As PackageWeight
        Public Property skus As List(Of SKU)
        Public Property certifications As List(Of Certification)
        Public Property size_chart As SizeChart
        ''' <summary>
        ''' Boolean is not nullable here, so a missing value and an explicit false both read as
        ''' False; is_not_for_sale behaves the same way.
        ''' </summary>
        Public Property is_cod_allowed As Boolean
        Public Property product_attributes As List(Of ProductAttribute)
        Public Property audit_failed_reasons As List(Of AuditFailedReason)
        ''' <summary>
        ''' Kept as a raw Long with no conversion, like create_time below; either reads 0 when never
        ''' set.
        ''' </summary>
        Public Property update_time As Long
        Public Property create_time As Long
        Public Property delivery_options As List(Of DeliveryOption)
        Public Property external_product_id As String
        Public Property product_types As List(Of String)
        Public Property manufacturer As ManufacturerInfo
        Public Property is_not_for_sale As Boolean
        Public Property recommended_categories As List(Of RecommendedCategory)
    End Class

    Public Class CategoryChain
        Public Property id As String
        Public Property parent_id As String
        Public Property local_name As String
        Public Property is_leaf As Boolean
    End Class

    Public Class BrandInfo
        Public Property id As String
        Public Property name As String
    End Class

    Public Class ImageInfo
        Public Property height As Integer
        Public Property width As Integer
        ''' <summary>
        ''' ImageInfo is reused for main images, SKU attribute images, certification images and the
        ''' size chart image, so changing it changes all four.
        ''' </summary>
        Public Property thumb_urls As List(Of String)
        Public Property uri As String
        Public Property urls As List(Of String)
    End Class

    Public Class VideoInfo
        Public Property id As String
        Public Property cover_url As String
        Public Property format As String
        Public Property url As String
        Public Property width As Integer
        Public Property height As Integer
        ''' <summary>
        ''' An Integer tops out at 2,147,483,647, so a larger size cannot be held here.
        ''' </summary>
        Public Property size As Integer
    End Class

    Public Class PackageDimensions
        ''' <summary>
        ''' Dimensions are strings, not numbers, so parse them before doing arithmetic; compared as
        ''' text, "10" sorts before "9".
        ''' </summary>
        Public Property length As String
        Public Property width As String
        Public Property height As String
        Public Property unit As String
    End Class

    Public Class PackageWeight
        ''' <summary>
        ''' Uses the same string form as the dimensions, so read value and unit together.
        ''' </summary>
        Public Property value As String
        Public Property unit As String
    End Class

    Public Class SKU
        Public Property id As String
        Public Property seller_sku As String
        ''' <summary>
        ''' All price fields are strings, so the exact text is kept; for example, "19.90" keeps its
        ''' trailing zero, which a Double would drop.
        ''' </summary>
        Public Property price As PriceInfo
        ''' <summary>
        ''' Because this is a list, one SKU can carry several warehouse_id and quantity pairs.
        ''' </summary>
        Public Property inventory As List(Of InventoryInfo)
        Public Property identifierCode As IdentifierCode
        Public Property sales_attributes As List(Of SalesAttribute)
        Public Property external_sku_id As String
        ''' <summary>
        ''' Each entry refers to another product and SKU only by id, with a count that reads 0 when
        ''' not set.
        ''' </summary>
        Public Property combined_skus As List(Of CombinedSKU)
        Public Property global_listing_policy As GlobalListingPolicy
    End Class

    Public Class PriceInfo
        Public Property tax_exclusive_price As String
        Public Property sale_price As String
        Public Property currency As String
        Public Property unit_price As String
    End Class

    Public Class InventoryInfo
        Public Property warehouse_id As String
        Public Property quantity As Integer
    End Class

    Public Class SalesAttribute
        Public Property id As String
        Public Property name As String
        Public Property value_id As String
        Public Property value_name As String
        ''' <summary>
        ''' Nests ImageInfo, so each sales attribute value can carry its own image.
        ''' </summary>
        Public Property sku_img As ImageInfo
    End Class

    Public Class IdentifierCode
        Public Property Code As String
        Public Property Type As String
    End Class

    Public Class CombinedSKU
        Public Property product_id As String
        Public Property sku_id As String
        Public Property sku_count As Integer
    End Class

    Public Class GlobalListingPolicy
        Public Property price_sync As Boolean
        Public Property inventory_type As String
        ''' <summary>
        ''' Refers back to a source product, shop and SKU by ids only; nothing here resolves them to
        ''' objects.
        ''' </summary>
        Public Property replicate_source As ReplicateSource
    End Class

    Public Class ReplicateSource
        Public Property product_id As String
        Public Property shop_id As String
        Public Property sku_id As String
    End Class

    Public Class Certification
        Public Property id As String
        Public Property title As String
        Public Property files As List(Of CertificationFile)
        Public Property images As List(Of ImageInfo)
    End Class

    Public Class CertificationFile
        Public Property id As String
        Public Property urls As List(Of String)
        Public Property name As String
        Public Property format As String
    End Class

    Public Class SizeChart
        Public Property image As ImageInfo
        Public Property template As SizeChartTemplate
    End Class

    Public Class SizeChartTemplate
        Public Property id As String
    End Class

    Public Class ProductAttribute
        Public Property id As String
        Public Property name As String
        ''' <summary>
        ''' Holds a list of id and name pairs rather than a single value, so one attribute can have
        ''' several values.
        ''' </summary>
        Public Property values As List(Of AttributeValue)
    End Class

    Public Class AttributeValue
        Public Property id As String
        Public Property name As String
    End Class

    Public Class AuditFailedReason
        Public Property position As String
        ''' <summary>
        ''' Reasons and suggestions are separate lists that hang off a single position string.
        ''' </summary>
        Public Property reasons As List(Of String)
        Public Property suggestions As List(Of String)
    End Class

    Public Class DeliveryOption
        Public Property id As String
        Public Property name As String
        ''' <summary>
        ''' A missing availability flag reads as False, the same as an unavailable option.
        ''' </summary>
        Public Property is_available As Boolean
    End Class

    Public Class ManufacturerInfo
        Public Property name As String
        Public Property address As String
        Public Property phone_number As String
        Public Property email As String
    End Class

    Public Class RecommendedCategory
        Public Property id As String
        Public Property local_name As String
    End Class


End Class
End Namespace
