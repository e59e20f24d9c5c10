Public Class SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity

    Public Property ItemID As Long
    Public Property SKUID As Long
    Public Property SellerSku As String
    ''' <summary>
    ''' Each warehouse in this list carries its own quantity.
    ''' </summary>
    Public Property MultiWarehouseInventory As List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory)
    Public Property Price As String
    Public Property SalePrice As String
    Public Property SaleStartDate As String 'The start time of the promotion. Use the format: YYYY-MM-DD
    Public Property SaleEndDate As String 'The end time of the promotion. Use the format: YYYY-MM-DD
End Class
Public Class SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory
    Public Property WarehouseCode As String
    ''' <summary>
    ''' Quantity is a string, so numbers must be formatted before they are assigned.
    ''' </summary>
    Public Property Quantity As String
End Class
