' Holds one detail line of an invoice as a plain set of auto-implemented properties with no
' behaviour of its own beyond the constructor defaults. The fields fall into groups: keys that tie
' the line to its header and company, the amount fields held in both an item and a Local form,
' their WithGST/WithoutGST variants, matching and audit fields, account and tax codes, and the
' EInvoice fields. Nothing here works any value out of another, so whatever code fills or reads an
' instance must keep the related amounts consistent.
Imports System.ComponentModel.DataAnnotations
Namespace EldeNix.DynaMod.Models

Public Class AcSupInvoiceD

    ''' <summary>
    ''' Sets start values so that a new line has known numbers and flags before any caller fills it
    ''' in. String properties that are not assigned here, such as the IDs, remarks and account
    ''' numbers, stay Nothing rather than an empty string.
    ''' </summary>
    Public Sub New()
        ' ItemNo and ItemDisplaySeq both start at 1, so a caller adding several lines must give
        ' each one its own numbers. Otherwise every line would carry 1.
        ItemNo = 1
        ItemDisplaySeq = 1
        ' Decimal and Integer properties already default to 0 in VB, so these zero assignments
        ' leave the values as they would have been anyway.
        ItemUnitPrice = 0
        ItemQuantity = 0
        ItemGrossTotal = 0
        ItemDiscountAmount = 0
        ItemTaxAmount = 0
        ItemTotalPrice = 0
        ' The rate starts at 1, not 0, unlike the amount fields around it.
        ItemCurrencyRate = 1
        ItemLocalGrossTotal = 0
        ItemLocalDiscountAmount = 0
        ItemLocalTaxAmount = 0
        ItemLocalTotalPrice = 0
        ' The flag-style properties are strings, and the constructor sets them to "N". No check
        ' here limits them to any set of values.
        MatchIsActive = "N"
        MatchItemNo = 0
        Stamp = 0
        ItemIsGSTInclusive = "N"
        ItemIsCapitalGoods = "N"
        ItemGSTPercent = 0
        ItemUnitPriceInput = 0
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
        ItemGSTAdjustmentAmount = 0
        ItemGSTSystemAmount = 0
        ItemLocalGSTAdjustmentAmount = 0
        ItemLocalGSTSystemAmount = 0
        ' The _SRCA_C adjustment amounts are zeroed like the plain adjustment amounts. Their tax
        ' and account codes on AcTaxID_SRCA_C and AccountNoGST_SRCA_C have no default and stay
        ' Nothing.
        ItemGSTAdjustmentAmount_SRCA_C = 0
        ItemLocalGSTAdjustmentAmount_SRCA_C = 0
        EInvoiceItemUnitPrice = 0
        ' This is the only EInvoice code given a non-empty default; it is set to the literal "06".
        ' The other EInvoice strings start as Nothing.
        AcEInvoiceItemTaxTypeID = "06"
        EInvoiceItemTaxRate = 0
        EInvoiceItemTaxAmount = 0
        EInvoiceItemAmountExemptedFromTax = 0
        EInvoiceItemSubTotal = 0
        EInvoiceItemTotalExcludingTax = 0
        EInvoiceItemQuantity = 0
        EInvoiceItemDiscountRate = 0
        EInvoiceItemDiscountAmount = 0
        EInvoiceItemFeeChargeRate = 0
        EInvoiceItemFeeChargeAmount = 0
        ItemAdvanceCostAmount = 0
        ItemLocalAdvanceCostAmount = 0
    End Sub

    ''' <summary>
    ''' The line's own key and its parent key are strings with no default, so they are Nothing until
    ''' a caller sets them.
    ''' </summary>
    Public Property AcSupInvoiceDID As String

    Public Property AcSupInvoiceMID As String

    Public Property ItemNo As Integer

    ''' <summary>
    ''' Unlike ItemNo, the display sequence is Decimal, so it can hold a fractional value between
    ''' two whole positions.
    ''' </summary>
    Public Property ItemDisplaySeq As Decimal

    Public Property AcCompanyID As String

    Public Property AcStockID As String

    Public Property AcStockUOMID As String

    Public Property ItemUnitPrice As Decimal

    Public Property ItemQuantity As Decimal

    Public Property ItemGrossTotal As Decimal

    ''' <summary>
    ''' The discount type has no default, so it stays Nothing next to a discount amount of 0.
    ''' </summary>
    Public Property ItemDiscountType As String

    Public Property ItemDiscountAmount As Decimal

    Public Property ItemTaxInput As String

    Public Property ItemTaxAmount As Decimal

    Public Property ItemTotalPrice As Decimal

    Public Property ItemCurrencyRate As Decimal

    Public Property ItemLocalGrossTotal As Decimal

    Public Property ItemLocalDiscountAmount As Decimal

    Public Property ItemLocalTaxAmount As Decimal

    Public Property ItemLocalTotalPrice As Decimal

    Public Property ItemRemark1 As String

    Public Property ItemRemark2 As String

    Public Property MatchIsActive As String

    Public Property MatchType As String

    Public Property MatchDocumentNo As String

    Public Property MatchItemNo As Integer

    Public Property SupplierSKU As String

    Public Property CreateBy As String

    ''' <summary>
    ''' The create and edit dates are Nullable(Of Date), so an unset date reads as Nothing rather
    ''' than the zero Date value.
    ''' </summary>
    Public Property CreateDate As System.Nullable(Of Date)

    Public Property EditBy As String

    Public Property EditDate As System.Nullable(Of Date)

    ''' <summary>
    ''' Stamp starts at 0. Nothing in this class changes it after construction.
    ''' </summary>
    Public Property Stamp As Integer

    Public Property AcLocationID As String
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
    Public Property AccountNoItem As String

    Public Property AccountNoGST As String

    Public Property AcAccountDepartmentID As String
    Public Property AcAccountJobID As String
    Public Property ItemGSTAdjustmentAmount As Decimal
    Public Property ItemGSTSystemAmount As Decimal
    Public Property ItemLocalGSTAdjustmentAmount As Decimal
    Public Property ItemLocalGSTSystemAmount As Decimal
    Public Property AccountNoDeferredGST As String
    Public Property AcTaxID_SRCA_C As String
    Public Property AccountNoGST_SRCA_C As String
    Public Property ItemGSTAdjustmentAmount_SRCA_C As Decimal
    Public Property ItemLocalGSTAdjustmentAmount_SRCA_C As Decimal
    Public Property AcTariffID As String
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

    ''' <summary>
    ''' The advance cost amounts follow the same pair pattern as the other amounts, with an item
    ''' value and a Local value, and both start at 0.
    ''' </summary>
    Public Property ItemAdvanceCostAmount As Decimal

    Public Property ItemLocalAdvanceCostAmount As Decimal

End Class
End Namespace
