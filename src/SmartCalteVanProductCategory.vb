''' <summary>
''' One category of a CalteVan store's category tree, as saved to AcCalteVanProductCategory.
''' </summary>
Public Class SmartCalteVanProductCategory
    Public Property AcCalteVanProductCategoryID As String
    Public Property AcCalteVanStoreID As String
    Public Property AcCompanyID As String
    Public Property SG_Category_ID As String
    Public Property SG_Category_Name As String
    Public Property SG_Category_Description As String
    Public Property SG_Category_Image As String
    Public Property SG_Category_Language_ID As String
    Public Property SG_Category_Meta_Description As String
    Public Property SG_Category_Meta_Keyword As String
    Public Property SG_Category_Sort_Order As String
    Public Sub New()
    End Sub
End Class
