''' <summary>
''' Plain data classes that describe one direct sale as a tree, with no logic of their own. A master
''' record holds header values and two lists, one of line details and one of tenders. Each detail
''' holds its own list of discounts. Callers fill the properties and nest the objects themselves.
''' The list properties start as Nothing, so each list must be assigned before items are added.
''' </summary>
Public Class ALROVIK_POSDirectSales_Master
    Public Property store As String

    Public Property salesCapture As String

    Public Property salesType As String

    Public Property deliveryType As String

    Public Property stockLocation As String

    Public Property deliveryMemo As String

    Public Property custName As String

    Public Property cusContact As String

    Public Property cusAddress As String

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

    Public Property earnPoints As String

    Public Property bonusPoints As String

    Public Property posSalesType As String

    Public Property salesPerson As String

    ''' <summary>
    ''' Holds Nothing until a caller assigns a list, so calling Add on it before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Property salesDet As List(Of ALROVIK_POSDirectSales_Detail)

    Public Property tenderDet As List(Of ALROVIK_POSDirectSales_Tender)

End Class

Public Class ALROVIK_POSDirectSales_Detail
    Public Property salesDetType As String

    Public Property itemCode As String

    Public Property barcode As String

    ''' <summary>
    ''' Single is a 32-bit binary float, so fractional quantities are stored approximately rather
    ''' than exactly.
    ''' </summary>
    Public Property qtySold As Single

    ''' <summary>
    ''' Held as text while unitSellAfterDisc is a Single, so comparing the two prices needs a parse
    ''' first.
    ''' </summary>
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

    Public Property discounts As List(Of ALROVIK_POSDirectSales_Detail_Discount)

End Class

Public Class ALROVIK_POSDirectSales_Detail_Discount
    Public Property discType As String

    ''' <summary>
    ''' Decimal keeps base-10 amounts such as 0.10 exactly, unlike the Single amounts in the detail
    ''' and tender classes.
    ''' </summary>
    Public Property discAmt As Decimal

    Public Property discTransNo As String

    Public Property discCouponNo As String

    Public Property discVoucherNo As String

    Public Property promoDesc As String

    Public Property promoRule As String
End Class

Public Class ALROVIK_POSDirectSales_Tender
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
