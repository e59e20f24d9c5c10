Imports Newtonsoft.Json.Linq

''' <summary>
''' Reply of /category/tree/get: Data is the category tree as sent.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetCategoryTree
    Property Data As JToken
End Class
