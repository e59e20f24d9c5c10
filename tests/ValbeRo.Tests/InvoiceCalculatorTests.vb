''' <summary>
''' The invoice calculators as the invoice jobs call them (SmartSyncManager's customer-invoice
''' recalculation): each line of the AcCusInvoiceD table through SmartCusInvoiceDetailCalculator,
''' then the table through SmartCusInvoiceMasterCalculator for the document totals.
''' </summary>
Public Class InvoiceCalculatorTests

    ''' <summary>
    ''' Builds an empty table named AcCusInvoiceD whose columns hold each line's calculator inputs.
    ''' ItemUnitPriceWithoutGST comes last so that the six-value Rows.Add calls below leave it empty
    ''' until the loop fills it in.
    ''' </summary>
    Private Shared Function NewDetailTable() As DataTable
        Dim dtDetail As New DataTable("AcCusInvoiceD")
        dtDetail.Columns.Add("ItemUnitPriceInput", GetType(Decimal))
        dtDetail.Columns.Add("ItemQuantity", GetType(Decimal))
        dtDetail.Columns.Add("ItemDiscountType", GetType(String))
        dtDetail.Columns.Add("ItemCurrencyRate", GetType(Decimal))
        dtDetail.Columns.Add("ItemIsGSTInclusive", GetType(String))
        dtDetail.Columns.Add("ItemGSTPercent", GetType(Decimal))
        dtDetail.Columns.Add("ItemUnitPriceWithoutGST", GetType(Decimal))
        Return dtDetail
    End Function

    <Fact>
    Public Sub CustomerInvoice_LineDiscountTaxDocumentDiscountAndCentRounding()
        Dim dtDetail As DataTable = NewDetailTable()
        ' 2 x 100.00 less "10%+5" (20.00 then 5.00), 6% tax on top; 1 x 10.60 with 6% tax in it.
        dtDetail.Rows.Add(100D, 2D, "10%+5", 2D, "N", 6D)
        ' Line two is tax-inclusive ("Y"): 10.60 / 1.06 = 10.00 without tax, leaving 0.60 of tax.
        dtDetail.Rows.Add(10.6D, 1D, String.Empty, 2D, "Y", 6D)

        Dim myLines As New List(Of SmartCusInvoiceDetailCalculator)
        For Each drLine As DataRow In dtDetail.Rows
            Dim myLine As New SmartCusInvoiceDetailCalculator(Convert.ToDecimal(drLine("ItemUnitPriceInput")), Convert.ToDecimal(drLine("ItemQuantity")), drLine("ItemDiscountType").ToString(),
                                                              Convert.ToDecimal(drLine("ItemCurrencyRate")), True, drLine("ItemIsGSTInclusive").ToString().Equals("Y"),
                                                              Convert.ToDecimal(drLine("ItemGSTPercent")), False, False, "")
            ' The computed price is written back into the row before the table is handed to
            ' SmartCusInvoiceMasterCalculator, so the document step sees each line's derived price
            ' and not an empty column.
            drLine("ItemUnitPriceWithoutGST") = myLine.ItemUnitPriceWithoutGST
            myLines.Add(myLine)
        Next
        Assert.Equal(25D, myLines(0).ItemDiscountAmount)
        Assert.Equal(175D, myLines(0).ItemTotalPrice)
        Assert.Equal(10.5D, myLines(0).ItemGSTAmount)
        Assert.Equal(185.5D, myLines(0).ItemTotalPriceWithGST)
        ' 185.50 with tax times the currency rate 2.
        Assert.Equal(371D, myLines(0).ItemLocalTotalPriceWithGST)
        Assert.Equal(0.6D, myLines(1).ItemGSTAmount)
        Assert.Equal(10D, myLines(1).ItemTotalPriceWithoutGST)
        Assert.Equal(10D, Convert.ToDecimal(dtDetail.Rows(1)("ItemUnitPriceWithoutGST")))

        ' 5% off the lines' 185.60 is 9.28; 196.10 - 9.28 = 186.82 comes to 186.80 in five cents.
        Dim myDocument As New SmartCusInvoiceMasterCalculator(dtDetail, "5%", 2D, True, False, False, True, True)
        ' 175.00 from line one plus 10.60 from line two.
        Assert.Equal(185.6D, myDocument.DocumentItemTotalPrice)
        ' 10.50 from line one plus 0.60 from line two.
        Assert.Equal(11.1D, myDocument.DocumentItemGSTAmount)
        Assert.Equal(9.28D, myDocument.DocumentDiscountAmount)
        Assert.Equal(186.82D, myDocument.DocumentNetAmount)
        ' 186.82 lies between 186.80 and 186.85 and is nearer 186.80, so the balance is -0.02.
        Assert.Equal(-0.02D, myDocument.DocumentCentBalance)
        Assert.Equal(186.8D, myDocument.DocumentFinalAmount)
        ' Both local amounts are the document amounts times the rate 2: 186.82 x 2 = 373.64 and
        ' 186.80 x 2 = 373.60.
        Assert.Equal(373.64D, myDocument.DocumentLocalNetAmount)
        Assert.Equal(373.6D, myDocument.DocumentLocalFinalAmount)

        ' With no tax enabled the percent is not charged; SVT alone turns tax on.
        Dim myNoTax As New SmartCusInvoiceMasterCalculator(dtDetail, String.Empty, 1D, False, False, False, True, False)
        Assert.Equal(0D, myNoTax.DocumentItemGSTAmount)
        ' With rate 1, no document discount and no tax, the final amount is the 185.60 item total,
        ' already a multiple of five cents.
        Assert.Equal(185.6D, myNoTax.DocumentFinalAmount)
        ' The only tax-related flag set here is the ninth argument, and 8% of 100.00 x 1 gives the
        ' 8.00 checked next.
        Dim mySVT As New SmartCusInvoiceDetailCalculator(100D, 1D, String.Empty, 1D, False, False, 8D, False, True, "")
        Assert.Equal(8D, mySVT.ItemTaxAmount)
    End Sub

End Class
