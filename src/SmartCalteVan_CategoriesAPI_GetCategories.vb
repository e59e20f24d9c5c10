#Region "CalteVan"
''' <summary>
''' Reply of getcategories: the category tree, each category holding its children the same way.
''' </summary>
Public Class SmartCalteVan_CategoriesAPI_GetCategories
    ''' <summary>
    ''' The success flag is kept as the text the reply carries; nothing here turns it into a
    ''' Boolean.
    ''' </summary>
    Public Property success As String
    Public Property data As SmartCalteVan_CategoriesAPI_GetCategories_Categories
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_CategoriesAPI_GetCategories_Categories
    ''' <summary>
    ''' Starts as an empty list, so a newly built object can be walked without a Nothing check.
    ''' </summary>
    Public Property categories As New List(Of SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details
    Public Property category_id As String
    Public Property name As String
    Public Property description As String
    Public Property image As String
    Public Property language_id As String
    Public Property meta_description As String
    Public Property meta_keyword As String
    Public Property sort_order As String
    ''' <summary>
    ''' Children sit in another Categories wrapper, so walking the tree goes from details to
    ''' categories to its list, down to any depth.
    ''' </summary>
    Public Property categories As New SmartCalteVan_CategoriesAPI_GetCategories_Categories
    Public Sub New()
    End Sub
End Class
#End Region
