''' <summary>
''' A customer document's totals, worked out from its lines as SmartSupInvoiceMasterCalculator
''' does; tax is on when any of GST, SLT or SVT is enabled on the document.
''' </summary>
Public Class SmartCusInvoiceMasterCalculator
    Inherits SmartSupInvoiceMasterCalculator

    Public Sub New(ByVal paramDetail As DataTable,
                   ByVal paramDocumentDiscountType As String,
                   ByVal paramCurrencyRate As Decimal,
                   ByVal paramIsEnableGST As Boolean,
                   ByVal paramIsEnableSLT As Boolean,
                   ByVal paramIsEnableSVT As Boolean,
                   ByVal paramIsRoundAmount As Boolean,
                   ByVal paramIsRoundCent As Boolean)
        MyBase.New(paramDetail, paramDocumentDiscountType, paramCurrencyRate, paramIsEnableGST Or paramIsEnableSLT Or paramIsEnableSVT,
                   False, Decimal.Zero, Decimal.Zero, paramIsRoundAmount, paramIsRoundCent, Nothing, Nothing, SmartDocumentType.SystemDocumentType.NONE)
    End Sub
End Class
