''' <summary>
''' Works out a document's totals from its lines (a table with the line columns ItemUnitPriceInput,
''' ItemQuantity, ItemDiscountType, ItemCurrencyRate, ItemIsGSTInclusive and ItemGSTPercent; the
''' optional ItemTaxInput and ItemGSTAdjustmentAmount are used when present). Each line is worked
''' out again by SmartSupInvoiceDetailCalculator, so a changed GST percent shows in the totals;
''' deleted rows are left out. The document discount type is applied to the lines' total price; the
''' net amount is the total with GST less that discount, plus the document GST adjustment. With cent
''' rounding, the net amount is rounded to five cents (SmartLib.RoundCent) and the difference is the
''' cent balance. Document local figures are sums of the line local figures; the document discount,
''' adjustment and cent balance are turned local with the document currency rate.
''' </summary>
Public Class SmartSupInvoiceMasterCalculator

    Public ReadOnly Property DocumentItemGrossTotal As Decimal
    Public ReadOnly Property DocumentItemGrossTotalWithGST As Decimal
    Public ReadOnly Property DocumentItemGrossTotalWithoutGST As Decimal
    Public ReadOnly Property DocumentItemDiscountTotal As Decimal
    Public ReadOnly Property DocumentItemDiscountAmountWithGST As Decimal
    Public ReadOnly Property DocumentItemDiscountAmountWithoutGST As Decimal
    Public ReadOnly Property DocumentItemTotalPrice As Decimal
    Public ReadOnly Property DocumentItemTotalPriceWithGST As Decimal
    Public ReadOnly Property DocumentItemTotalPriceWithoutGST As Decimal
    Public ReadOnly Property DocumentItemTaxTotal As Decimal
    Public ReadOnly Property DocumentItemGSTAmount As Decimal
    Public ReadOnly Property DocumentItemLocalGSTAmount As Decimal
    Public ReadOnly Property DocumentDiscountType As String
    Public ReadOnly Property DocumentDiscountAmount As Decimal
    Public ReadOnly Property DocumentNetAmount As Decimal
    Public ReadOnly Property DocumentCentBalance As Decimal
    Public ReadOnly Property DocumentFinalAmount As Decimal
    Public ReadOnly Property DocumentLocalItemGrossTotal As Decimal
    Public ReadOnly Property DocumentLocalItemGrossTotalWithGST As Decimal
    Public ReadOnly Property DocumentLocalItemGrossTotalWithoutGST As Decimal
    Public ReadOnly Property DocumentLocalItemDiscountTotalWithGST As Decimal
    Public ReadOnly Property DocumentLocalItemDiscountTotalWithoutGST As Decimal
    Public ReadOnly Property DocumentLocalItemTotalPrice As Decimal
    Public ReadOnly Property DocumentLocalItemTaxTotal As Decimal
    Public ReadOnly Property DocumentLocalDiscountAmount As Decimal
    Public ReadOnly Property DocumentLocalNetAmount As Decimal
    Public ReadOnly Property DocumentLocalCentBalance As Decimal
    Public ReadOnly Property DocumentLocalFinalAmount As Decimal

    ''' <summary>
    ''' paramIsTaxInclusive is how lines without an ItemIsGSTInclusive column are read.
    ''' paramAcTaxID, paramAcTaxIDSST and paramDocumentType are taken as the callers give them; the
    ''' lines' own GST percents decide the tax.
    ''' </summary>
    Public Sub New(ByVal paramDetail As DataTable,
                   ByVal paramDocumentDiscountType As String,
                   ByVal paramCurrencyRate As Decimal,
                   ByVal paramIsEnableTax As Boolean,
                   ByVal paramIsTaxInclusive As Boolean,
                   ByVal paramDocumentGSTAdjustmentAmount As Decimal,
                   ByVal paramDocumentLocalGSTAdjustmentAmount As Decimal,
                   ByVal paramIsRoundAmount As Boolean,
                   ByVal paramIsRoundCent As Boolean,
                   ByVal paramAcTaxID As String,
                   ByVal paramAcTaxIDSST As String,
                   ByVal paramDocumentType As SmartDocumentType.SystemDocumentType)
        Dim myLocalItemTotalPriceWithGST As Decimal = Decimal.Zero
        For Each myRow As DataRow In paramDetail.Rows
            If myRow.RowState = DataRowState.Deleted Then Continue For
            Dim myLine As New SmartSupInvoiceDetailCalculator(Convert.ToDecimal(myRow("ItemUnitPriceInput")),
                                                              Convert.ToDecimal(myRow("ItemQuantity")),
                                                              myRow("ItemDiscountType").ToString,
                                                              Convert.ToDecimal(myRow("ItemCurrencyRate")),
                                                              paramIsEnableTax,
                                                              If(paramDetail.Columns.Contains("ItemIsGSTInclusive"), myRow("ItemIsGSTInclusive").ToString.Equals("Y"), paramIsTaxInclusive),
                                                              Convert.ToDecimal(myRow("ItemGSTPercent")),
                                                              If(paramDetail.Columns.Contains("ItemTaxInput"), myRow("ItemTaxInput").ToString, String.Empty),
                                                              If(paramDetail.Columns.Contains("ItemGSTAdjustmentAmount") AndAlso Not IsDBNull(myRow("ItemGSTAdjustmentAmount")), Convert.ToDecimal(myRow("ItemGSTAdjustmentAmount")), Decimal.Zero),
                                                              paramIsRoundAmount)
            _DocumentItemGrossTotal += myLine.ItemGrossTotal
            _DocumentItemGrossTotalWithGST += myLine.ItemGrossTotalWithGST
            _DocumentItemGrossTotalWithoutGST += myLine.ItemGrossTotalWithoutGST
            _DocumentItemDiscountTotal += myLine.ItemDiscountAmount
            _DocumentItemDiscountAmountWithGST += myLine.ItemDiscountAmountWithGST
            _DocumentItemDiscountAmountWithoutGST += myLine.ItemDiscountAmountWithoutGST
            _DocumentItemTotalPrice += myLine.ItemTotalPrice
            _DocumentItemTotalPriceWithGST += myLine.ItemTotalPriceWithGST
            _DocumentItemTotalPriceWithoutGST += myLine.ItemTotalPriceWithoutGST
            _DocumentItemTaxTotal += myLine.ItemTaxAmount
            _DocumentItemGSTAmount += myLine.ItemGSTAmount
            _DocumentItemLocalGSTAmount += myLine.ItemLocalGSTAmount
            _DocumentLocalItemGrossTotal += myLine.ItemLocalGrossTotal
            _DocumentLocalItemGrossTotalWithGST += myLine.ItemLocalGrossTotalWithGST
            _DocumentLocalItemGrossTotalWithoutGST += myLine.ItemLocalGrossTotalWithoutGST
            _DocumentLocalItemDiscountTotalWithGST += myLine.ItemLocalDiscountAmountWithGST
            _DocumentLocalItemDiscountTotalWithoutGST += myLine.ItemLocalDiscountAmountWithoutGST
            _DocumentLocalItemTotalPrice += myLine.ItemLocalTotalPrice
            _DocumentLocalItemTaxTotal += myLine.ItemLocalTaxAmount
            myLocalItemTotalPriceWithGST += myLine.ItemLocalTotalPriceWithGST
        Next
        _DocumentItemGSTAmount += paramDocumentGSTAdjustmentAmount
        _DocumentItemLocalGSTAmount += paramDocumentLocalGSTAdjustmentAmount

        DocumentDiscountType = If(paramDocumentDiscountType, String.Empty)
        DocumentDiscountAmount = DoRound(SmartSupInvoiceDetailCalculator.GetDiscountAmount(DocumentItemTotalPrice, DocumentDiscountType), paramIsRoundAmount)
        DocumentNetAmount = DocumentItemTotalPriceWithGST - DocumentDiscountAmount + paramDocumentGSTAdjustmentAmount
        If paramIsRoundCent Then DocumentCentBalance = SmartLib.RoundCent(DocumentNetAmount.ToString) - DocumentNetAmount
        DocumentFinalAmount = DocumentNetAmount + DocumentCentBalance

        DocumentLocalDiscountAmount = DoRound(DocumentDiscountAmount * paramCurrencyRate, paramIsRoundAmount)
        DocumentLocalNetAmount = myLocalItemTotalPriceWithGST - DocumentLocalDiscountAmount + paramDocumentLocalGSTAdjustmentAmount
        DocumentLocalCentBalance = DoRound(DocumentCentBalance * paramCurrencyRate, paramIsRoundAmount)
        DocumentLocalFinalAmount = DocumentLocalNetAmount + DocumentLocalCentBalance
    End Sub

    Private Shared Function DoRound(ByVal paramAmount As Decimal, ByVal paramIsRoundAmount As Boolean) As Decimal
        If Not paramIsRoundAmount Then Return paramAmount
        Return Math.Round(paramAmount, 2, MidpointRounding.AwayFromZero)
    End Function
End Class
