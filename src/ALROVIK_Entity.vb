' Plain data holders for point-of-sale refund and void sales, a sales reconciliation request and
' an API response, with no behaviour of their own. Nesting is done with lists: a sales detail line
' holds its discount records, the reconciliation request holds store and date entries, and the
' response holds global and per-field messages. Only the response classes create their nested
' objects at construction, so the other list properties start as Nothing.
Imports System.ComponentModel.DataAnnotations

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
    ''' Not initialized here, so this is Nothing on a new detail until a list is assigned, and code
    ''' that loops over it must check for that first.
    ''' </summary>
    Public Property discounts As List(Of ALROVIK_POSRefundVoidSales_Detail_Discount)

End Class

Public Class ALROVIK_POSRefundVoidSales_Detail_Discount
    Public Property discType As String
    ''' <summary>
    ''' Decimal here, while the detail amounts are Single and unitSellBefDisc is a String, so adding
    ''' a discount to a line amount converts between types.
    ''' </summary>
    Public Property discAmt As Decimal
    Public Property discTransNo As String
    Public Property discCouponNo As String
    Public Property discVoucherNo As String
    Public Property promoDesc As String
    Public Property promoRule As String
End Class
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



Public Class ALROVIK_RequestSalesRecon
    ''' <summary>
    ''' Nothing on a new request until a list is assigned.
    ''' </summary>
    Public Property entity As List(Of ALROVIK_RequestSalesRecon_Entity)
End Class

Public Class ALROVIK_RequestSalesRecon_Entity
    Public Property store As String
    Public Property salesCapture As String
    Public Property salesTransDate As String

End Class
Public Class ALROVIK_API_Response
    Public Property statusCode As String
    Public Property entity As String
    ''' <summary>
    ''' Created with the response, so messages.globals and messages.fields can be read without a
    ''' null check unless a caller assigns Nothing over them.
    ''' </summary>
    Public Property messages As New ALROVIK_API_Response_Messages
    Public Property success As Boolean

End Class

Public Class ALROVIK_API_Response_Messages
    Public Property globals As New List(Of ALROVIK_API_Response_Messages_Globals)
    Public Property fields As New List(Of ALROVIK_API_Response_Messages_Fields)
End Class
Public Class ALROVIK_API_Response_Messages_Globals
    Public Property id As String
    Public Property message As String
End Class
Public Class ALROVIK_API_Response_Messages_Fields
    Public Property id As String
    Public Property message As String
End Class
