''' <summary>
''' Holds one sale line's item codes, quantity, prices, VAT and batch details, with the line's
''' discounts as a nested list. It has no logic, so any rule on these values is enforced by its
''' users.
''' </summary>
Public Class ALROVIK_POSRefundVoidSales_Detail
    Public Property salesDetType As String
    Public Property itemCode As String
    Public Property barcode As String
    Public Property qtySold As Single
    Public Property unitSellBefDisc As String
    Public Property unitSellAfterDisc As Single
    Public Property extSalesAmt As Single
    Public Property extNetSalesAmt As Single
    Public Property vatAmt As Single
    Public Property vatCode As String
    Public Property vatRate As Single
    Public Property privilegeMember As String
    Public Property priceOverwrite As String
    Public Property batchNo As String
    Public Property expiryDate As String
    ''' <summary>
    ''' Has no initialiser, so this stays Nothing until a caller assigns a list; check it before
    ''' iterating.
    ''' </summary>
    Public Property discounts As List(Of ALROVIK_POSRefundVoidSales_Detail_Discount)
End Class
