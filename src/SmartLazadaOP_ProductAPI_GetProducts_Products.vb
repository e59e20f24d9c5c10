''' <summary>
''' Holds one product's category and item IDs, its attributes and its SKUs; SKUs starts as an empty
''' list rather than Nothing.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_GetProducts_Products
    Property Primary_Category As Int64
    Property Attributes As SmartLazadaOP_ProductAPI_GetProducts_Attributes
    Property SKUs As New List(Of SmartLazadaOP_ProductAPI_GetProducts_SKUs)
    Property Item_ID As Int64
End Class
