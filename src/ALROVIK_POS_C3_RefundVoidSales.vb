''' <summary>
''' Plain data classes for refund and void sales. A wrapper holds a list of master records, and each
''' master holds header values, refundOri fields and lists of detail and tender objects. The list
''' properties start as Nothing until a caller assigns them.
''' </summary>
Public Class ALROVIK_POS_C3_RefundVoidSales
    Public Property POSRefundVoidSales As List(Of ALROVIK_POSRefundVoidSales_Master)
End Class

Public Class ALROVIK_POSRefundVoidSales_Master
    Public Property store As String

    ''' <summary>
    ''' The direct-sales master has no salesTransType property. Because it is a String, any value is
    ''' accepted, so nothing in this class separates a refund from a void.
    ''' </summary>
    Public Property salesTransType As String

    Public Property salesCapture As String

    Public Property salesType As String

    Public Property salesTransDate As String

    Public Property storePosNum As String

    Public Property storePosTrans As String

    Public Property transDate As String

    Public Property transStartTime As String

    Public Property transEndTime As String

    Public Property cashierId As String

    Public Property totalTender As String

    Public Property roundingAmt As String

    Public Property changeAmt As String

    Public Property staffId As String

    Public Property memberNo As String

    Public Property refundOriStore As String

    Public Property refundOriSalesDate As String

    Public Property refundOriTrans As String

    Public Property refundOriMemo As String

    Public Property reasonCd As String

    Public Property reasonDesc As String

    Public Property earnPoints As String

    Public Property bonusPoints As String

    Public Property posSalesType As String

    Public Property salesPerson As String

    Public Property relationship As String

    Public Property salesDet As List(Of ALROVIK_POSRefundVoidSales_Detail)

    Public Property tenderDet As List(Of ALROVIK_POSRefundVoidSales_Tender)

End Class
