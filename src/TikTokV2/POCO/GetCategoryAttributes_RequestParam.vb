' Holds a category id for an attribute lookup; the constructor leaves shop_id at 0 unless it is
' assigned later.
Namespace TikTokV2.POCO


    Public Class GetCategoryAttributes_RequestParam

        Public Property shop_id As Integer
        Public Property category_id As String

        Public Sub New(categoryId As String)
            category_id = categoryId
        End Sub
    End Class

End Namespace
