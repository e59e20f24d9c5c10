' Holds the shape of a category list response, where every category is a flat entry carrying its
' parent's id instead of nested children.
Namespace SmartShopee.V2.POCO
Public Class Product_GetCategory_Response
    Inherits BaseShopeeV2ResponsePOCO

    Public Property response As ResponseResult
    Public Class ResponseResult
        Public Property category_list As Category_List()
    End Class
    Public Class Category_List
        Public Property category_id As Integer
        Public Property parent_category_id As Integer
        Public Property original_category_name As String
        Public Property display_category_name As String
        ''' <summary>
        ''' This flag is the only sign of children, since entries hold no child arrays.
        ''' </summary>
        Public Property has_children As Boolean
    End Class


End Class
End Namespace
