''' <summary>
''' One order of the v1 order detail call. Flags come as "true"/"false" text, amounts as text and
''' times as Unix seconds.
''' </summary>
Public Class SmartShopeeOP_OrdersAPI_GetOrderDetails_Orders
    Public Property Country As String
    Public Property Currency As String
    Public Property COD As String
    Public Property Tracking_No As String
    Public Property Days_To_Ship As Integer
    Public Property Recipient_Address As RecipientAddress
    Public Property Estimated_Shipping_Fee As String
    Public Property Actual_Shipping_Cost As String
    ''' <summary>
    ''' Amounts are kept as text with no conversion, so a caller that needs numbers must parse them
    ''' itself.
    ''' </summary>
    Public Property Total_Amount As String
    Public Property Escrow_Amount As String
    Public Property Shipping_Carrier As String
    Public Property Payment_Method As String
    Public Property Goods_To_Declare As String
    Public Property Message_To_Seller As String
    Public Property Note As String
    Public Property Note_Update_Time As Long
    Public Property Create_Time As Long
    Public Property Pay_Time As Long
    ''' <summary>
    ''' The list is created up front, so an order whose reply has no items field still gives an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Property Items As New List(Of SmartShopeeOP_OrdersAPI_GetOrderDetails_Items)

    ''' <summary>
    ''' Filled from the reply's recipient_address object, matched to this class's property names
    ''' without regard to case.
    ''' </summary>
    Public Class RecipientAddress
        Public Property Name As String
        Public Property Phone As String
        Public Property Town As String
        Public Property District As String
        Public Property City As String
        Public Property State As String
        Public Property Country As String
        Public Property ZipCode As String
        Public Property Full_Address As String
    End Class
End Class
