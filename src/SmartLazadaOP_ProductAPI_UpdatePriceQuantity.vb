''' <summary>
''' One SKU line of /product/price_quantity/update; SmartLazadaOPManager.UpdatePriceQuantity writes
''' it into the XML payload. An empty Price or SalePrice leaves that element out.
''' </summary>
Public Class SmartLazadaOP_ProductAPI_UpdatePriceQuantity
    Public Property ItemID As Long
    Public Property SKUID As Long
    Public Property SellerSku As String
    Public Property Quantity As String
    Public Property Price As String
    Public Property SalePrice As String
    Public Property SaleStartDate As String 'The start time of the promotion. Use the format: YYYY-MM-DD
    Public Property SaleEndDate As String 'The end time of the promotion. Use the format: YYYY-MM-DD
End Class
