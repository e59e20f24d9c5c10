' Shapes the authorized-shop response as the inherited base fields plus a data object that wraps a
' list of shops, each with region, id, name and numeric type.
Namespace TikTok.POCO

    Public Class GetAuthorizedShop_ResponseParam
        Inherits BaseResponsePOCO
        Public Class ShopList
            Public Property shop_list As List(Of Shop)

        End Class

        Public Class Shop
            Public Property region As String
            Public Property shop_id As Long
            Public Property shop_name As String
            Public Property type As Integer
        End Class

        Public Property data As ShopList

    End Class
End Namespace
