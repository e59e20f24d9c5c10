' Plain data holder for one payment entry's code, description and type, plus a string flag for
' excluding the e-invoice amount that starts as "N".
Namespace EldeNix.DynaMod.Models
Public Class AcPayment
    Public Property AcPaymentCode As String
    Public Property AcPaymentDesc As String
    Public Property PaymentType As String

    Public Property IsExcludeEInvoiceAmount As String = "N"
End Class
End Namespace
