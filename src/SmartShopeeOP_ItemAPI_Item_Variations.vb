''' <summary>
''' One variation of a v1 item. Times are Unix seconds.
''' </summary>
Public Class SmartShopeeOP_ItemAPI_Item_Variations
    Public Property Variation_ID As Long
    Public Property Variation_SKU As String
    Public Property Name As String
    Public Property Price As Decimal
    Public Property Original_Price As Decimal
    Public Property Stock As Integer
    Public Property Status As String
    Public Property Discount_ID As Long
    Public Property Create_Time As Long
    Public Property Update_Time As Long
End Class
