Imports Newtonsoft.Json.Linq

''' <summary>
''' Reply of /category/brands/query: data.total_record is the number of brands, data.module the
''' brands of the page.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetBrandByPages
    Property data As BrandPageData

    Public Class BrandPageData
        Property total_record As Integer
        Property [module] As New List(Of JObject)
    End Class
End Class
