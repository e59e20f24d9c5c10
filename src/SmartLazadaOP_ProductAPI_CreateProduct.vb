Imports Newtonsoft.Json.Linq

''' <summary>
''' Reply of /product/create: Data carries the new item_id and its sku_list as sent.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_CreateProduct
    Property Data As JToken
End Class
