' Shapes the category reply: data holds a flat list. Each entry points to its parent through
' parent_id and marks leaves with is_leaf.
Namespace TikTokV2.POCO
Public Class GetProductCategories_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As ProductCategories_Data

    Public Class ProductCategories_Data
        Public Property category_list As List(Of ProductCategories_List)
    End Class

    Public Class ProductCategories_List
        Public Property id As String
        Public Property is_leaf As Boolean
        Public Property local_display_name As String
        Public Property parent_id As String
        Public Property status As Integer
    End Class

End Class
End Namespace
