Imports Newtonsoft.Json.Linq

''' <summary>
''' Reply of /category/attributes/get: Data is the attribute list as sent.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetCategoryAttributes
    Property Data As JToken
End Class
