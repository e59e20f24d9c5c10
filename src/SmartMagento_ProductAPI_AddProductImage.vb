Imports Newtonsoft.Json

''' <summary>
''' Body of a product update that adds images: product.media_gallery_entries.
''' </summary>
Public Class SmartMagento_ProductAPI_AddProductImage
    Public Property product As SmartMagento_ProductAPI_AddProductImage_Product
End Class

Public Class SmartMagento_ProductAPI_AddProductImage_Product
    Public Property media_gallery_entries As List(Of SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries)
End Class

''' <summary>
''' One gallery entry: an enabled image used as base, small and thumbnail image.
''' </summary>
Public Class SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries
    Public Property media_type As String = "image"
    Public Property disabled As Boolean = False
    Public Property types As New List(Of String) From {"image", "small_image", "thumbnail"}
    Public Property content As SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries_Content
End Class

''' <summary>
''' The image itself, base64-encoded, with its file name; the MIME type follows the name's
''' extension.
''' </summary>
Public Class SmartMagento_ProductAPI_AddProductImage_Product_MediaGalleryEntries_Content
    <JsonProperty(PropertyName:="base64_encoded_data")>
    Public Property base64EncodedData As String
    Public Property name As String

    Public ReadOnly Property type As String
        Get
            Select Case IO.Path.GetExtension(If(name, String.Empty)).ToLowerInvariant()
                Case ".png"
                    Return "image/png"
                Case ".gif"
                    Return "image/gif"
                Case Else
                    Return "image/jpeg"
            End Select
        End Get
    End Property
End Class
