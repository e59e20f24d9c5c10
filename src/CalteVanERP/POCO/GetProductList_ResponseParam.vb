Imports Newtonsoft

Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Reply to a product-list request, holding one page of products plus the more flag. Its nested
    ''' types are distinct from the same-named ones in the single-product reply.
    ''' </summary>
    Public Class GetProductList_ResponseParam
        Inherits BaseResponsePOCO


        ''' <summary>
        ''' The response body in JSON format.
        ''' </summary>
        ''' <returns></returns>
        <Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult
        ''' <summary>
        ''' When more is True, another page remains, so keep requesting until it is False. A missing
        ''' more key reads as False, which ends paging at that point.
        ''' </summary>
        Public Class ResponseResult
            ''' <summary>
            ''' Flag to indicate if there are more products to retrieve.
            ''' </summary>
            ''' <returns></returns>
            Public Property more As Boolean

            ''' <summary>
            ''' List of products.
            ''' </summary>
            ''' <returns></returns>
            Public Property product_list As Product_List()
        End Class

        ''' <summary>
        ''' Summary of one product in the list. It carries fewer fields than the single-product
        ''' reply, so fetch by product_id for cost, size, weight, tags or collections. Here status
        ''' has no default, so a missing key leaves Nothing rather than "available".
        ''' </summary>
        Public Class Product_List

            ''' <summary>
            ''' The unique ID of the product (Primary key).
            ''' </summary>
            ''' <returns></returns>
            Public Property product_id As Integer

            ''' <summary>
            ''' The name of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property name As String
            ''' <summary>
            ''' The stock keeping unit (SKU) of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property sku As String
            ''' <summary>
            ''' The brand of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property brand As String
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
            ''' he total available stock on hand (SOH) quantity of the product.
            ''' </summary>
            ''' <returns></returns>
            Public Property quantity As Integer
            ''' <summary>
            ''' The type of the product.<br />
            ''' Values:<br />
            ''' simple - A simple item with no any special options.<br />
            ''' configurable - Contain options that customer can select before adding the item into the cart.<br />
            ''' bundle - A kit product which contains simple items. A bundled item can also contain a configurable product as an item<br />
            ''' child_bundle - A child item that is contained in a kit
            ''' </summary>
            ''' <returns></returns>
            Public Property type As String

            ''' <summary>
            ''' The image link of the product (if available).
            ''' </summary>
            ''' <returns></returns>
            <Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ImageInfo)))>
            Public Property image As ImageInfo

            ''' <summary>
            ''' Contains item’s variant information (only for the configurable type items). This parameter will return an empty array if no variant was created.
            ''' </summary>
            ''' <returns></returns>
            <Json.JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of _Variant)))>
            Public Property variants As _Variant()

            ''' <summary>
            ''' The status of the product.<br />
            ''' Values:<br />
            ''' available - The product is available to sell.<br />
            ''' unavailable - The product is not available to sell.<br />
            ''' deleted - The product was deleted from the site
            ''' </summary>
            ''' <returns></returns>
            Public Property status As String
        End Class

        ''' <summary>
        ''' Same shape as the single-product Image class but a separate type, so one cannot be
        ''' assigned to the other.
        ''' </summary>
        Public Class ImageInfo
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
        ''' A variant as listed here carries its own product_id and name. The single-product variant
        ''' is keyed instead by product_variant_id and item_id, so match the two by sku or fetch by
        ''' ID.
        ''' </summary>
        Public Class _Variant
            ''' <summary>
            ''' Product ID of the variant product.
            ''' </summary>
            ''' <returns></returns>
            Public Property product_id As Integer

            ''' <summary>
            ''' The name of the variant product.
            ''' </summary>
            ''' <returns></returns>
            Public Property name As String

            ''' <summary>
            ''' The stock keeping unit (SKU) of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property sku As String

            ''' <summary>
            ''' The price of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property price As String

            ''' <summary>
            ''' The special price of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property special_price As String

            ''' <summary>
            ''' The quantity of the variant.
            ''' </summary>
            ''' <returns></returns>
            Public Property quantity As Integer

            ''' <summary>
            ''' The type of the product.<br />
            ''' Values:<br />
            ''' simple - A simple item with no any special options.<br />
            ''' configurable - Contain options that customer can select before adding the item into the cart.<br />
            ''' bundle - A kit product which contains simple items. A bundled item can also contain a configurable product as an item<br />
            ''' child_bundle - A child item that is contained in a kit
            ''' </summary>
            ''' <returns></returns>
            Public Property type As String
        End Class
    End Class
End Namespace
