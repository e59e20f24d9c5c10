''' <summary>
''' Holds one discount on a sale line: its type, a Decimal amount, reference numbers and promotion
''' text.
''' </summary>
Public Class ALROVIK_POSRefundVoidSales_Detail_Discount
    Public Property discType As String
    Public Property discAmt As Decimal
    Public Property discTransNo As String
    Public Property discCouponNo As String
    Public Property discVoucherNo As String
    Public Property promoDesc As String
    Public Property promoRule As String
End Class
