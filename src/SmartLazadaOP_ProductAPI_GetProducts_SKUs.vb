' Holds one product SKU as plain properties read through Newtonsoft.Json. Images starts as an
' empty list, and package sizes, weights and special-price times are kept as strings, not numbers.
Imports Newtonsoft.Json

Public Class SmartLazadaOP_ProductAPI_GetProducts_SKUs
    Property Status As String
    ''' <summary>
    ''' Quantity goes through GenericObjectConverter(Of Integer) instead of Newtonsoft's default
    ''' integer conversion.
    ''' </summary>
    <JsonConverter(GetType(GenericObjectConverter(Of Integer)))> Property Quantity As Integer
    Property Product_Weight As String
    Property Images As New List(Of String)
    Property SellerSku As String
    Property ShopSku As String
    Property Url As String
    Property Package_Width As String
    Property Special_To_Time As String
    Property Special_From_Time As String
    Property Package_Height As String
    Property Special_Price As Decimal
    Property Price As Decimal
    Property Package_Length As String
    Property Package_Weight As String
    Property Available As Int64
    Property SkuId As Int64
    Property Special_To_Date As String
End Class
