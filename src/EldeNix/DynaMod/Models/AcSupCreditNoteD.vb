' Plain data holder for one detail line of a supplier credit note, with auto-properties and no
' logic. Amounts come in pairs for document currency and local currency, and in with-GST and
' without-GST variants. Nothing in this class computes one field from another or keeps related
' fields consistent.
Namespace EldeNix.DynaMod.Models
Public Class AcSupCreditNoteD
    Public Property AcSupCreditNoteDID As String
    Public Property AcSupCreditNoteMID As String
    ''' <summary>
    ''' Every new instance starts with ItemNo 1, so two lines created without setting it both carry
    ''' 1. ItemDisplaySeq is Decimal, so a value such as 1.5 can sit between 1 and 2.
    ''' </summary>
    Public Property ItemNo As Integer = 1
    Public Property ItemDisplaySeq As Decimal = 1
    Public Property AcCompanyID As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    ''' <summary>
    ''' These totals are independent fields. With ItemUnitPrice 10 and ItemQuantity 3,
    ''' ItemGrossTotal stays 0 until a caller stores 30.
    ''' </summary>
    Public Property ItemUnitPrice As Decimal = 0
    Public Property ItemQuantity As Decimal = 0
    Public Property ItemGrossTotal As Decimal = 0
    Public Property ItemDiscountType As String
    Public Property ItemDiscountAmount As Decimal = 0
    Public Property ItemTaxInput As String
    Public Property ItemTaxAmount As Decimal = 0
    Public Property ItemTotalPrice As Decimal = 0
    ''' <summary>
    ''' Defaults to 1 rather than 0, so multiplying an amount by it before a real rate is stored
    ''' leaves the amount unchanged instead of zeroing it.
    ''' </summary>
    Public Property ItemCurrencyRate As Decimal = 1
    Public Property ItemLocalGrossTotal As Decimal = 0
    Public Property ItemLocalDiscountAmount As Decimal = 0
    Public Property ItemLocalTaxAmount As Decimal = 0
    Public Property ItemLocalTotalPrice As Decimal = 0
    Public Property ItemRemark1 As String
    Public Property ItemRemark2 As String
    ''' <summary>
    ''' Yes/no flags here are "N" strings, not Booleans, so comparisons must use the string value.
    ''' </summary>
    Public Property MatchIsActive As String = "N"
    Public Property MatchType As String
    Public Property MatchDocumentNo As String
    ''' <summary>
    ''' Starts at 0, unlike ItemNo, which starts at 1.
    ''' </summary>
    Public Property MatchItemNo As Integer = 0
    Public Property SupplierSKU As String
    Public Property CreateBy As String
    ''' <summary>
    ''' Nullable Date values stay Nothing until assigned.
    ''' </summary>
    Public Property CreateDate As Date?
    Public Property EditBy As String
    Public Property EditDate As Date?
    ''' <summary>
    ''' Starts at 0, and nothing in this class changes it.
    ''' </summary>
    Public Property Stamp As Integer = 0
    Public Property AcLocationID As String
    Public Property AcTaxID As String
    ''' <summary>
    ''' Same "N" string convention as MatchIsActive.
    ''' </summary>
    Public Property ItemIsGSTInclusive As String = "N"
    Public Property ItemIsCapitalGoods As String = "N"
    Public Property ItemGSTPercent As Decimal = 0
    Public Property ItemUnitPriceInput As Decimal = 0
    Public Property ItemUnitPriceWithGST As Decimal = 0
    Public Property ItemUnitPriceWithoutGST As Decimal = 0
    Public Property ItemGrossTotalWithGST As Decimal = 0
    Public Property ItemGrossTotalWithoutGST As Decimal = 0
    Public Property ItemDiscountAmountWithGST As Decimal = 0
    Public Property ItemDiscountAmountWithoutGST As Decimal = 0
    Public Property ItemTotalPriceWithGST As Decimal = 0
    Public Property ItemTotalPriceWithoutGST As Decimal = 0
    Public Property ItemGSTAmount As Decimal = 0
    Public Property ItemLocalGSTAmount As Decimal = 0
    Public Property ItemLocalGrossTotalWithGST As Decimal = 0
    Public Property ItemLocalGrossTotalWithoutGST As Decimal = 0
    Public Property ItemLocalDiscountAmountWithGST As Decimal = 0
    Public Property ItemLocalDiscountAmountWithoutGST As Decimal = 0
    Public Property ItemLocalTotalPriceWithGST As Decimal = 0
    Public Property ItemLocalTotalPriceWithoutGST As Decimal = 0
    Public Property AccountNoItem As String
    Public Property AccountNoGST As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    ''' <summary>
    ''' Adjustment and system GST amounts are stored apart from ItemGSTAmount, and nothing here sums
    ''' or reconciles them.
    ''' </summary>
    Public Property ItemGSTAdjustmentAmount As Decimal = 0
    Public Property ItemGSTSystemAmount As Decimal = 0
    Public Property ItemLocalGSTAdjustmentAmount As Decimal = 0
    Public Property ItemLocalGSTSystemAmount As Decimal = 0
    Public Property AccountNoDeferredGST As String
    Public Property AcTariffID As String
    Public Property StockBarcode As String
    Public Property ItemRemark3 As String
    Public Property AcEInvoiceItemClassificationID As String
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, unlike most String properties here, so
    ''' readers see "" on a new line.
    ''' </summary>
    Public Property EInvoiceItemDescription As String = ""
    Public Property EInvoiceItemUnitPrice As Decimal = 0
    ''' <summary>
    ''' New lines carry this code unless a caller replaces it.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID As String = "06"
    Public Property EInvoiceItemTaxRate As Decimal = 0
    Public Property EInvoiceItemTaxAmount As Decimal = 0
    Public Property EInvoiceItemTaxExemptionDetails As String
    Public Property EInvoiceItemAmountExemptedFromTax As Decimal = 0
    Public Property EInvoiceItemSubTotal As Decimal = 0
    Public Property EInvoiceItemTotalExcludingTax As Decimal = 0
    Public Property EInvoiceItemQuantity As Decimal = 0
    Public Property EInvoiceItemMeasurement As String
    Public Property EInvoiceItemDiscountRate As Decimal = 0
    Public Property EInvoiceItemDiscountAmount As Decimal = 0
    Public Property EInvoiceItemFeeChargeRate As Decimal = 0
    Public Property EInvoiceItemFeeChargeAmount As Decimal = 0
    Public Property EInvoiceItemProductTariffCode As String
    Public Property AcEInvoiceItemOriginCountryID As String
    ''' <summary>
    ''' Advance cost is kept in both document and local forms, both starting at 0.
    ''' </summary>
    Public Property ItemAdvanceCostAmount As Decimal = 0
    Public Property ItemLocalAdvanceCostAmount As Decimal = 0
End Class
End Namespace
