' Holds one line item of a supplier debit note as a plain property bag with no methods or
' validation, so every amount must be set by the caller and nothing keeps them consistent. Fields
' fall into groups: keys, master links, transaction-currency amounts, local-currency amounts,
' matching details, audit stamps, GST breakdowns and e-invoice values. Defaults are chosen so a
' freshly created line is numbered 1, has a currency rate of 1, has its flags at "N" and its
' amounts at zero.
Namespace EldeNix.DynaMod.Models
''' <summary>
''' String properties without an initializer start as Nothing, so consumers must handle null for
''' keys, remarks and account numbers.
''' </summary>
Public Class AcSupDebitNoteD

    ' ===================== Keys & Link =====================
    Public Property AcSupDebitNoteDID As String
    Public Property AcSupDebitNoteMID As String
    ''' <summary>
    ''' Every new instance starts at 1, so lines added without renumbering will all carry ItemNo 1
    ''' until a caller assigns distinct values.
    ''' </summary>
    Public Property ItemNo As Integer = 1
    ''' <summary>
    ''' Being Decimal rather than Integer, the display sequence can hold values such as 1.5, which
    ''' sorts between lines numbered 1 and 2 without renumbering them.
    ''' </summary>
    Public Property ItemDisplaySeq As Decimal = 1D

    ' ===================== Master Links (minimal) =====================
    Public Property AcCompanyID As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String

    ' ===================== Quantities & Prices (Transaction Currency) =====================
    Public Property ItemUnitPrice As Decimal = 0D
    Public Property ItemQuantity As Decimal = 0D
    Public Property ItemGrossTotal As Decimal = 0D
    Public Property ItemDiscountType As String
    Public Property ItemDiscountAmount As Decimal = 0D
    Public Property ItemTaxInput As String
    Public Property ItemTaxAmount As Decimal = 0D
    Public Property ItemTotalPrice As Decimal = 0D

    ' ===================== FX / Local Currency =====================
    Public Property ItemCurrencyRate As Decimal = 1D
    Public Property ItemLocalGrossTotal As Decimal = 0D
    Public Property ItemLocalDiscountAmount As Decimal = 0D
    Public Property ItemLocalTaxAmount As Decimal = 0D
    Public Property ItemLocalTotalPrice As Decimal = 0D

    ' ===================== Extra Info =====================
    Public Property ItemRemark1 As String
    Public Property ItemRemark2 As String

    ' ===================== Matching (optional) =====================
    Public Property MatchIsActive As String = "N"
    Public Property MatchType As String
    Public Property MatchDocumentNo As String
    ''' <summary>
    ''' Zero is the default when no item is matched, so a real match must use a non-zero item number
    ''' to be told apart.
    ''' </summary>
    Public Property MatchItemNo As Integer = 0

    ' ===================== Additional Fields =====================
    Public Property SupplierSKU As String

    ' ===================== Audit Fields =====================
    Public Property CreateBy As String
    ''' <summary>
    ''' Nullable dates stay Nothing until assigned, unlike the non-nullable amounts, which default
    ''' to zero.
    ''' </summary>
    Public Property CreateDate As Date?
    Public Property EditBy As String
    Public Property EditDate As Date?
    ''' <summary>
    ''' Starts at 0 for each new instance; nothing here increments it.
    ''' </summary>
    Public Property Stamp As Integer = 0

    Public Property AcLocationID As String
    Public Property AcTaxID As String


    ''' <summary>
    ''' Like MatchIsActive, these GST flags are strings defaulting to "N".
    ''' </summary>
    Public Property ItemIsGSTInclusive As String = "N"
    Public Property ItemIsCapitalGoods As String = "N"
    Public Property ItemGSTPercent As Decimal = 0D
    ''' <summary>
    ''' The GST-inclusive and GST-exclusive price and total pairs are independent properties; no
    ''' code here keeps either one in step with the other.
    ''' </summary>
    Public Property ItemUnitPriceInput As Decimal = 0D
    Public Property ItemUnitPriceWithGST As Decimal = 0D
    Public Property ItemUnitPriceWithoutGST As Decimal = 0D
    Public Property ItemGrossTotalWithGST As Decimal = 0D
    Public Property ItemGrossTotalWithoutGST As Decimal = 0D
    Public Property ItemDiscountAmountWithGST As Decimal = 0D
    Public Property ItemDiscountAmountWithoutGST As Decimal = 0D
    Public Property ItemTotalPriceWithGST As Decimal = 0D
    Public Property ItemTotalPriceWithoutGST As Decimal = 0D
    Public Property ItemGSTAmount As Decimal = 0D
    Public Property ItemLocalGSTAmount As Decimal = 0D
    Public Property ItemLocalGrossTotalWithGST As Decimal = 0D
    Public Property ItemLocalGrossTotalWithoutGST As Decimal = 0D
    Public Property ItemLocalDiscountAmountWithGST As Decimal = 0D
    Public Property ItemLocalDiscountAmountWithoutGST As Decimal = 0D
    Public Property ItemLocalTotalPriceWithGST As Decimal = 0D
    Public Property ItemLocalTotalPriceWithoutGST As Decimal = 0D
    Public Property AccountNoItem As String
    Public Property AccountNoGST As String
    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property AccountNoDeferredGST As String
    Public Property ItemGSTAdjustmentAmount As Decimal = 0D
    Public Property ItemGSTSystemAmount As Decimal = 0D
    Public Property ItemLocalGSTAdjustmentAmount As Decimal = 0D
    Public Property ItemLocalGSTSystemAmount As Decimal = 0D
    Public Property AcTariffID As String
    Public Property StockBarcode As String
    Public Property ItemRemark3 As String
    Public Property AcEInvoiceItemClassificationID As String

    ''' <summary>
    ''' Unlike most strings in this class, the description starts as an empty string, so it is never
    ''' Nothing unless a caller assigns Nothing.
    ''' </summary>
    Public Property EInvoiceItemDescription As String = ""
    Public Property EInvoiceItemUnitPrice As Decimal = 0D
    ''' <summary>
    ''' A new line carries the tax type "06" unless the caller overrides it.
    ''' </summary>
    Public Property AcEInvoiceItemTaxTypeID As String = "06"
    Public Property EInvoiceItemTaxRate As Decimal = 0D
    Public Property EInvoiceItemTaxAmount As Decimal = 0D
    Public Property EInvoiceItemTaxExemptionDetails As String
    Public Property EInvoiceItemAmountExemptedFromTax As Decimal = 0D
    Public Property EInvoiceItemSubTotal As Decimal = 0D
    Public Property EInvoiceItemTotalExcludingTax As Decimal = 0D
    Public Property EInvoiceItemQuantity As Decimal = 0D
    Public Property EInvoiceItemMeasurement As String

    Public Property EInvoiceItemDiscountRate As Decimal = 0D
    Public Property EInvoiceItemDiscountAmount As Decimal = 0D
    Public Property EInvoiceItemFeeChargeRate As Decimal = 0D
    Public Property EInvoiceItemFeeChargeAmount As Decimal = 0D
    Public Property EInvoiceItemProductTariffCode As String
    Public Property AcEInvoiceItemOriginCountryID As String

    ''' <summary>
    ''' Transaction and local advance-cost amounts both default to zero and are stored
    ''' independently.
    ''' </summary>
    Public Property ItemAdvanceCostAmount As Decimal = 0D
    Public Property ItemLocalAdvanceCostAmount As Decimal = 0D


End Class
End Namespace
