''' <summary>
''' One customer document line, worked out as SmartSupInvoiceDetailCalculator does; tax is on when
''' any of GST, SLT or SVT is enabled on the document.
''' </summary>
Public Class SmartCusInvoiceDetailCalculator
    Inherits SmartSupInvoiceDetailCalculator

    Public Sub New(ByVal paramItemUnitPriceInput As Decimal,
                   ByVal paramItemQuantity As Decimal,
                   ByVal paramItemDiscountType As String,
                   ByVal paramItemCurrencyRate As Decimal,
                   ByVal paramIsEnableGST As Boolean,
                   ByVal paramItemIsGSTInclusive As Boolean,
                   ByVal paramItemGSTPercent As Decimal,
                   ByVal paramIsEnableSLT As Boolean,
                   ByVal paramIsEnableSVT As Boolean,
                   ByVal paramItemTaxInput As String)
        MyBase.New(paramItemUnitPriceInput, paramItemQuantity, paramItemDiscountType, paramItemCurrencyRate,
                   paramIsEnableGST Or paramIsEnableSLT Or paramIsEnableSVT, paramItemIsGSTInclusive, paramItemGSTPercent,
                   paramItemTaxInput, Decimal.Zero, True)
    End Sub
End Class
