' Holds a payment code, description and type, plus an e-invoice exclusion flag that defaults to
' "N".
Namespace EldeNix.DynaMod.Models
    Public Class AcPayment
        Public Property AcPaymentCode As String
        Public Property AcPaymentDesc As String
        Public Property PaymentType As String
        Public Property IsExcludeEInvoiceAmount As String = "N"

    End Class
End Namespace
