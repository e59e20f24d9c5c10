' Holds the data for one customer invoice detail line: item, quantity and price figures in both
' document and local currency, GST and e-invoice figures, matching and audit fields. The class has
' no logic beyond its constructor, which fills in starting values so that a new line begins in a
' known state. Every calculation between these fields happens outside this class, and nothing here
' keeps the totals consistent with each other.
Namespace EldeNix.DynaMod.Models
    Public Class AcCusInvoiceD

        ''' <summary>
        ''' The ID properties are plain strings with no default, so they stay Nothing until the
        ''' caller assigns them.
        ''' </summary>
        Public Property AcCusInvoiceDID As String
        Public Property AcCusInvoiceMID As String
        ''' <summary>
        ''' ItemNo is an Integer while ItemDisplaySeq is a Decimal, so the display order can take
        ''' fractional values that ItemNo cannot. Both start at 1.
        ''' </summary>
        Public Property ItemNo As Integer
        Public Property ItemDisplaySeq As Decimal
        Public Property AcCompanyID As String
        Public Property AcStockID As String
        Public Property AcStockUOMID As String
        Public Property ItemUnitPrice As Decimal
        Public Property ItemQuantity As Decimal
        Public Property ItemGrossTotal As Decimal
        ''' <summary>
        ''' ItemDiscountType is not set by the constructor and starts as Nothing, unlike the
        ''' discount amounts, which start at zero.
        ''' </summary>
        Public Property ItemDiscountType As String
        Public Property ItemDiscountAmount As Decimal
        Public Property ItemTotalPrice As Decimal
        ''' <summary>
        ''' ItemCurrencyRate is the only amount that starts at 1 rather than 0. A product with it
        ''' therefore leaves the other figure unchanged, for example 1 × 250 = 250.
        ''' </summary>
        Public Property ItemCurrencyRate As Decimal
        Public Property ItemLocalGrossTotal As Decimal
        Public Property ItemLocalDiscountAmount As Decimal
        Public Property ItemLocalTotalPrice As Decimal
        Public Property ItemRemark1 As String
        Public Property ItemRemark2 As String
        ''' <summary>
        ''' Yes/no style fields such as MatchIsActive, ItemIsGSTInclusive and ItemIsCapitalGoods are
        ''' strings rather than Booleans. The constructor sets them to "N", and any other value is
        ''' accepted without checks.
        ''' </summary>
        Public Property MatchIsActive As String
        Public Property MatchType As String
        Public Property MatchDocumentNo As String
        Public Property MatchItemNo As Integer
        Public Property CreateBy As String
        ''' <summary>
        ''' CreateDate and EditDate are nullable, and the constructor leaves them as Nothing. A new
        ''' line therefore carries no audit dates until they are assigned.
        ''' </summary>
        Public Property CreateDate As System.Nullable(Of Date)
        Public Property EditBy As String
        Public Property EditDate As System.Nullable(Of Date)
        Public Property Stamp As Integer
        Public Property AcTaxID As String
        Public Property ItemIsGSTInclusive As String
        Public Property ItemIsCapitalGoods As String
        Public Property ItemGSTPercent As Decimal
        Public Property ItemUnitPriceInput As Decimal
        Public Property ItemUnitPriceWithGST As Decimal
        Public Property ItemUnitPriceWithoutGST As Decimal
        Public Property ItemGrossTotalWithGST As Decimal
        Public Property ItemGrossTotalWithoutGST As Decimal
        Public Property ItemDiscountAmountWithGST As Decimal
        Public Property ItemDiscountAmountWithoutGST As Decimal
        Public Property ItemTotalPriceWithGST As Decimal
        Public Property ItemTotalPriceWithoutGST As Decimal
        Public Property ItemGSTAmount As Decimal
        Public Property ItemLocalGSTAmount As Decimal
        Public Property ItemLocalGrossTotalWithGST As Decimal
        Public Property ItemLocalGrossTotalWithoutGST As Decimal
        Public Property ItemLocalDiscountAmountWithGST As Decimal
        Public Property ItemLocalDiscountAmountWithoutGST As Decimal
        Public Property ItemLocalTotalPriceWithGST As Decimal
        Public Property ItemLocalTotalPriceWithoutGST As Decimal
        ''' <summary>
        ''' The account, department, job, channel and salesman ID strings get no default and begin
        ''' as Nothing.
        ''' </summary>
        Public Property AccountNoItem As String
        Public Property AccountNoGST As String
        Public Property AcAccountDepartmentID As String
        Public Property AcAccountJobID As String
        Public Property AcDocumentChannelID As String
        Public Property AcDocumentChannelStoreID As String
        Public Property AcDocumentChannelOrderID As String
        Public Property AcDocumentChannelOrderItemID As String
        Public Property AcSalesmanID As String
        Public Property AcSalesmanID02 As String
        Public Property SalesmanCommissionAmount As Decimal
        Public Property SalesmanCommissionAmount02 As Decimal
        Public Property AcTariffID As String
        Public Property AcDocumentMarketplaceOrderID As String
        Public Property AcDocumentMarketplaceChannelName As String
        Public Property StockBarcode As String
        Public Property ItemRemark3 As String
        Public Property AcEInvoiceItemClassificationID As String
        Public Property EInvoiceItemDescription As String
        Public Property EInvoiceItemUnitPrice As Decimal
        Public Property AcEInvoiceItemTaxTypeID As String
        Public Property EInvoiceItemTaxRate As Decimal
        Public Property EInvoiceItemTaxAmount As Decimal
        Public Property EInvoiceItemTaxExemptionDetails As String
        Public Property EInvoiceItemAmountExemptedFromTax As Decimal
        Public Property EInvoiceItemSubTotal As Decimal
        Public Property EInvoiceItemTotalExcludingTax As Decimal
        Public Property EInvoiceItemQuantity As Decimal
        Public Property EInvoiceItemMeasurement As String
        Public Property EInvoiceItemDiscountRate As Decimal
        Public Property EInvoiceItemDiscountAmount As Decimal
        Public Property EInvoiceItemFeeChargeRate As Decimal
        Public Property EInvoiceItemFeeChargeAmount As Decimal
        Public Property EInvoiceItemProductTariffCode As String
        Public Property AcEInvoiceItemOriginCountryID As String
        Public Property AcINCardPointExemptID As String

        ''' <summary>
        ''' Every Integer and Decimal property is assigned here, although zero is already the .NET
        ''' default for those types. The assignments that change the starting state are the 1 for
        ''' ItemNo, ItemDisplaySeq and ItemCurrencyRate, the "N" flags, the empty
        ''' EInvoiceItemDescription and the "06" tax type. Any string not listed here remains
        ''' Nothing.
        ''' </summary>
        Sub New()
            ItemNo = 1
            ItemDisplaySeq = 1
            ItemUnitPrice = 0
            ItemQuantity = 0
            ItemGrossTotal = 0
            ItemDiscountAmount = 0
            ItemTotalPrice = 0
            ItemCurrencyRate = 1
            ItemLocalGrossTotal = 0
            ItemLocalDiscountAmount = 0
            ItemLocalTotalPrice = 0
            MatchIsActive = "N"
            MatchItemNo = 0
            Stamp = 0

            ItemIsGSTInclusive = "N"
            ItemIsCapitalGoods = "N"
            ItemGSTPercent = 0
            ItemUnitPriceInput = 0

            ' The with-GST and without-GST figures all start at zero. No rule here ties them to
            ' ItemGSTPercent or ItemIsGSTInclusive.
            ItemUnitPriceWithGST = 0
            ItemUnitPriceWithoutGST = 0
            ItemGrossTotalWithGST = 0
            ItemGrossTotalWithoutGST = 0
            ItemDiscountAmountWithGST = 0
            ItemDiscountAmountWithoutGST = 0
            ItemTotalPriceWithGST = 0
            ItemTotalPriceWithoutGST = 0
            ItemGSTAmount = 0
            ItemLocalGSTAmount = 0
            ItemLocalGrossTotalWithGST = 0
            ItemLocalGrossTotalWithoutGST = 0
            ItemLocalDiscountAmountWithGST = 0
            ItemLocalDiscountAmountWithoutGST = 0
            ItemLocalTotalPriceWithGST = 0
            ItemLocalTotalPriceWithoutGST = 0
            SalesmanCommissionAmount = 0
            SalesmanCommissionAmount02 = 0

            ' EInvoiceItemDescription starts as an empty string rather than Nothing, so string
            ' operations on it work on a new line. EInvoiceItemMeasurement and the other e-invoice
            ' strings stay Nothing.
            EInvoiceItemDescription = ""
            EInvoiceItemUnitPrice = 0
            ' AcEInvoiceItemTaxTypeID is the only ID property with a preset value, the fixed code
            ' "06". All other ID properties begin unset.
            AcEInvoiceItemTaxTypeID = "06"
            EInvoiceItemTaxRate = 0
            EInvoiceItemTaxAmount = 0
            EInvoiceItemAmountExemptedFromTax = 0
            EInvoiceItemSubTotal = 0
            EInvoiceItemTotalExcludingTax = 0
            ' EInvoiceItemQuantity starts at 0 on its own. It is not copied from ItemQuantity, so
            ' the two quantities can differ until the caller fills both.
            EInvoiceItemQuantity = 0

            ' The e-invoice discount and fee fields are separate from ItemDiscountAmount, and they
            ' too begin at zero.
            EInvoiceItemDiscountRate = 0
            EInvoiceItemDiscountAmount = 0
            EInvoiceItemFeeChargeRate = 0
            EInvoiceItemFeeChargeAmount = 0

        End Sub

    End Class


End Namespace
