' Defines a data-only record of one line item's amounts, tax, matching and e-invoice fields, with
' no methods, so every value comes either from a property initializer or from whatever code sets
' it.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' Every member is an auto-implemented public property, so nothing is validated or recalculated on
''' assignment; changing one amount, such as ItemQuantity, leaves every related total, GST split and
''' local amount as it was.
''' </summary>
Public Class AcCusRefundNoteD
    Public Property AcCusRefundNoteDID As String
    Public Property AcCusRefundNoteMID As String
    ''' <summary>
    ''' ItemNo and ItemDisplaySeq both start at 1, so two new instances left unset carry the same
    ''' numbers; this class does nothing to keep them unique or in order.
    ''' </summary>
    Public Property ItemNo As Integer = 1
    Public Property ItemDisplaySeq As Decimal = 1
    Public Property AcCompanyID As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property ItemUnitPrice As Decimal = 0
    Public Property ItemQuantity As Decimal = 0
    Public Property ItemGrossTotal As Decimal = 0
    Public Property ItemDiscountType As String
    Public Property ItemDiscountAmount As Decimal = 0
    Public Property ItemTotalPrice As Decimal = 0
    ''' <summary>
    ''' The rate starts at 1 while all amounts start at 0, and no property here derives the Local
    ''' amounts from the others through this rate, so those must be assigned separately.
    ''' </summary>
    Public Property ItemCurrencyRate As Decimal = 1
    Public Property ItemLocalGrossTotal As Decimal = 0
    Public Property ItemLocalDiscountAmount As Decimal = 0
    Public Property ItemLocalTotalPrice As Decimal = 0
    Public Property ItemRemark1 As String
    Public Property ItemRemark2 As String
    ''' <summary>
    ''' Flags are kept as strings, and MatchIsActive, ItemIsGSTInclusive and ItemIsCapitalGoods all
    ''' start as "N"; nothing restricts which other strings they may hold.
    ''' </summary>
    Public Property MatchIsActive As String = "N"
    Public Property MatchType As String
    Public Property MatchDocumentNo As String
    Public Property MatchItemNo As Integer = 0
    Public Property CreateBy As String
    ''' <summary>
    ''' CreateDate and EditDate are nullable, so a new instance holds no date at all rather than
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property CreateDate As Nullable(Of DateTime)
    Public Property EditBy As String
    Public Property EditDate As Nullable(Of DateTime)
    Public Property Stamp As Integer = 0
    Public Property AcTaxID As String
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
    Public Property AcTariffID As String
    Public Property StockBarcode As String
    Public Property ItemRemark3 As String
    Public Property AcEInvoiceItemClassificationID As String
    ''' <summary>
    ''' Unlike most string properties here, which start as Nothing, this description is initialised
    ''' to an empty string, so reading it on a new instance does not return Nothing.
    ''' </summary>
    Public Property EInvoiceItemDescription As String = ""
    Public Property EInvoiceItemUnitPrice As Decimal = 0
    ''' <summary>
    ''' The tax type identifier starts as the fixed code "06" rather than Nothing, while the
    ''' e-invoice amounts and rates below start at 0 and are not derived from it.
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
End Class
End Namespace
