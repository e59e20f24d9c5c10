' Plain data shapes that are serialized to and from JSON for two calls. The first is an image
' upload whose reply gives the stored image's id, URL, size and scene. The second is an
' authorized-shop lookup that returns a list of shops. Each response class adds only a data member
' on top of BaseResponsePOCO.
Namespace TikTokV2.POCO
    Public Class UploadProductImages_RequestBody
        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String
        Public Property img_data As String
        ''' <summary>
        ''' The request sends this scene as a String, while the response's img_scene comes back as
        ''' an Integer.
        ''' </summary>
        Public Property img_scene As String
    End Class

    Public Class UploadProductImages_ResponseParam
        Inherits BaseResponsePOCO
        Public Property data As ProductImages_Data

        Public Class ProductImages_Data
            Public Property img_height As Integer
            Public Property img_id As String
            Public Property img_scene As Integer
            Public Property img_url As String
            Public Property img_width As Integer
        End Class
    End Class

    Public Class GetAuthorizedShop_RequestParam
        ' Properties
        Public Property app_key As String
        Public Property access_token As String
        Public Property timestamp As Long
        Public Property sign As String
    End Class

    Public Class GetAuthorizedShop_ResponseParam
        Inherits BaseResponsePOCO
        ''' <summary>
        ''' The shop list sits one level down, inside data.shops, not directly under data.
        ''' </summary>
        Public Property data As ShopList

        Public Class ShopList
            Public Property shops As List(Of Shop)
        End Class

        Public Class Shop
            Public Property id As Long
            Public Property name As String
            Public Property region As String
            Public Property seller_type As String
            Public Property cipher As String
            Public Property code As String
        End Class
    End Class

End Namespace
