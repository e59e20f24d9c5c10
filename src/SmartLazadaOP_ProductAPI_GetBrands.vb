Imports Newtonsoft.Json.Linq

''' <summary>
''' Reply of /brands/get: Data holds one JSON object per brand of the page.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetBrands
    Property Data As New List(Of JObject)
End Class
