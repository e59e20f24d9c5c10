''' <summary>
''' Reply of /products/get: Data.Total_Products counts every product of the filter, Data.Products
''' holds this page.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetProducts
    Property Data As GetProductsData

    Public Class GetProductsData
        Property Total_Products As Integer
        Property Products As New List(Of SmartLazadaOP_ProductAPI_GetProducts_Products)
    End Class
End Class
