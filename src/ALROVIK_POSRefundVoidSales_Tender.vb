''' <summary>
''' Holds one payment in a transaction: its type and Single amount, plus card, voucher,
''' bank-transfer, points and coupon references, which are all strings.
''' </summary>
Public Class ALROVIK_POSRefundVoidSales_Tender
    Public Property paymentType As String
    Public Property paymentAmt As Single
    Public Property voucherNo As String
    Public Property creditCdNo As String
    Public Property paymentTransNo As String
    Public Property merchantCd As String
    Public Property approvalcd As String
    Public Property terminalId As String
    Public Property bankTransferNo As String
    Public Property deductedPoints As String
    Public Property couponNo As String
End Class
