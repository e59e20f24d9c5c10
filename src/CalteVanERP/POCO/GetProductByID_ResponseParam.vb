Imports Newtonsoft
Namespace CalteVanERP.POCO

    ''' <summary>
    ''' Reply to a single-product lookup. The nested types live inside this class, so their names
    ''' can repeat those in the product-list reply without clashing. The two sets are separate
    ''' types, and values must be copied field by field between them.
    ''' </summary>
    Public Class GetProductByID_ResponseParam
        Inherits BaseResponsePOCO


        ''' <summary>
        ''' The response body in JSON format.
        ''' </summary>
        ''' <returns></returns>
        <Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult
        ''' <summary>
        ''' Property names are kept lowercase with underscores because Newtonsoft binds each one to
        ''' the JSON key of the same name. Renaming a property silently stops it from being filled.
        ''' Money and dates are kept as text, so callers parse them themselves and must allow for a
        ''' missing value. A key absent from the reply leaves the property at its initial value:
        ''' Nothing for text and lists, 0 for numbers, and "available" for status.
        ''' </summary>
        Public Class ResponseResult
            ''' <summary>
            ''' The unique ID of the product (Primary key).
            ''' </summary>
            ''' <returns></returns>
            Public Property product_id As Integer
            ''' <summary>
            ''' The unique ID of the product item (Primary key).
            ''' </summary>
            ''' <returns></returns>
            Public Property item_id As Integer
            ''' <summary>
            ''' The product name.
            ''' </summary>
            ''' <returns></returns>
            Public Property name As String
            ''' <summary>
            ''' The stock keeping unit (SKU) of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property sku As String
            ''' <summary>
            ''' The description of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property description As String
            ''' <summary>
            ''' List of collections that product is assigned to.
            ''' </summary>
            ''' <returns></returns>
            Public Property collections As Collection()
            ''' <summary>
            ''' The product brand.
            ''' </summary>
            ''' <returns></returns>
            Public Property brand As String
            ''' <summary>
            ''' The cost of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property cost As String
            ''' <summary>
            ''' The regular selling price of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property price As String

            ''' <summary>
            ''' The special price of the product. This value affects the final selling price of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_price As String

            ''' <summary>
            ''' The start date of the product's special price.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_date_start As String

            ''' <summary>
            ''' The end date of the product's special price.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_date_end As String

            ''' <summary>
            ''' The dimension of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property dimension As Dimension

            ''' <summary>
            ''' The weight of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property weight As Weight
            ''' <summary>
            ''' The total available stock on hand (SOH) quantity of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property quantity As Integer

            ''' <summary>
            ''' The type of the product.<br /><br />
            ''' Values:<br />
            ''' simple - A simple item with no any special options<br />
            ''' configurable - Contain options that customer can select before adding the item into the cart
            ''' </summary>
            ''' <returns></returns>
            Public Property type As String

            ''' <summary>
            ''' Specifies whether the product is a bundled (kit) product.<br /><br />
            ''' Values:<br />
            ''' true - Product is a bundled product<br />
            ''' false - Product is not a bundled product
            ''' </summary>
            ''' <returns></returns>
            Public Property is_kit As String

            ''' <summary>
            ''' List of product’s images.
            ''' </summary>
            ''' <returns></returns>
            Public Property images As List(Of Image)

            ''' <summary>
            ''' List of product tags.
            ''' </summary>
            ''' <returns></returns>
            Public Property tags As String()

            ''' <summary>
            ''' Contains item’s variant information (only for the configurable type items). This parameter will return an empty array if no variant was created.
            ''' </summary>
            ''' <returns></returns>
            Public Property variants As _Variant()
            ''' <summary>
            ''' Read from the sort_order key. If the reply leaves it out, the value stays 0, which
            ''' cannot be told apart from a real order of 0.
            ''' </summary>
            Public Property sort_order As Integer

            ''' <summary>
            ''' The status of the product.<br /><br />
            ''' Values:<br />
            ''' available - The product is available to sell<br />
            ''' unavailable - The product is not available to sell<br />
            ''' deleted - The product was deleted from the site
            ''' </summary>
            ''' <returns></returns>
            Public Property status As String = "available"
        End Class

        ''' <summary>
        ''' One collection the product is assigned to, as listed in collections.
        ''' </summary>
        Public Class Collection
            ''' <summary>
            ''' Held as Long while product and item IDs are Integer, so a collection ID above
            ''' 2,147,483,647 still reads here. The Integer IDs could not hold a value that size.
            ''' </summary>
            Public Property collection_id As Long
            Public Property name As String
        End Class
        ''' <summary>
        ''' Sizes are text in whatever unit dimension_unit names. Convert them to one unit before
        ''' comparing or adding them.
        ''' </summary>
        Public Class Dimension
            ''' <summary>
            ''' The length of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property length As String
            ''' <summary>
            ''' The width of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property width As String
            ''' <summary>
            ''' The height of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property height As String
            ''' <summary>
            ''' The dimension unit used in the store.
            ''' </summary>
            ''' <returns></returns>
            Public Property dimension_unit As String
        End Class
        ''' <summary>
        ''' The figure sits in a field with the same name as the parent property, so it reads as
        ''' weight.weight. It is text in the unit given by weight_unit.
        ''' </summary>
        Public Class Weight

            ''' <summary>
            ''' The weight of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property weight As String
            ''' <summary>
            ''' The weight unit used in the store.
            ''' </summary>
            ''' <returns></returns>
            Public Property weight_unit As String
        End Class

        ''' <summary>
        ''' One entry of the product's images list. Both links are text, and an absent key leaves
        ''' Nothing.
        ''' </summary>
        Public Class Image
            ''' <summary>
            ''' The Full path of the image.
            ''' </summary>
            ''' <returns></returns>
            Public Property image_url As String

            ''' <summary>
            ''' The full path of the image thumbnail.
            ''' </summary>
            ''' <returns></returns>
            Public Property thumbnail_url As String
        End Class
        ''' <summary>
        ''' One variant of a configurable product. Variant is a reserved word in Visual Basic, so
        ''' the class keeps the leading underscore. Unlike the parent product, its size and weight
        ''' are flat text fields rather than nested objects. taxable is the number 0 or 1, while
        ''' free_shipping and set_allocated_stock stay text. A missing status reads as "available".
        ''' </summary>
        Public Class _Variant

            ''' <summary>
            ''' Unique ID of the product variant (Primary key).
            ''' </summary>
            ''' <returns></returns>
            Public Property product_variant_id As Integer

            ''' <summary>
            ''' Unique ID of the product item (Primary key).
            ''' </summary>
            ''' <returns></returns>
            Public Property item_id As Integer

            ''' <summary>
            ''' Stock keeping unit (SKU) of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property sku As String

            ''' <summary>
            ''' Contains variant’s image information.
            ''' </summary>
            ''' <returns></returns>
            <Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of Image)))>
            Public Property image As Image

            ''' <summary>
            ''' Contains variant’s attributes information.
            ''' </summary>
            ''' <returns></returns>
            Public Property attributes As Attribute()

            ''' <summary>
            ''' Bar code for the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property barcode As String

            ''' <summary>
            ''' Width of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property width As String

            ''' <summary>
            ''' Length of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property length As String

            ''' <summary>
            ''' Height of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property height As String

            ''' <summary>
            ''' Dimension unit.
            ''' </summary>
            ''' <returns></returns>
            Public Property dimension_unit As String

            ''' <summary>
            ''' Weight of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property weight As String

            ''' <summary>
            ''' Weight unit.
            ''' </summary>
            ''' <returns></returns>
            Public Property weight_unit As String

            ''' <summary>
            ''' Cost of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property cost As String

            ''' <summary>
            ''' Selling price of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property price As String

            ''' <summary>
            ''' Special price of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_price As String

            ''' <summary>
            ''' Start date of the variant special price.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_date_start As String

            ''' <summary>
            ''' End date of the variant special price.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_date_end As String

            ''' <summary>
            ''' Stock on hand quantity of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property quantity As Integer


            ''' <summary>
            ''' Flag for variant’s free shipping.
            ''' </summary>
            ''' <returns></returns>
            Public Property free_shipping As String

            ''' <summary>
            ''' Flag to indicate whether the variant is taxable.<br /><br />
            ''' Values:<br />
            ''' 0 - The variant is not taxable<br />
            ''' 1 - The variant is taxable
            ''' </summary>
            ''' <returns></returns>
            Public Property taxable As Integer

            ''' <summary>
            ''' Type of the product variant.<br /><br />
            ''' Values:<br />
            ''' simple - A simple item with no any special options<br />
            ''' combo - A kit which contains simple items.<br />
            ''' child_combo - An item that contained in a kit.<br />
            ''' </summary>
            ''' <returns></returns>
            Public Property type As String


            ''' <summary>
            ''' Set if variant’s available stock can be allocated for bulk orders.
            ''' </summary>
            ''' <returns></returns>
            Public Property set_allocated_stock As String

            ''' <summary>
            ''' Status of the product variant.<br /><br />
            ''' Values:<br />
            ''' available - The variant is available to sell<br />
            ''' unavailable - The variant is not available to sell<br />
            ''' deleted - The variant was deleted from the site
            ''' </summary>
            ''' <returns></returns>
            Public Property status As String = "available"
        End Class

        ''' <summary>
        ''' One name and value pair describing a variant. Each variant carries its own array of
        ''' these, and both parts are text as sent.
        ''' </summary>
        Public Class Attribute
            ''' <summary>
            ''' Name of the variant attribute.
            ''' </summary>
            ''' <returns></returns>
            Public Property attribute As String

            ''' <summary>
            ''' Value of the variant attribute.
            ''' </summary>
            ''' <returns></returns>
            Public Property value As String
        End Class
    End Class
End Namespace
