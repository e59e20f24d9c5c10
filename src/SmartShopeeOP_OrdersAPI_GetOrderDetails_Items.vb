''' <summary>
''' One line of a v1 order detail.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_GetOrderDetails_Items
    Public Property Item_ID As Long
    Public Property Item_Name As String
    Public Property Item_SKU As String
    ''' <summary>
    ''' Filled from variation_id because Newtonsoft matches property names without regard to case.
    ''' </summary>
    Public Property Variation_ID As Long
    Public Property Variation_Name As String
    Public Property Variation_SKU As String
    Public Property Variation_Quantity_Purchased As Integer
    Public Property Variation_Original_Price As Decimal
    Public Property Variation_Discounted_Price As Decimal
    ''' <summary>
    ''' Kept as text rather than Boolean, as the reply gives it.
    ''' </summary>
    Public Property Is_Wholesale As String
    Public Property Promotion_ID As Long
    Public Property Promotion_Type As String
End Class
